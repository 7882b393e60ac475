Imports System.ServiceModel
Imports Expand.Pritetro

Namespace Communication.Services


''' <summary>
''' No Name or Namespace is set, so WCF uses the interface name and the default namespace for this
''' contract.
''' </summary>
<ServiceContract()> _
Public Interface IPritetroService
    Inherits IBaseService

    ''' <summary>
    ''' Every operation takes a Database string first, so callers must pass the same value on each
    ''' call. Exists takes only that value.
    ''' </summary>
    <OperationContract()> _
    Function Exists(ByVal Database As String) As Boolean

    <OperationContract()> _
    Function SetVendor(ByVal Database As String, ByVal Vendors() As Integer) As Boolean

    <OperationContract()> _
    Function GetSiteParts(ByVal Database As String, ByVal SiteID As Integer) As PartInfo()


    <OperationContract()> _
    Function GetSaleData(ByVal Database As String, ByVal SiteID As Integer) As SaleInfo

    <OperationContract()> _
    Function GetClient(ByVal Database As String, ByVal ClientId As Integer) As Client

    ''' <summary>
    ''' Search is a String, and results come back as a Client array; the other list operations also
    ''' return fixed arrays rather than lists.
    ''' </summary>
    <OperationContract()> _
    Function GetClients(ByVal Database As String, ByVal Search As String) As Client()

    <OperationContract()> _
    Function UpdateClient(ByVal Database As String, ByVal Client As Client) As Integer

    <OperationContract()> _
    Function GetLookups(ByVal Database As String) As PRITETROLookups

    <OperationContract()> _
    Function GetOrders(ByVal Database As String, ByVal ClientID As Integer) As Order()

    <OperationContract()> _
    Function GetSites(ByVal Database As String, ByVal OrderID As Integer) As Site()


End Interface

End Namespace
