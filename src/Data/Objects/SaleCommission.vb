Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>A payment of the sale share of a vendor service commission.</summary>
    <Persistent("tblSaleCommission")>
    Public Class SaleCommission
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property VendorServiceCommission As VendorServiceCommission
        Public Property IsManualCommission As Boolean
        Public Property Amount As Decimal
    End Class
End Namespace
