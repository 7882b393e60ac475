' Authorises SignalR hub access from a session token and reports hub errors. On connect,
' AuthorizeHubConnection looks up the user session named by the Session-Token header. It wraps
' that session as a ConnectedUser principal and leaves it in the request environment under
' server.User. On each method call, AuthorizeHubMethodInvocation reads that entry back and
' rebuilds the hub's caller context from the same environment, so a method check passes only after
' the connection check has stored the principal. ErrorReportingModule reports failing hub calls
' with their arguments, context and, when found, the current user.
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports Microsoft.AspNet.SignalR.Owin

Namespace Communication.SignalR
Public Class AuthenticationAttribute
    Inherits AuthorizeAttribute

    Public Sub New()
        MyBase.New()


    End Sub

    ''' <summary>
    ''' Any exception, including a failed database lookup, ends in False, so the caller sees a
    ''' refusal rather than an error.
    ''' </summary>
    Public Overrides Function AuthorizeHubConnection(ByVal hubDescriptor As Microsoft.AspNet.SignalR.Hubs.HubDescriptor, ByVal request As Microsoft.AspNet.SignalR.IRequest) As Boolean
        Try

            'get Session Token from Request
            Dim SessionToken As String = request.Headers("Session-Token")
            XInfo(String.Format("{0} - Authorising Connection", DateTime.Now.ToString("HH:mm:ss")))

            ' In Visual Basic a missing header (Nothing) also compares equal here, so both cases
            ' are refused.
            If SessionToken = "" Then Return False

            Dim sessionGuid As Guid
            ' A token that isn't a GUID is rejected before any database work.
            If Not Guid.TryParse(SessionToken, sessionGuid) Then Return False

            ' The data session is used only for this lookup and is disposed on every return path
            ' inside the Using.
            Using session As Expand.Data.ExpandSession = SystemHub.SessionProvider.CreateSession
                ' Finds the user session whose GUID field equals the token; when none matches, the
                ' token is unknown and the connection is refused.
                Dim userSession As Expand.Data.Objects.UserSession = session.FindObject(Of Expand.Data.Objects.UserSession)(New DevExpress.Data.Filtering.BinaryOperator(Expand.Data.Objects.UserSession.Fields.GUID, New DevExpress.Data.Filtering.OperandValue(sessionGuid), DevExpress.Data.Filtering.BinaryOperatorType.Equal))
                If userSession Is Nothing Then
                    Return False
                End If


                XInfo(String.Format("{0} - AuthoriseHubConnection", DateTime.Now.ToString("HH:mm:ss")))
                Dim env = request.Environment
                ' The identity is wrapped in a ClaimsPrincipal. Because ConnectedUser has a
                ' non-empty AuthenticationType, the wrapping ClaimsIdentity reports itself
                ' authenticated, and the method check later depends on that.
                env("server.User") = New System.Security.Claims.ClaimsPrincipal(CType(New ConnectedUser(userSession.Username.ToLower, Expand.Security.SecuritySystem.GetInfo(userSession.UserId, False)), System.Security.Principal.IIdentity))

                Return True
            End Using


        Catch ex As Exception
            XInfo(String.Format("{0} - Error Authorising Connection: {1}", DateTime.Now.ToString("HH:mm:ss"), ex.Message))
            Return False
        End Try
    End Function

    Public Overrides Function AuthorizeHubMethodInvocation(hubIncomingInvokerContext As Hubs.IHubIncomingInvokerContext, appliesToMethod As Boolean) As Boolean
        Try
            XInfo(String.Format("{0} - Authorising Method: {1}", DateTime.Now.ToString("HH:mm:ss"), hubIncomingInvokerContext.MethodDescriptor.Name))
            Dim env = hubIncomingInvokerContext.Hub.Context.Request.Environment
            ' If server.User is missing or isn't a ClaimsPrincipal, User is Nothing, the next line
            ' throws, and the catch refuses the call.
            Dim User As System.Security.Claims.ClaimsPrincipal = TryCast(env("server.User"), System.Security.Claims.ClaimsPrincipal)
            XInfo(String.Format("{0} - Authorising Method: {1}", DateTime.Now.ToString("HH:mm:ss"), User.Identity.Name))
            If Not User.Identity.IsAuthenticated Then Return False 'user is not logged in

            ' Replaces the hub's Context with one built on a ServerRequest over the same
            ' environment, so the hub sees the principal stored at connect time.
            hubIncomingInvokerContext.Hub.Context = New HubCallerContext(New ServerRequest(env), hubIncomingInvokerContext.Hub.Context.ConnectionId)

            Return True
        Catch ex As Exception
            XInfo(String.Format("{0} - Error Authorising Method: {1}", DateTime.Now.ToString("HH:mm:ss"), ex.Message))
            Return False
        End Try
    End Function

End Class


''' <summary>
''' Principal and identity in one object: Identity returns itself, Name is the lowercased username
''' and IsAuthenticated is always True. Connections is created on first read. ToModel copies fields
''' from the security info passed to the constructor.
''' </summary>
Public Class ConnectedUser
    Implements IDisposable
    Implements System.Security.Principal.IPrincipal
    Implements System.Security.Principal.IIdentity

    Private _connections As List(Of String)

    Private fUsername As String

    Public ReadOnly Property Username As String
        Get
            Return fUsername
        End Get
    End Property

    Public Sub New(ByVal username As String, ByVal user As Expand.Security.UserSecurityInfo)
        fUsername = username.ToLower
        fuser = user


    End Sub

    Public ReadOnly Property Connections As List(Of String)
        Get
            If _connections Is Nothing Then _connections = New List(Of String)
            Return _connections
        End Get
    End Property

    Private fuser As Expand.Security.UserSecurityInfo
    Public ReadOnly Property User As Expand.Security.UserSecurityInfo
        Get
            Return fuser
        End Get
    End Property


    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support"
    ' Do not change this code. Put dispose logic in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

    Public Function IsInRole(ByVal role As String) As Boolean Implements System.Security.Principal.IPrincipal.IsInRole
        Throw New NotImplementedException
    End Function

    ReadOnly Property Identity As System.Security.Principal.IIdentity Implements System.Security.Principal.IPrincipal.Identity
        Get
            Return Me
        End Get
    End Property

    ReadOnly Property Name As String Implements System.Security.Principal.IIdentity.Name
        Get
            Return Me.Username
        End Get
    End Property

    ReadOnly Property AuthenticationType As String Implements System.Security.Principal.IIdentity.AuthenticationType
        Get
            Return "Bms"
        End Get
    End Property

    ReadOnly Property IsAuthenticated As Boolean Implements System.Security.Principal.IIdentity.IsAuthenticated
        Get
            Return True
        End Get
    End Property

    Public Function ToModel() As ConnectedUserModel
        Return New ConnectedUserModel With {
            .Username = Me.User.Username,
            .Dealer = Me.User.DealerTradingName,
            .Initials = Me.User.Initials,
            .Fullname = Me.User.Fullname,
            .Position = Me.User.Position,
            .Email = Me.User.EmailAddress,
            .Phone = Me.User.Phone,
            .Mobile = Me.User.Mobile
        }
    End Function
End Class

Public Class ErrorReportingModule
    Inherits HubPipelineModule


    Sub New()
        ' Error reporting is initialised once per module instance, before any hub error can reach
        ' OnIncomingError.
        Logging.BmsErrorReport.InitialiseWinForms(Logging.BmsErrorReport.AppTypeEnum.BmsMainService)
    End Sub

    Protected Overrides Sub OnIncomingError(exceptionContext As Hubs.ExceptionContext, invokerContext As Hubs.IHubIncomingInvokerContext)
        'Add Extra Properties to report
        Dim hubState As New Dictionary(Of String, Object)
        hubState.Add("Args", invokerContext.Args)
        hubState.Add("HubContext", invokerContext.Hub.Context)
        hubState.Add("Method", invokerContext.MethodDescriptor)
        hubState.Add("State", invokerContext.StateTracker)

        ' CurrentUsers is looked up by the caller's identity name, so the current-user entry is
        ' added only when a key matches that name exactly.
        If SystemHub.CurrentUsers.ContainsKey(invokerContext.Hub.Context.User.Identity.Name) Then
            hubState.Add("CurrentUser", SystemHub.CurrentUsers(invokerContext.Hub.Context.User.Identity.Name))
        End If

        Logging.BmsErrorReport.ReportWithObjects(exceptionContext.Error, hubState.ToArray)


        ' The base handler still runs after the report has been sent.
        MyBase.OnIncomingError(exceptionContext, invokerContext)
    End Sub

End Class


End Namespace
