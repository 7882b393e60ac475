Imports System.Net.Security
Imports System.ServiceModel
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Helpers
Imports Expand.Communication.SignalR
Imports Expand.Data
Imports Expand.Data.Objects

Namespace Communication.Services
    ''' <summary>
    ''' Client-side contract that combines data access, command channel, mail, sessions and user
    ''' state with SignalR chat, shutdown, record locking and awaiting-user calls.
    ''' </summary>
    Public Interface ICoreClient
        Inherits IDataStore, ICommandChannel, IDisposable, IMailer, ISessionCreator, IRemoteObjectBase, IUserState

        ''' <summary>
        ''' Specifies the current client SignalR client state
        ''' </summary>
        ''' <value>The client SignalR client state: connecting, connected, disconnected or reconnecting</value>
        ReadOnly Property ConnectionState() As Microsoft.AspNet.SignalR.Client.ConnectionState

        ''' <summary>
        ''' Raised when the SignalR client connection state changes
        ''' </summary>
        Event ConnectionStateChanged As ConnectionStateChangedEventHandler

        ''' <summary>
        ''' Raised when the server sends a forced shutdown command to the current client
        ''' </summary>
        Event ForceShutdownReceived As ForceShutdownReceivedEventHandler

        ''' <summary>
        ''' Raised when a lookup data modification command is sent to the current client
        ''' </summary>
        Event LookupDataReceived As LookupDataChangedEventHandler

        ''' <summary>
        ''' Raised when a security roles modification command is sent to the current client
        ''' </summary>
        Event SecurityRolesModified As SecurityRolesModifiedEventHandler

        ''' <summary>
        ''' Raised when a system message is received from the server
        ''' </summary>
        Event SystemMessageReceived As SystemMessageReceivedEventHandler


        ''' <summary>
        ''' RetryCount is optional and defaults to 0 on every member of this interface that declares
        ''' it.
        ''' </summary>
        Function CheckVersion(Optional RetryCount As Integer = 0) As ClientUpdateInfo
        ''' <summary>
        ''' Only the listed usernames are targeted; ForceSystemWideShutdown takes no list and covers
        ''' everyone.
        ''' </summary>
        Sub ForceShutdown(users As IList(Of String), Optional message As [String] = "")
        Sub ForceSystemWideShutdown(Optional message As [String] = "")

        ''' <summary>
        ''' Instructs the server to join the user with the specified username to the group chat with the specified Id
        ''' </summary>
        ''' <param name="id">Group chat session Id</param>
        ''' <param name="user">The username of the user to join to the group chat</param>
        ''' <returns>True if the user was successfully joined to the group chat, otherwise false</returns>
        Function JoinUserToGroupChat(id As Guid, user As String) As Task(Of Boolean)

        ''' <summary>
        ''' Retrieves the current list of connected users on the server
        ''' </summary>
        ''' <returns>List of connected users</returns>
        Function GetConnectedUsers() As Task(Of IList(Of ConnectedUserModel))

        ''' <summary>
        ''' Removes the current user from the group chat with the specified Id
        ''' </summary>
        ''' <param name="id">Session Id of the group chat to leave</param>
        ''' <returns>True if the user left the group successfully, otherwise false</returns>
        Function LeaveGroupChat(id As Guid) As Task(Of Boolean)

        ''' <summary>
        ''' Notifies the server that a lookup collection was modified
        ''' </summary>
        ''' <param name="dataType">The type of the lookup collection modified.</param>
        Sub NotifyLookupDataModified(dataType As String)

        ''' <summary>
        ''' Sends a message to a user or a group chat session
        ''' </summary>
        ''' <param name="message">The message to send</param>
        ''' <returns>True if the message was sent successfully, otherwise false</returns>
        Function SendMessage(message As ChatMessageModel) As Task(Of Boolean)

        ''' <summary>
        ''' Sends a system message to al currently connectedn users
        ''' </summary>
        ''' <param name="message">The message to send</param>
        Sub SendSystemMessage(message As [String])

        ''' <summary>
        ''' Sends a system message to the users with the specified usernames
        ''' </summary>
        ''' <param name="users">The users to which to send the message</param>
        ''' <param name="message">The message to send</param>
        Sub SendSystemMessage(users As IList(Of [String]), message As [String])

        ''' <summary>
        ''' Notifies the server that security roles with the specified Ids were modified
        ''' </summary>
        ''' <param name="rolesId">Ids of modified roles</param>
        Sub NotifySecurityRolesModified(rolesId As IList(Of Integer))

        ''' <summary>
        ''' The result separates an announcement that was already sent from an error, so callers
        ''' should not treat AlreadyBroadcast as a failure.
        ''' </summary>
        Function BroadcastAnnouncementViaEmail(AnnouncementId As Integer, Optional RetryCount As Integer = 0) As BroadcastResultEnum
        Sub ClearCurrentUserCache()

        ''' <summary>
        ''' Read-only; the client owns the manager and callers cannot swap it.
        ''' </summary>
        ReadOnly Property CacheManager() As CacheSelectStatementManager
        ''' <summary>
        ''' Returns the server's date rather than the local clock, so comparisons stay consistent
        ''' across clients.
        ''' </summary>
        Function GetServerDate(Optional RetryCount As Integer = 0) As Date
        Function GetServerUtcOffset(Optional RetryCount As Integer = 0) As TimeSpan
        Sub Ping(Optional RetryCount As Integer = 0)
        ''' <summary>
        ''' saleStatusFrom is passed as a plain Integer, not an enum, so the server receives the raw
        ''' status value.
        ''' </summary>
        Sub ProcessSaleStatusChange(saleId As Integer, saleStatusFrom As Integer, Optional RetryCount As Integer = 0)
        ''' <summary>
        ''' Registration reports its outcome through RegisterClientResultEnum instead of a Boolean,
        ''' so callers must check the specific value.
        ''' </summary>
        Function RegisterClient(HardwareID As String, WindowsUsername As String, WindowsComputerName As String, IPAddress As String, Fullname As String, Comment As String, Username As String, Password As String, Optional RetryCount As Integer = 0) As RegisterClientResultEnum
        Function ResetPassword(Username As String, Password As String, Token As String, Optional RetryCount As Integer = 0) As ResetPasswordResultInfo
        Function SendUserAuthToken(Username As String, Optional RetryCount As Integer = 0) As SendUserAuthTokenResultInfo
        Sub ProcessTelstraInvoiceImport(invoiceId As Integer, Optional RetryCount As Integer = 0)
        Function ServerVersion(Optional RetryCount As Integer = 0) As Version

        ''' <summary>
        ''' Instructs the server to create and register a new group chat session
        ''' </summary>
        ''' <returns>The Id of the chat session</returns>
        Function StartGroupChat() As Task(Of Guid)

        ''' <summary>
        ''' Non-generic overloads take the record type as a Type; the generic overloads take it from
        ''' T, which must derive from BaseObject.
        ''' </summary>
        Function IsObjectLocked(DataType As Type, ID As Integer, Optional RetryCount As Integer = 0) As LockObjectResult

        Function IsObjectLocked(Of T As {BaseObject})(ID As Integer, Optional RetryCount As Integer = 0) As LockObjectResult

        ''' <summary>
        ''' LockObject is the requested lock state for the record identified by DataType and ID.
        ''' </summary>
        Function SetObjectLock(DataType As Type, ID As Integer, LockObject As Boolean, Optional RetryCount As Integer = 0) As LockObjectResult

        Function SetObjectLock(Of T As {BaseObject})(ID As Integer, LockObject As Boolean, Optional RetryCount As Integer = 0) As LockObjectResult

        ''' <summary>
        ''' This generic overload has no RetryCount parameter, unlike the overload that takes a
        ''' Type.
        ''' </summary>
        Function SetAwaitingUser(Of T As {BaseObject})(ID As Integer, Reason As String) As AwaitingUsersResult

        Function SetAwaitingUser(DataType As Type, ID As Integer, Reason As String, Optional RetryCount As Integer = 0) As AwaitingUsersResult

        ''' <summary>
        ''' This generic overload also has no RetryCount parameter, so it cannot be given a retry
        ''' count.
        ''' </summary>
        Function GetAwaitingUsers(Of T As {BaseObject})(ID As Integer) As AwaitingUsersResult

        Function GetAwaitingUsers(DataType As Type, ID As Integer, Optional RetryCount As Integer = 0) As AwaitingUsersResult

        ''' <summary>
        ''' This generic overload also omits RetryCount; only the Type overload accepts one.
        ''' </summary>
        Function ClearAwaitingUser(Of T As {BaseObject})(ID As Integer, AllAwaitingUsers As Boolean) As AwaitingUsersResult

        Function ClearAwaitingUser(DataType As Type, ID As Integer, AllAwaitingUsers As Boolean, Optional RetryCount As Integer = 0) As AwaitingUsersResult

    End Interface

#Region "Events"
    ''' <summary>
    ''' Event delegate for handling received chat messages.
    ''' </summary>
    Public Delegate Sub ChatMessageReceivedEventHandler(sender As Object, message As ChatMessageModel)

    ''' <summary>
    ''' Event delegate for handling forced shutdown commands sent to the client.
    ''' </summary>
    Public Delegate Sub ForceShutdownReceivedEventHandler(sender As Object, e As ForceShutdownReceivedEventArgs)

    ''' <summary>
    ''' Event delegate for handling cases when a group chat is started
    ''' </summary>
    Public Delegate Sub GroupChatStartedEventHandler(sender As Object, info As GroupChatInfoModel)


    ''' <summary>
    ''' Event delegate for handling cases when a user is joined to a group chat
    ''' </summary>
    Public Delegate Sub GroupChatUserJoinedEventHandler(sender As Object, info As GroupChatInfoModel)

    ''' <summary>
    ''' Event delegate for handling cases when a user left a group chat
    ''' </summary>
    Public Delegate Sub GroupChatUserLeftEventHandler(sender As Object, info As GroupChatInfoModel)


    ''' <summary>
    ''' Event delegate for handling cases when the client connection state
    ''' changes. The delegate exposes the ConnectionState parameter to correctly
    ''' handle connection state changes.
    ''' </summary>
    Public Delegate Sub ConnectionStateChangedEventHandler(sender As Object, state As Microsoft.AspNet.SignalR.Client.ConnectionState)
#End Region
End Namespace
