Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>A manufacturer a dealer sells for (announcement filter "DV").</summary>
    <Persistent("tblDealerVendor")>
    Public Class DealerVendor
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' One row per dealer and manufacturer pair; Dealer.Vendors lists the rows whose dealer is
        ''' that dealer.
        ''' </summary>
        Public Property Dealer As Dealer
        Public Property Manufacturer As Manufacturer

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            ''' <summary>
            ''' Nests the manufacturer's fields, so DealerVendor.Fields.Manufacturer.ID gives the
            ''' path "Manufacturer.ID", using the key member inherited from BaseObject.FieldsClass.
            ''' </summary>
            Public ReadOnly Property Manufacturer As Manufacturer.FieldsClass
                Get
                    Return New Manufacturer.FieldsClass(GetNestedName(NameOf(Manufacturer)))
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Shadows the base Fields so that the Manufacturer member can be reached from
        ''' DealerVendor.Fields.
        ''' </summary>
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
