Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' A service product a vendor service sells. The products the PRITETRO import writes the OEM
    ''' revenue, gross profit and install price into are marked by PRITETROProductType
    ''' (see VendorProductHelper).
    ''' </summary>
    <Persistent("tblVendorServiceProduct")>
    Public Class VendorServiceProduct
        Inherits BaseObject

        Public Enum PRITETROProductTypeEnum
            None
            Oem
            Sale
            Install
        End Enum

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property PRITETROProductType As PRITETROProductTypeEnum

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property PRITETROProductType As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(PRITETROProductType)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
