Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' A vendor (supplier) of parts and services. The vendor the PRITETRO import files its
    ''' materials under is named by Setting.TBSVendor.
    ''' </summary>
    <Persistent("tblVendor")>
    Public Class Vendor
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ' criteria fields: Material.Fields.Vendor.ID (ID comes from BaseObject.FieldsClass)
        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
