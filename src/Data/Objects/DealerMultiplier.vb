Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' The multiplier applied to a dealer's sale commission for a product (and tier) over a date
    ''' range; EndDate Nothing means open-ended. Read by Dealer.GetMultiplier.
    ''' </summary>
    <Persistent("tblDealerMultiplier")>
    Public Class DealerMultiplier
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Dealer As Dealer
        Public Property Product As VendorServiceProduct
        Public Property Tier As Integer
        Public Property StartDate As Date
        Public Property EndDate As Date?
        Public Property Multiplier As Decimal
    End Class
End Namespace
