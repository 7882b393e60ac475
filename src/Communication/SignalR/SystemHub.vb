Imports Expand.Communication.SignalR

Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.Threading
Imports System.Linq
Imports System.Net.Mail
Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports System.Security.Claims
Imports Expand.Communication
Imports Expand.Data.Objects
Imports Expand.Data
Imports Expand.Extensions
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports Expand.Security
Imports Expand.Logging
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

Namespace Communication.SignalR

    ''' <summary>
    ''' SystemHub is a SignalR hub that tracks signed-in users and their connection ids in shared
    ''' in-memory tables, relays chat, system messages and shutdown orders between clients, and
    ''' keeps chat messages in the database for users who are offline. The connect, reconnect and
    ''' disconnect overrides keep CurrentUsers in step by calling RegisterConnection and
    ''' DeRegisterConnection under a lock on that dictionary, and connecting also pushes any stored
    ''' undelivered messages. Every caller is resolved through GetCurrentUser, which prefers the
    ''' registered entry and otherwise builds one from the database. Group chats live in
    ''' CurrentGroups alongside SignalR groups named by the group Guid, so both must be changed
    ''' together.
    ''' </summary>
    Public Class SystemHub

        Inherits Hub(Of ISystemClientHub)
        Implements ISystemServerHub

        ''' <summary>
        ''' Shared across all hub instances, which SignalR creates per call, and keyed by username
        ''' so every connection of one user maps to a single entry.
        ''' </summary>
        Private Shared fCurrentUsers As ConcurrentDictionary(Of String, ConnectedUser)
        Public Shared ReadOnly Property CurrentUsers As ConcurrentDictionary(Of String, ConnectedUser)
            Get
                ' The comparer is fixed on first access, so lookups such as "Bob" and "bob" reach
                ' the same entry.
                If fCurrentUsers Is Nothing Then
                    fCurrentUsers = New ConcurrentDictionary(Of String, ConnectedUser)(StringComparer.OrdinalIgnoreCase)
                End If
                Return fCurrentUsers
            End Get
        End Property

        ''' <summary>
        ''' Members of each group chat, keyed by the group id; the Guid string is also the SignalR
        ''' group name.
        ''' </summary>
        Private Shared fCurrentGroups As ConcurrentDictionary(Of Guid, Generic.List(Of ConnectedUser))
        Public Shared ReadOnly Property CurrentGroups As ConcurrentDictionary(Of Guid, Generic.List(Of ConnectedUser))
            Get
                If fCurrentGroups Is Nothing Then
                    fCurrentGroups = New ConcurrentDictionary(Of Guid, Generic.List(Of ConnectedUser))
                End If
                Return fCurrentGroups
            End Get
        End Property

        ''' <summary>
        ''' Must be set before any call that opens a session: GetCurrentUser for an unregistered
        ''' user, GetSession, CheckOfflineMessages and SendMessage.
        ''' </summary>
        Private Shared fSessionProvider As ISessionCreator
        Public Shared Property SessionProvider() As ISessionCreator
            Get
                Return fSessionProvider

            End Get
            Set(ByVal value As ISessionCreator)
                fSessionProvider = value
            End Set
        End Property

        ''' <summary>
        ''' Callers pass the object from GetCurrentUser, which is the stored entry when one exists,
        ''' so the new connection id lands on the registered instance; if the name is already
        ''' present, the passed object is not stored.
        ''' </summary>
        Public Shared Sub RegisterConnection(ByVal user As ConnectedUser, ByVal connectionId As String)

            If Not CurrentUsers.ContainsKey(user.Username) Then
                CurrentUsers.TryAdd(user.Username, user)
            End If
            ' A repeated id, as on reconnect, is ignored, so each id appears once in the list.
            If Not user.Connections.Contains(connectionId) Then
                user.Connections.Add(connectionId)
            End If
        End Sub

        ''' <summary>
        ''' The entry is dropped and disposed only when its last connection goes: a user with two
        ''' open tabs who closes one stays listed with one connection.
        ''' </summary>
        Public Shared Sub DeRegisterConnection(ByVal user As ConnectedUser, ByVal connectionId As String)

            SyncLock user.Connections

                If user.Connections.Contains(connectionId) Then
                    user.Connections.Remove(connectionId)
                End If
            End SyncLock

            If user.Connections.Count = 0 Then

                If CurrentUsers.ContainsKey(user.Username) Then
                    CurrentUsers.TryRemove(user.Username, Nothing)
                End If

                user.Dispose()
            End If

        End Sub

        ''' <summary>
        ''' Reads the ClaimsPrincipal that the host puts under "server.User" in the OWIN
        ''' environment. It returns Nothing when that key is missing, the value is not a principal
        ''' or no matching User exists. An unregistered user is built fresh from the database and is
        ''' not added here; RegisterConnection does that.
        ''' </summary>
        Public Shared Function GetCurrentUser(ByVal context As HubCallerContext) As ConnectedUser
            If context.Request.Environment.ContainsKey("server.User") Then

                Dim principal As ClaimsPrincipal = TryCast(context.Request.Environment("server.User"), ClaimsPrincipal)
                If principal Is Nothing Then

                    Return Nothing
                Else

                    If CurrentUsers.ContainsKey(principal.Identity.Name) Then
                        Return CurrentUsers(principal.Identity.Name)
                    Else

                        Using session As ExpandSession = SessionProvider.CreateSession(-1)
                            Dim query As IQueryable(Of User) = session.Query(Of User)()
                            ' DefaultIfEmpty(-1) turns "no match" into -1, so the check below
                            ' treats -1 and 0 as not found.
                            Dim userId As Integer = (From u As User In query _
                                                      Where u.Username.ToLower() = principal.Identity.Name.ToLower() _
                                                      Select u.ID).DefaultIfEmpty(-1).FirstOrDefault()
                            If userId > 0 Then

                                Dim user As UserSecurityInfo = SecuritySystem.GetInfo(userId, False)
                                ' The username is lowercased, and the list comparisons in this
                                ' class that use List.Contains or <> depend on that.
                                Return New ConnectedUser(user.Username.ToLower(), user)
                            Else
                                Return Nothing
                            End If
                        End Using
                    End If
                End If
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Resolved again on every access, so an unregistered caller costs a database query each
        ''' time it is read.
        ''' </summary>
        Public ReadOnly Property CurrentUser As ConnectedUser
            Get
                Return GetCurrentUser(Context)
            End Get
        End Property

        ''' <summary>
        ''' Opens a session under the caller's user id, which requires a resolved CurrentUser.
        ''' </summary>
        Public Function GetSession() As ExpandSession
            Return SessionProvider.CreateSession(CurrentUser.User.Id)
        End Function

        ''' <summary>
        ''' Administrators see every connected user but themselves. Others see only connected users
        ''' whose names appear in the User collection their own session returns, again without
        ''' themselves.
        ''' </summary>
        Public Function GetConnectedUsers() As IList(Of ConnectedUserModel) Implements ISystemServerHub.GetConnectedUsers
            Using session As ExpandSession = GetSession()
                If SecuritySystem.Structure.User.Admin.Allowed(CurrentUser.User) Then

                    Return GetSystemConnectedUsers()
                Else

                    Dim usernames As Generic.List(Of String) = (From o As User In _
                        session.GetCollection(Of User)(Nothing, False, Nothing, False, False) Select o.Username.ToLower()).ToList()
                    Dim safeUsers As New List(Of ConnectedUser)

                    For Each u As ConnectedUser In CurrentUsers.Values
                        ' List.Contains is case-sensitive, so this relies on both sides being
                        ' lowercase, as GetCurrentUser and the query above ensure.
                        If usernames.Contains(u.Username) Then
                            If u.Username <> CurrentUser.Username Then
                                safeUsers.Add(u)
                            End If
                        End If
                    Next

                    Return (From o As ConnectedUser In safeUsers Select o.ToModel()).ToList()

                End If
            End Using
        End Function

        ''' <summary>
        ''' Compares against the caller's lowercased name, so the caller's own entry is left out.
        ''' </summary>
        Private Function GetSystemConnectedUsers() As IList(Of ConnectedUserModel)
            Return (From u As ConnectedUser In CurrentUsers.Values _
                    Select model = u.ToModel() Where model.Username.ToLower() <> CurrentUser.Username).ToList()
        End Function

        ''' <summary>
        ''' Registration comes before the base call and the notifications so that
        ''' CheckOfflineMessages and the UserConnected model see the new connection. Any failure is
        ''' reported with the request headers, query string, request and user, then logged and not
        ''' rethrown.
        ''' </summary>
        Public Overrides Async Function OnConnected() As Threading.Tasks.Task
            Try
                SyncLock CurrentUsers
                    xInfo("Connection Received")
                    RegisterConnection(CurrentUser, Context.ConnectionId)
                End SyncLock

                Await MyBase.OnConnected()

                xInfo("Connection Processed " & CurrentUser.Username)
                Await CheckOfflineMessages(CurrentUser)
                Await Clients.Others.UserConnected(CurrentUser.ToModel())
                xInfo("Sent connections")

            Catch ex As Exception
                Dim info As New Dictionary(Of String, Object)
                info.Add("Hub.Headers", Context.Headers)
                info.Add("Hub.QueryString", Context.QueryString)
                info.Add("Hub.Request", Context.Request)
                info.Add("Hub.User", Context.User)
                BmsErrorReport.ReportWithObjects(ex, info.ToArray())
                ' The null-conditional is used because the failure may be that no current user
                ' could be resolved.
                xInfo(String.Format("Connection Error {0} - {1}", CurrentUser?.Username, ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Finds messages whose lowercased SentTo equals the username and that are not marked
        ''' delivered; for example, SentTo "Bob" matches user "bob". Each one is pushed to all of
        ''' the user's connections and stamped Delivered in UTC.
        ''' </summary>
        Public Async Function CheckOfflineMessages(ByVal user As ConnectedUser) As Threading.Tasks.Task
            Using uow As ExpandSession = SessionProvider.CreateSession(-1)
                'Find offline Messages Of User
                Dim filterOp As CriteriaOperator = New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, New OperandProperty("SentTo")), New OperandValue(user.Username), BinaryOperatorType.Equal)
                filterOp = CriteriaOperator.And(filterOp, New BinaryOperator(New OperandProperty("IsDelivered"), New OperandValue(False), BinaryOperatorType.Equal))
                Dim offlineMessages As XPCollection(Of ChatMessage) = uow.GetCollection(Of ChatMessage)(filterOp, False, Nothing, False, False)
                Dim userConnections As New List(Of String)
                ' Copies the connection ids before the awaits so the loop sends to a fixed set
                ' even if the shared list changes meanwhile.
                userConnections.AddRange(user.Connections)
                For Each message In offlineMessages
                    Dim model As New ChatMessageModel()
                    model.From = message.CreatedBy.Username
                    model.ToUser = message.SentTo
                    model.Message = message.Message
                    model.Sent = message.CreatedOn
                    Await Clients.Clients(userConnections).ChatMessage(model)
                    message.Delivered = DateTime.UtcNow
                Next
                ' A single commit after the loop: if a send throws, none of the stamps are saved
                ' and all of the messages stay pending.
                uow.CommitChanges()
            End Using
        End Function

        ''' <summary>
        ''' Same steps as OnConnected without the log lines; a known connection id is not added
        ''' twice.
        ''' </summary>
        Public Overrides Async Function OnReconnected() As Threading.Tasks.Task
            Try
                SyncLock CurrentUsers
                    RegisterConnection(CurrentUser, Context.ConnectionId)
                End SyncLock

                Await MyBase.OnReconnected()

                Await CheckOfflineMessages(CurrentUser)
                Await Clients.Others.UserConnected(CurrentUser.ToModel())
            Catch ex As Exception
                Dim info As New Dictionary(Of String, Object)
                info.Add("Hub.Headers", Context.Headers)
                info.Add("Hub.QueryString", Context.QueryString)
                info.Add("Hub.Request", Context.Request)
                info.Add("Hub.User", Context.User)
                BmsErrorReport.ReportWithObjects(ex, info.ToArray())
            End Try
        End Function

        ''' <summary>
        ''' Deregistration happens before UserDisconnected goes out. After the last connection is
        ''' gone, the entry has been removed, so CurrentUser here is rebuilt from the database for
        ''' the model.
        ''' </summary>
        Public Overrides Async Function OnDisconnected(ByVal stopCalled As Boolean) As Threading.Tasks.Task
            Try
                SyncLock CurrentUsers

                    DeRegisterConnection(CurrentUser, Context.ConnectionId)

                End SyncLock

                Await MyBase.OnDisconnected(stopCalled)

                Await Clients.Others.UserDisconnected(CurrentUser.ToModel)
            Catch ex As Exception
                Dim info As New Dictionary(Of String, Object)
                info.Add("Hub.Headers", Context.Headers)
                info.Add("Hub.QueryString", Context.QueryString)
                info.Add("Hub.Request", Context.Request)
                info.Add("Hub.User", Context.User)
                BmsErrorReport.ReportWithObjects(ex, info.ToArray())
            End Try
        End Function

        ''' <summary>
        ''' Usernames that are not connected are skipped silently; the lookup ignores case.
        ''' </summary>
        Public Async Function ForceShutdown(users As IList(Of String), message As String) As Task Implements ISystemServerHub.ForceShutdown
            If Not SecuritySystem.Structure.User.Admin.Allowed(CurrentUser.User) Then Throw New HubException("Only an administrator may do this")

            For Each user In users
                If CurrentUsers.ContainsKey(user) Then
                    ' Every connection of the target user receives the order, together with the
                    ' caller's Name.
                    Await Clients.Clients(CurrentUsers(user).Connections).ForceShutdown(CurrentUser.Name, message)
                End If
            Next
        End Function

        Public Async Function ForceSystemWideShutdown(message As String) As Task Implements ISystemServerHub.ForceSystemWideShutdown
            If Not SecuritySystem.Structure.User.Admin.Allowed(CurrentUser.User) Then Throw New HubException("Only an administrator may do this")
            ' Clients.Others excludes only the calling connection, so the admin's other
            ' connections also receive the shutdown.
            Await Clients.Others.ForceShutdown(CurrentUser.Name, message)
        End Function

        ''' <summary>
        ''' No admin check; every connection, the caller's included, is told which lookup data type
        ''' changed.
        ''' </summary>
        Public Async Function NotifyLookupDataModified(dataType As String) As Task Implements ISystemServerHub.NotifyLookupDataModified
            Await Clients.All.LookupDataChanged(dataType)
        End Function

        ''' <summary>
        ''' Admin only; all connections get the list of changed role ids.
        ''' </summary>
        Public Async Function NotifySecurityRolesModified(rolesId As IList(Of Integer)) As Task Implements ISystemServerHub.NotifySecurityRolesModified
            If Not SecuritySystem.Structure.User.Admin.Allowed(CurrentUser.User) Then Throw New HubException("Only an administrator may do this")
            Await Clients.All.SecurityRolesModified(rolesId)
        End Function

        ''' <summary>
        ''' Like ForceShutdown, this reaches every connection of each listed user who is online and
        ''' skips the rest.
        ''' </summary>
        Public Async Function SendSystemMessage(users As IList(Of String), message As SystemMessageModel) As Task Implements ISystemServerHub.SendSystemMessage
            If Not SecuritySystem.Structure.User.Admin.Allowed(CurrentUser.User) Then Throw New HubException("Only an administrator may do this")
            For Each user In users
                If CurrentUsers.ContainsKey(user) Then


                    Await Clients.Clients(CurrentUsers(user).Connections).SystemMessage(message)

                End If
            Next
        End Function


        ''' <summary>
        ''' Admin only; broadcast to all connections, the caller's included.
        ''' </summary>
        Public Async Function SendSystemMessageAllUsers(message As SystemMessageModel) As Task Implements ISystemServerHub.SendSystemMessageAllUsers
            If Not SecuritySystem.Structure.User.Admin.Allowed(CurrentUser.User) Then Throw New HubException("Only an administrator may do this")
            Await Clients.All.SystemMessage(message)
        End Function

        ''' <summary>
        ''' A group id takes priority over ToUser. It returns True only when the message went out
        ''' live. An unknown group leaves both lists empty, so it falls to the offline branch,
        ''' commits nothing and returns False.
        ''' </summary>
        Public Async Function SendMessage(message As ChatMessageModel) As Task(Of Boolean) Implements ISystemServerHub.SendMessage

            Dim recipients As New List(Of ConnectedUser)

            Dim offlineRecipient As New List(Of String)

            If message.ToGroup <> Guid.Empty Then

                If CurrentGroups.ContainsKey(message.ToGroup) Then
                    ' The sender is in the group's list, so the sender's own connections also
                    ' receive the message.
                    recipients.AddRange(CurrentGroups(message.ToGroup))
                End If

            ElseIf Not String.IsNullOrEmpty(message.ToUser) Then

                If CurrentUsers.ContainsKey(message.ToUser) Then
                    recipients.Add(CurrentUsers(message.ToUser))
                Else

                    ' Stored instead of sent; CheckOfflineMessages delivers it on that user's next
                    ' connect or reconnect.
                    offlineRecipient.Add(message.ToUser)

                End If

            End If

            If recipients.Count > 0 Then

                ' Example: a group with alice on two connections and bob on one gives three
                ' connection ids and SentTo "alice,bob".
                Dim connectionIds As New List(Of String)
                Dim usernames As New List(Of String)
                For Each recipient In recipients
                    connectionIds.AddRange(recipient.Connections)
                    usernames.Add(recipient.Username)
                Next

                ' The live message is recorded already stamped as delivered, so the offline query
                ' does not pick it up again.
                Using uow As ExpandSession = SessionProvider.CreateSession(-1)
                    Dim newMsg As New ChatMessage(uow)
                    newMsg.SentTo = String.Join(",", usernames)
                    newMsg.Message = message.Message

                    newMsg.Delivered = DateAndTime.Now.ToUniversalTime
                    uow.CommitChanges()
                End Using

                message.From = CurrentUser.User.Username
                Await Clients.Clients(connectionIds).ChatMessage(message)
                Return True
            Else

                ' Delivered is left empty so that the IsDelivered = False filter in
                ' CheckOfflineMessages can find these rows.
                Using uow As ExpandSession = GetSession()
                    For Each user In offlineRecipient
                        Dim msg As New ChatMessage(uow)
                        msg.SentTo = user
                        msg.Message = message.Message
                        msg.Delivered = Nothing
                    Next
                    uow.CommitChanges()
                End Using
                Return False
            End If
        End Function

        ''' <summary>
        ''' Creates the group with the caller as its sole member and adds only the calling
        ''' connection to the SignalR group. An existing id is left unchanged, and either way the
        ''' result is True.
        ''' </summary>
        Public Async Function GroupChatStart(id As Guid) As Task(Of Boolean) Implements ISystemServerHub.GroupChatStart

            If Not CurrentGroups.ContainsKey(id) Then

                CurrentGroups.TryAdd(id, New Generic.List(Of ConnectedUser))
                CurrentGroups(id).Add(CurrentUser)
                Await Groups.Add(Context.ConnectionId, id.ToString())
                Return True
            Else
                Return True
            End If

        End Function


        Public Async Function GroupChatJoin(id As Guid, user As String) As Task(Of Boolean) Implements ISystemServerHub.GroupChatJoin

            ' VB's And evaluates both lookups; the user must be online to join.
            If CurrentGroups.ContainsKey(id) And CurrentUsers.ContainsKey(user) Then

                Dim userConnected As ConnectedUser = CurrentUsers(user)

                ' An existing member is not added twice, and no notifications are sent in that
                ' case.
                If Not CurrentGroups(id).Contains(userConnected) Then
                    CurrentGroups(id).Add(userConnected)
                    For Each connection As String In userConnected.Connections
                        Await Groups.Add(connection, id.ToString())
                    Next
                    ' The joiner gets the full member list, itself included. The group is then
                    ' told of the join, excluding the joiner's connections that were just added.
                    Await Clients.Clients(userConnected.Connections).GroupChatStarted(id, (From o As ConnectedUser In CurrentGroups(id) Select o.ToModel()).ToList())
                    Await Clients.Group(id.ToString(), userConnected.Connections.ToArray()).GroupChatUserJoined(id, userConnected.ToModel())
                    Return True
                End If

                Return True
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' The caller's connections leave the SignalR group before the notice goes out, so only the
        ''' remaining members get GroupChatUserLeft. When the last member leaves, the group is
        ''' deleted, and a later GroupChatStart with the same id builds it anew.
        ''' </summary>
        Public Async Function GroupChatLeave(id As Guid) As Task(Of Boolean) Implements ISystemServerHub.GroupChatLeave

            If CurrentGroups.ContainsKey(id) Then

                If CurrentGroups(id).Contains(CurrentUser) Then

                    CurrentGroups(id).Remove(CurrentUser)

                    For Each connection As String In CurrentUser.Connections
                        Await Groups.Remove(connection, id.ToString())
                    Next

                    Await Clients.Group(id.ToString()).GroupChatUserLeft(id, CurrentUser.ToModel())

                End If

                If CurrentGroups(id).Count = 0 Then
                    CurrentGroups.TryRemove(id, Nothing)
                End If

            End If

            Return True
        End Function

    End Class

End Namespace
