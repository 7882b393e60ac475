Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>A part (stock item), found by its part number (Code).</summary>
    <Persistent("tblPart")>
    Public Class Part
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' The part number that parts are looked up by; Fields.Code exposes it to criteria as
        ''' "Code".
        ''' </summary>
        Public Property Code As String
        Public Property Description As String
        ''' <summary>
        ''' Cost and sell prices are per unit and set separately, for example by the PRITETRO import
        ''' when the settings allow it.
        ''' </summary>
        Public Property UnitCostPrice As Decimal
        Public Property UnitSellPrice As Decimal

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Code As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(Code)))
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Root instance: Part.Fields.Code is the path "Code", with no prefix.
        ''' </summary>
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
