Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>A quantity of a part, bought from a vendor, used on a sale.</summary>
    <Persistent("tblMaterial")>
    Public Class Material
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' Points the material at its sale; Sale.Materials collects materials through the "Sale"
        ''' association.
        ''' </summary>
        Public Property Sale As Sale
        Public Property Vendor As Vendor
        Public Property Part As Part
        ''' <summary>
        ''' A Decimal, so it can hold fractional amounts.
        ''' </summary>
        Public Property Quantity As Decimal

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            ''' <summary>
            ''' Plain operand, so criteria compare the sale reference as a whole, for example to
            ''' select all materials of one sale.
            ''' </summary>
            Public ReadOnly Property Sale As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(Sale)))
                End Get
            End Property
            ''' <summary>
            ''' Nests the vendor's own FieldsClass under the prefix "Vendor", so the vendor's
            ''' members can be reached from a material query.
            ''' </summary>
            Public ReadOnly Property Vendor As Vendor.FieldsClass
                Get
                    Return New Vendor.FieldsClass(GetNestedName(NameOf(Vendor)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
