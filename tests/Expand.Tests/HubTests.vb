Imports System.Threading
Imports Expand.Communication.SignalR
Imports Expand.Data
Imports Expand.Data.Objects
Imports Microsoft.AspNet.SignalR.Client
Imports Xunit

''' <summary>
''' Starting a site points the statics (SystemHub.SessionProvider, DataModule, SmtpHelper) at its
''' database, so the tests that start sites run alone.
''' </summary>
<CollectionDefinition("SiteStart", DisableParallelization:=True)>
Public Class SiteStartCollection
End Class

''' <summary>
''' The site's SignalR hub (SystemHub) as a client reaches it: after Server.AutoStart, over HTTP on
''' the site's HttpTransport, with the session token of a signed-in user in the "Session-Token" header.
''' </summary>
<Collection("SiteStart")>
Public Class HubTests

    ''' <summary>Signs the user (a super user when asked) in as the BMS service does (AuthHelper) and returns its session token.</summary>
    Private Shared Function SignIn(t As TestSite, username As String, Optional superUser As Boolean = False) As String
        ' The password and the third credential are built from the name ("ann" gives "pw-ann" and
        ' "hw-ann"), and AuthenticateUser gets the same strings again so that the sign-in
        ' succeeds.
        Dim userId = t.AddUser(username, "pw-" & username, "hw-" & username)
        Using uow = t.NewSession()
            ' The super-user flag is committed on this unit of work before AuthenticateUser runs,
            ' so the user already has that flag when signing in.
            uow.GetObjectByKey(Of User)(userId).IsSuperUser = superUser
            uow.CommitChanges()
            Dim result = AuthHelper.AuthenticateUser(uow, username, "pw-" & username, "hw-" & username, 0)
            Assert.Equal(AuthenticateUserResult.AuthenticateUserStatusEnum.Success, result.Result)
            ' The token is the GUID of the UserSession row found by UserId. Each test signs a user
            ' in only once, and the two clients for kim reuse one token, so the lookup finds the
            ' session just made.
            Return uow.FindObject(Of UserSession)(UserSession.Fields.UserId = userId).GUID.ToString()
        End Using
    End Function

    ''' <summary>
    ''' The proxy comes back through ByRef because the function returns the connection. Callers must
    ''' dispose that connection to leave the hub.
    ''' </summary>
    Private Shared Function Connect(t As TestSite, token As String, ByRef proxy As IHubProxy,
                                    Optional onChat As Action(Of ChatMessageModel) = Nothing) As HubConnection
        Dim connection As New HubConnection($"http://127.0.0.1:{t.HttpPort}/")
        ' A token of Nothing sends no Session-Token header at all, which is one of the refused
        ' cases in the theory at the end.
        If token IsNot Nothing Then connection.Headers.Add("Session-Token", token)
        proxy = connection.CreateHubProxy("systemHub")
        ' The ChatMessage handler is registered before Start, so messages the hub pushes as soon
        ' as a user connects (stored offline chats) are not missed.
        If onChat IsNot Nothing Then proxy.On(Of ChatMessageModel)("ChatMessage", onChat)
        ' Wait throws an AggregateException when the start fails, which is how the refused-token
        ' theory sees the 401. After a timeout it returns False without throwing.
        connection.Start().Wait(TimeSpan.FromSeconds(20))
        Return connection
    End Function

    ''' <summary>
    ''' Waits at most 10000 ms for the next pushed item and fails the test with "nothing arrived"
    ''' otherwise. Items come out in the order the handlers added them.
    ''' </summary>
    Private Shared Function Take(Of T)(items As Concurrent.BlockingCollection(Of T)) As T
        Dim item As T = Nothing
        Assert.True(items.TryTake(item, 10000), "nothing arrived")
        Return item
    End Function

    ''' <summary>
    ''' Reads the stored ChatMessage whose SentTo matches, in a new session, so the result shows
    ''' what the hub committed.
    ''' </summary>
    Private Shared Function StoredChat(t As TestSite, sentTo As String) As ChatMessage
        Using session = t.NewSession()
            Return session.FindObject(Of ChatMessage)(New DevExpress.Data.Filtering.OperandProperty("SentTo") = sentTo)
        End Using
    End Function

    ''' <summary>
    ''' Ann's handlers are attached only after she is connected, so the only events expected are
    ''' ben's arrival and departure.
    ''' </summary>
    <Fact>
    Public Sub SignedInUserConnectsAndSeesTheOthersComeAndGo()
        Using t As New TestSite
            t.Server.AutoStart()
            Dim annHub As IHubProxy = Nothing, benHub As IHubProxy = Nothing
            Dim events As New Concurrent.BlockingCollection(Of String)
            Using ann = Connect(t, SignIn(t, "ann"), annHub)
                Assert.Equal(ConnectionState.Connected, ann.State)
                annHub.On(Of ConnectedUserModel)("UserConnected", Sub(u) events.Add("+" & u.Username))
                annHub.On(Of ConnectedUserModel)("UserDisconnected", Sub(u) events.Add("-" & u.Username))
                Using ben = Connect(t, SignIn(t, "ben"), benHub)
                    Assert.Equal("+ben", Take(events))
                    Dim users = annHub.Invoke(Of List(Of ConnectedUserModel))("GetConnectedUsers").Result
                    ' Ann's list of connected users holds only ben, not ann herself.
                    Assert.Equal({"ben"}, users.Select(Function(u) u.Username))
                    Assert.Equal("ben Test", users(0).Fullname)
                End Using
                ' Leaving ben's Using block disposes his connection, which must raise
                ' UserDisconnected and empty ann's list.
                Assert.Equal("-ben", Take(events))
                Assert.Empty(annHub.Invoke(Of List(Of ConnectedUserModel))("GetConnectedUsers").Result)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Both of kim's clients use the one session token from SignIn, so the hub sees the same user
    ''' twice.
    ''' </summary>
    <Fact>
    Public Sub UserWithTwoClientsStaysConnectedUntilTheLastCloses()
        Using t As New TestSite
            t.Server.AutoStart()
            Dim kimToken = SignIn(t, "kim")
            Dim leeHub As IHubProxy = Nothing, kimHub As IHubProxy = Nothing
            Dim left As New Concurrent.BlockingCollection(Of String)
            Using lee = Connect(t, SignIn(t, "lee"), leeHub)
                leeHub.On(Of ConnectedUserModel)("UserDisconnected", Sub(u) left.Add(u.Username))
                ' The second connection is kept outside a Using block so that it stays open after
                ' the first closes. kimHub is overwritten by the next Connect and is never
                ' invoked.
                Dim second = Connect(t, kimToken, kimHub)
                Using first = Connect(t, kimToken, kimHub)
                End Using
                ' Closing one of kim's two connections still raises UserDisconnected for kim. Yet
                ' the next line expects kim to remain listed, because the second connection is
                ' open.
                Assert.Equal("kim", Take(left))
                Assert.Equal({"kim"}, leeHub.Invoke(Of List(Of ConnectedUserModel))("GetConnectedUsers").Result.Select(Function(u) u.Username))
                second.Dispose()
                ' Only after the last connection closes is the second UserDisconnected raised and
                ' the list left empty.
                Assert.Equal("kim", Take(left))
                Assert.Empty(leeHub.Invoke(Of List(Of ConnectedUserModel))("GetConnectedUsers").Result)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Both users sign in before either connects, so bob has a valid token while he is still
    ''' offline.
    ''' </summary>
    <Fact>
    Public Sub ChatToAnOfflineUserIsStoredAndDeliveredWhenHeConnects()
        Using t As New TestSite
            t.Server.AutoStart()
            Dim aliceToken = SignIn(t, "alice"), bobToken = SignIn(t, "bob")
            Dim aliceHub As IHubProxy = Nothing, bobHub As IHubProxy = Nothing
            Using alice = Connect(t, aliceToken, aliceHub)
                ' SendMessage returns False when the recipient is offline. The message is still
                ' stored, undelivered, under SentTo "bob".
                Assert.False(aliceHub.Invoke(Of Boolean)("SendMessage", New ChatMessageModel With {.ToUser = "bob", .Message = "while away"}).Result)
                Assert.False(StoredChat(t, "bob").IsDelivered)
                Assert.False(aliceHub.Invoke(Of Boolean)("SendMessage", New ChatMessageModel With {.ToUser = "bobby", .Message = "not for bob"}).Result)

                Dim received As New Concurrent.BlockingCollection(Of ChatMessageModel)
                ' AddressOf received.Add is passed to Connect, so it is attached before Start and
                ' catches the stored message pushed on connection.
                Using bob = Connect(t, bobToken, bobHub, AddressOf received.Add)
                    Dim offline = Take(received)
                    Assert.Equal("while away", offline.Message)
                    Assert.Equal("alice", offline.From)
                    ' Once the stored message has been pushed to bob, it is marked delivered.
                    Assert.True(StoredChat(t, "bob").IsDelivered)

                    ' Now bob is online: the message goes to him at once.
                    Assert.True(aliceHub.Invoke(Of Boolean)("SendMessage", New ChatMessageModel With {.From = "alice", .ToUser = "bob", .Message = "live"}).Result)
                    Assert.Equal("live", Take(received).Message)
                    ' The sender is the caller, whatever From the client fills in.
                    Assert.True(aliceHub.Invoke(Of Boolean)("SendMessage", New ChatMessageModel With {.From = "carol", .ToUser = "bob", .Message = "forged"}).Result)
                    ' From is set to "carol" by the client, yet bob sees "alice".
                    Assert.Equal("alice", Take(received).From)
                    ' The message to "bobby" stays undelivered after bob's came through, so
                    ' delivery matches the exact recipient name, not a prefix.
                    Assert.False(StoredChat(t, "bobby").IsDelivered)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Dora signs in with a capital letter and as a super user. The test checks that the name shown
    ''' to others can be used as ToUser.
    ''' </summary>
    <Fact>
    Public Sub UserWithCapitalsIsReachedByTheNameTheHubLists()
        Using t As New TestSite
            t.Server.AutoStart()
            Dim doraHub As IHubProxy = Nothing, eveHub As IHubProxy = Nothing
            Dim received As New Concurrent.BlockingCollection(Of ChatMessageModel)
            Using dora = Connect(t, SignIn(t, "Dora", superUser:=True), doraHub, AddressOf received.Add), eve = Connect(t, SignIn(t, "eve"), eveHub)
                ' Each user's list omits the caller: dora sees only eve.
                Assert.Equal({"eve"}, doraHub.Invoke(Of List(Of ConnectedUserModel))("GetConnectedUsers").Result.Select(Function(u) u.Username))
                Dim listed = Assert.Single(eveHub.Invoke(Of List(Of ConnectedUserModel))("GetConnectedUsers").Result).Username
                ' Eve is shown the name with its capital, "Dora".
                Assert.Equal("Dora", listed)
                Assert.True(eveHub.Invoke(Of Boolean)("SendMessage", New ChatMessageModel With {.ToUser = listed, .Message = "hi"}).Result)
                Assert.Equal("hi", Take(received).Message)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The group id is a new Guid made by the client and passed to GroupChatStart, GroupChatJoin,
    ''' SendMessage and GroupChatLeave.
    ''' </summary>
    <Fact>
    Public Sub GroupChatReachesTheMembersUntilTheyLeave()
        Using t As New TestSite
            t.Server.AutoStart()
            Dim id = Guid.NewGuid
            Dim ginaHub As IHubProxy = Nothing, hugoHub As IHubProxy = Nothing
            Dim ginaGot As New Concurrent.BlockingCollection(Of String), hugoGot As New Concurrent.BlockingCollection(Of String)
            ' ginaGot collects chat text as well as the join and leave notices, so the Take calls
            ' below also check the order in which these arrive.
            Using gina = Connect(t, SignIn(t, "gina"), ginaHub, Sub(m) ginaGot.Add(m.Message)),
                  hugo = Connect(t, SignIn(t, "hugo"), hugoHub, Sub(m) hugoGot.Add(m.Message))
                ginaHub.On(Of Guid, ConnectedUserModel)("GroupChatUserJoined", Sub(g, u) ginaGot.Add("joined " & u.Username))
                ginaHub.On(Of Guid, ConnectedUserModel)("GroupChatUserLeft", Sub(g, u) ginaGot.Add("left " & u.Username))
                ' Hugo's GroupChatStarted handler joins the member names with commas, so
                ' "gina,hugo" checks both the members and their order.
                hugoHub.On(Of Guid, List(Of ConnectedUserModel))("GroupChatStarted", Sub(g, users) hugoGot.Add(String.Join(",", users.Select(Function(u) u.Username))))

                Assert.True(ginaHub.Invoke(Of Boolean)("GroupChatStart", id).Result)
                Assert.True(ginaHub.Invoke(Of Boolean)("GroupChatJoin", id, "hugo").Result)
                Assert.Equal("gina,hugo", Take(hugoGot))
                Assert.Equal("joined hugo", Take(ginaGot))

                Assert.True(ginaHub.Invoke(Of Boolean)("SendMessage", New ChatMessageModel With {.From = "gina", .ToGroup = id, .Message = "to all"}).Result)
                ' A message to the group (ToGroup, no ToUser) reaches the sender gina as well as
                ' hugo.
                Assert.Equal("to all", Take(ginaGot))
                Assert.Equal("to all", Take(hugoGot))

                Assert.True(hugoHub.Invoke(Of Boolean)("GroupChatLeave", id).Result)
                ' When hugo leaves, the remaining member gets GroupChatUserLeft with hugo's name.
                Assert.Equal("left hugo", Take(ginaGot))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Ivan signs in as a super user and jack does not. The last block expects jack's administrator
    ''' calls to be refused.
    ''' </summary>
    <Fact>
    Public Sub ShutdownAndNotificationsReachTheirRecipients()
        Using t As New TestSite
            t.Server.AutoStart()
            Dim ivanHub As IHubProxy = Nothing, jackHub As IHubProxy = Nothing
            Dim ivanGot As New Concurrent.BlockingCollection(Of String), jackGot As New Concurrent.BlockingCollection(Of String)
            Using ivan = Connect(t, SignIn(t, "ivan", superUser:=True), ivanHub), jack = Connect(t, SignIn(t, "jack"), jackHub)
                jackHub.On(Of String, String)("ForceShutdown", Sub(admin, message) jackGot.Add($"{admin}: {message}"))
                ivanHub.On(Of String)("LookupDataChanged", Sub(dataType) ivanGot.Add(dataType))
                jackHub.On(Of String)("LookupDataChanged", Sub(dataType) jackGot.Add(dataType))

                ivanHub.Invoke("ForceShutdown", New List(Of String) From {"jack"}, "maintenance").Wait()
                ' ForceShutdown reaches only the listed user, and the handler receives the
                ' caller's name first ("ivan") and then the message.
                Assert.Equal("ivan: maintenance", Take(jackGot))
                ivanHub.Invoke("NotifyLookupDataModified", "Dealer").Wait()
                ' NotifyLookupDataModified is pushed to every connected user, the caller ivan
                ' included.
                Assert.Equal("Dealer", Take(ivanGot))
                Assert.Equal("Dealer", Take(jackGot))

                ivanHub.On(Of SystemMessageModel)("SystemMessage", Sub(m) ivanGot.Add("system: " & m.Message))
                jackHub.On(Of SystemMessageModel)("SystemMessage", Sub(m) jackGot.Add("system: " & m.Message))
                ivanHub.Invoke("SendSystemMessage", New List(Of String) From {"jack"}, New SystemMessageModel With {.Message = "to jack"}).Wait()
                Assert.Equal("system: to jack", Take(jackGot))
                ivanHub.Invoke("SendSystemMessageAllUsers", New SystemMessageModel With {.Message = "Server restarts at 18:00"}).Wait()
                Assert.Equal("system: Server restarts at 18:00", Take(ivanGot))
                Assert.Equal("system: Server restarts at 18:00", Take(jackGot))

                ' Shutdowns, system messages and role changes are for administrators only.
                Dim refused = {jackHub.Invoke("ForceShutdown", New List(Of String) From {"ivan"}, "bye"), jackHub.Invoke("ForceSystemWideShutdown", "bye"),
                    jackHub.Invoke("SendSystemMessageAllUsers", New SystemMessageModel With {.Message = "bye"}),
                    jackHub.Invoke("NotifySecurityRolesModified", New List(Of Integer) From {1})}
                ' The four calls were started together. Each one must fault with an
                ' AggregateException whose inner message contains "administrator".
                For Each refusal In refused
                    Assert.Contains("administrator", Assert.ThrowsAny(Of AggregateException)(Sub() refusal.Wait()).InnerException.Message)
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The three tokens cover no header, a value that is not a GUID, and a well-formed GUID that
    ''' the test expects to match no session.
    ''' </summary>
    <Theory>
    <InlineData(Nothing)>
    <InlineData("not-a-guid")>
    <InlineData("0f8fad5b-d9cb-469f-a165-70867728950e")>
    Public Sub ConnectionWithoutAKnownSessionTokenIsRefused(token As String)
        Using t As New TestSite
            t.Server.AutoStart()
            ' A real session exists for carl, so the refusals below are not simply due to an empty
            ' session table.
            SignIn(t, "carl")
            Dim proxy As IHubProxy = Nothing
            Dim ex = Assert.ThrowsAny(Of AggregateException)(Sub() Connect(t, token, proxy))
            ' The failed start surfaces as an HttpClientException inside the AggregateException,
            ' and its message carries the 401 status.
            Assert.Contains("401", Assert.IsType(Of HttpClientException)(ex.InnerException).Message)
        End Using
    End Sub

End Class
