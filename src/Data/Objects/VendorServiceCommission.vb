Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' A commission the vendor pays for a vendor service, and the share of it paid on to the sale
    ''' (its sale commissions). The amounts are worked out by VendorService.UpdateCommissions.
    ''' </summary>
    <Persistent("tblVendorServiceCommission")>
    Public Class VendorServiceCommission
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property VendorService As VendorService
        Public Property IsManualCommission As Boolean
        Public Property CommissionType As PaymentTypeEnum
        Public Property BaseVendorCommission As Decimal
        Public Property VendorCommissionMultiplier As Decimal
        Public Property BaseSaleCommission As Decimal
        ''' <summary>Base vendor commission x vendor multiplier x quantity.</summary>
        Public Property VendorCommissionAmount As Decimal
        ''' <summary>Base sale commission x the service's sale multiplier x quantity.</summary>
        Public Property SaleCommissionAmount As Decimal

        <Association("VendorServiceCommission")>
        Public ReadOnly Property SaleCommissions As XPCollection(Of SaleCommission)
            Get
                Return GetCollection(Of SaleCommission)(NameOf(SaleCommissions))
            End Get
        End Property
    End Class
End Namespace
