Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>A manufacturer whose products dealers sell (DealerVendor).</summary>
    <Persistent("tblManufacturer")>
    Public Class Manufacturer
        Inherits BaseObject

        ''' <summary>
        ''' XPO's constructor for loading and creating manufacturers within the given session.
        ''' </summary>
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ' criteria fields: DealerVendor.Fields.Manufacturer.ID (ID comes from BaseObject.FieldsClass)
        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            ''' <summary>
            ''' Used when nesting under another class's fields. The inherited members, such as ID,
            ''' then carry that prefix, for example "Manufacturer.ID".
            ''' </summary>
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
        End Class
        ''' <summary>
        ''' Root instance: Manufacturer.Fields.ID is just "ID", with no prefix.
        ''' </summary>
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
