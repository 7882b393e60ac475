' Declares two client interfaces. One reads and writes Pritetro dealer data. The other is a
' composite client that merges that interface with the data-store, command-channel, mailer,
' session, remote-object, user-state and storage file I/O contracts. It adds server queries,
' client registration, password reset, record locking and awaiting-user tracking. Most operations
' take an optional RetryCount defaulting to 0.
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Helpers
Imports Expand.Data
Imports Expand.Pritetro

Namespace Communication.Services

    ''' <summary>
    ''' Each call names the dealer database as a string, except UpdateSale, which takes only the
    ''' Sale object.
    ''' </summary>
    Public Interface IBmsClientPritetro
        Function DealerExists(Database As String, Optional RetryCount As Integer = 0) As Boolean
        Function GetClient(database As String, ClientId As Integer, Optional RetryCount As Integer = 0) As Client
        Function GetClients(database As String, Search As String, Optional RetryCount As Integer = 0) As Client()
        Function GetLookups(Database As String, Optional RetryCount As Integer = 0) As PRITETROLookups
        Function GetOrders(database As String, ClientID As Integer, Optional RetryCount As Integer = 0) As Order()
        Function GetSaleData(Database As String, SiteID As Integer, Optional RetryCount As Integer = 0) As SaleInfo
        Function GetSiteParts(database As String, SiteID As Integer, Optional RetryCount As Integer = 0) As PartInfo()
        Function GetSites(database As String, OrderID As Integer, Optional RetryCount As Integer = 0) As Site()
        Function SetDealerVendors(Database As String, Vendors As Integer(), Optional RetryCount As Integer = 0) As Boolean
        ''' <summary>
        ''' Returns an Integer rather than the updated Client, so callers get no refreshed copy back
        ''' from this call.
        ''' </summary>
        Function UpdateClient(Database As String, TbsClient As Client, Optional RetryCount As Integer = 0) As Integer
        Sub UpdateSale(Sale As Data.Objects.Sale, Optional RetryCount As Integer = 0)

    End Interface

    ''' <summary>
    ''' This repeats the server-query, lock and awaiting-user members of ICoreClient, but has
    ''' storage file I/O and Pritetro members instead of its SignalR chat and events. A signature
    ''' change in one interface therefore does not carry over to the other.
    ''' </summary>
    Public Interface IBmsClient
        Inherits IDataStore, ICommandChannel, IDisposable, IMailer, ISessionCreator, IRemoteObjectBase, IUserState, IBmsClientIo, IBmsClientPritetro

        Function BroadcastAnnouncementViaEmail(AnnouncementId As Integer, Optional RetryCount As Integer = 0) As BroadcastResultEnum
        Function CheckVersion(Optional RetryCount As Integer = 0) As ClientUpdateInfo
        Function GetServerDate(Optional RetryCount As Integer = 0) As Date
        Function GetServerUtcOffset(Optional RetryCount As Integer = 0) As TimeSpan
        Sub Ping(Optional RetryCount As Integer = 0)
        Sub ProcessSaleStatusChange(saleId As Integer, saleStatusFrom As Integer, Optional RetryCount As Integer = 0)
        Function RegisterClient(HardwareID As String, WindowsUsername As String, WindowsComputerName As String, IPAddress As String, Fullname As String, Comment As String, Username As String, Password As String, Optional RetryCount As Integer = 0) As RegisterClientResultEnum
        Function ResetPassword(Username As String, Password As String, Token As String, Optional RetryCount As Integer = 0) As ResetPasswordResultInfo
        Function SendUserAuthToken(Username As String, Optional RetryCount As Integer = 0) As SendUserAuthTokenResultInfo
        Sub ProcessTelstraInvoiceImport(invoiceId As Integer, Optional RetryCount As Integer = 0)
        Function ServerVersion(Optional RetryCount As Integer = 0) As Version

        ''' <summary>
        ''' Lock and awaiting-user operations come in pairs: one takes the record's Type at run
        ''' time, the other a type argument constrained to BaseObject. Both identify the record by
        ''' type plus integer ID.
        ''' </summary>
        Function IsObjectLocked(DataType As Type, ID As Integer, Optional RetryCount As Integer = 0) As LockObjectResult

        Function IsObjectLocked(Of T As {Data.Objects.BaseObject})(ID As Integer, Optional RetryCount As Integer = 0) As LockObjectResult

        Function SetObjectLock(DataType As Type, ID As Integer, LockObject As Boolean, Optional RetryCount As Integer = 0) As LockObjectResult

        Function SetObjectLock(Of T As {Data.Objects.BaseObject})(ID As Integer, LockObject As Boolean, Optional RetryCount As Integer = 0) As LockObjectResult

        ''' <summary>
        ''' The generic SetAwaitingUser, GetAwaitingUsers and ClearAwaitingUser overloads take no
        ''' RetryCount, unlike their Type-taking counterparts.
        ''' </summary>
        Function SetAwaitingUser(Of T As {Data.Objects.BaseObject})(ID As Integer, Reason As String) As AwaitingUsersResult

        Function SetAwaitingUser(DataType As Type, ID As Integer, Reason As String, Optional RetryCount As Integer = 0) As AwaitingUsersResult

        Function GetAwaitingUsers(Of T As {Data.Objects.BaseObject})(ID As Integer) As AwaitingUsersResult

        Function GetAwaitingUsers(DataType As Type, ID As Integer, Optional RetryCount As Integer = 0) As AwaitingUsersResult

        Function ClearAwaitingUser(Of T As {Data.Objects.BaseObject})(ID As Integer, AllAwaitingUsers As Boolean) As AwaitingUsersResult

        Function ClearAwaitingUser(DataType As Type, ID As Integer, AllAwaitingUsers As Boolean, Optional RetryCount As Integer = 0) As AwaitingUsersResult
    End Interface
End Namespace
