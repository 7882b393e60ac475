Namespace Pritetro

    ''' <summary>
    ''' A client of the PRITETRO sales system.
    ''' </summary>
    Public Class Client
        Public Property ID As Integer
        Public Property Name As String
        Public Property Phone As String
    End Class

    ''' <summary>
    ''' An order a client placed.
    ''' </summary>
    Public Class Order
        Public Property ID As Integer
        Public Property ClientID As Integer
        Public Property Reference As String
    End Class

    ''' <summary>
    ''' A site an order is delivered and installed at.
    ''' </summary>
    Public Class Site
        Public Property ID As Integer
        Public Property OrderID As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A part installed at a site.
    ''' </summary>
    Public Class PartInfo
        Public Property SiteID As Integer
        Public Property PartNum As String
        Public Property Description As String
        Public Property CostPrice As Decimal
        Public Property SalePrice As Decimal
        Public Property Quantity As Integer
    End Class

    ''' <summary>
    ''' The sale figures of a site.
    ''' </summary>
    Public Class SaleInfo
        Public Property SiteID As Integer
        Public Property GoodsDescription As String
        Public Property OEMRevenue As Decimal
        Public Property GrossProfit As Decimal
        Public Property InstallPrice As Decimal
    End Class

    ''' <summary>
    ''' The lookup lists of a database: the vendors set for the dealer.
    ''' </summary>
    Public Class PRITETROLookups
        Public Property Vendors As Integer() = {}
    End Class

    ''' <summary>
    ''' Everything one PRITETRO database holds; kept as one XML file in the database's folder.
    ''' </summary>
    Public Class PritetroDatabase
        Public Property Clients As New List(Of Client)
        Public Property Orders As New List(Of Order)
        Public Property Sites As New List(Of Site)
        Public Property Parts As New List(Of PartInfo)
        Public Property Sales As New List(Of SaleInfo)
        Public Property Lookups As New PRITETROLookups
    End Class

End Namespace
