Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports Expand.Communication
Imports Expand.Communication.Services
Imports Expand.Communication.Services.Win
Imports Expand.Core.Setting
Imports Expand.Data
Imports Expand.Data.Objects

''' <summary>
''' One site as the server program builds it: a settings file in a temporary folder, loaded
''' through ServerSettingHelper, a Server over it (status API) and the site's ServerSiteService
''' with its SQLite database layer and a BmsService. Nothing is started unless a test does so.
''' </summary>
Public Class TestSite
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "expand-test-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly SiteGuid As Guid = Guid.NewGuid
    Public ReadOnly HttpPort As Integer = FreePort()
    Public ReadOnly SmtpPort As Integer = FreePort()
    Public ReadOnly SmsPort As Integer = FreePort()
    Public ReadOnly Store As XmlServerSettingStore
    Public ReadOnly Server As Server
    Public ReadOnly Site As ServerSite
    Public ReadOnly Service As ServerSiteService
    Public ReadOnly Bms As BmsService

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim setting As New XmlServerSettingStore
        setting.Service.ServiceName = "ExpandTest" & Guid.NewGuid.ToString("N")
        setting.Sites.Add(New XmlServerSiteSetting With {
            .Guid = SiteGuid, .SiteCode = "TEST", .AutoStart = True,
            .ConnectionString = "Data Source=" & Path.Combine(Folder, "site.db"),
            .DataStoragePath = Path.Combine(Folder, "storage"),
            .HttpTransport = New XmlTransportSetting With {.Address = "127.0.0.1", .Port = HttpPort},
            .LiteHttpTransport = New XmlTransportSetting With {.Address = "127.0.0.1", .Port = FreePort()},
            .Email = New XmlEmailSetting With {.SmtpServerAddress = "127.0.0.1", .SmtpPort = SmtpPort, .SmtpUsername = "bms",
                .SmtpPlainPassword = "bms", .DefaultSenderEmailAddress = "bms@example.com"},
            .SmsGatewayUrl = $"http://127.0.0.1:{SmsPort}/sms"})
        Directory.CreateDirectory(setting.Sites(0).DataStoragePath)
        Dim file = Path.Combine(Folder, "ExpandBmsService.settingdata")
        Using writer As New StreamWriter(file)
            Dim serializer As New XmlSerializer(GetType(XmlServerSettingStore))
            serializer.Serialize(writer, setting)
        End Using
        Store = ServerSettingHelper.GetSettingsStore(file)
        Server = New Server(Store)
        Site = Server.GetSite(SiteGuid)
        Service = New ServerSiteService(Site)
        Bms = New BmsService(Service)
    End Sub

    Public Function NewSession() As ExpandSession
        Return Service.DbLayer.GetSession()
    End Function

    ''' <summary>
    ''' Stores an active user with the password and, when given, a hardware key authorised for it.
    ''' </summary>
    Public Function AddUser(username As String, password As String, Optional hardwareKey As String = Nothing,
                            Optional email As String = Nothing, Optional mobile As String = Nothing) As Integer
        Using session = NewSession()
            Dim user As New User(session) With {.Username = username, .Fullname = username & " Test", .EmailAddress = email, .Mobile = mobile}
            user.PasswordHash = Expand.Security.Authentication.AuthenticationModule.HashPassword(user.GUID, password)
            If hardwareKey IsNot Nothing Then
                Dim hardware As New UserHardware(session) With {.HardwareKey = hardwareKey, .AuthorisedBy = user}
            End If
            session.CommitChanges()
            Return user.ID
        End Using
    End Function

    ''' <summary>
    ''' Makes BmsService see the caller signed in as this user, with the name RemoteObjectBase sends, until disposed.
    ''' Mono's WCF keeps ServiceSecurityContext.Current in a static nothing sets, so it is set here by reflection (process-wide).
    ''' </summary>
    Public Function AsUser(userId As Integer, username As String) As IDisposable
        Dim field = GetType(ServiceSecurityContext).GetField("current", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim previous = field.GetValue(Nothing)
        Dim context As New ServiceSecurityContext(New ObjectModel.ReadOnlyCollection(Of IdentityModel.Policy.IAuthorizationPolicy)(New List(Of IdentityModel.Policy.IAuthorizationPolicy)))
        GetType(ServiceSecurityContext).GetField("primary_identity", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(context,
            New GenericIdentity($"{Expand.Core.GetVersionNumber(Of BmsClient)()}|HW-{username}|1|{userId}|{username}|"))
        field.SetValue(Nothing, context)
        Return New Restore(Sub() field.SetValue(Nothing, previous))
    End Function

    Private Class Restore
        Implements IDisposable
        Private ReadOnly Undo As Action
        Public Sub New(undo As Action)
            Me.Undo = undo
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Undo()
        End Sub
    End Class

    ''' <summary>Polls the condition every 100 ms until it holds or the seconds have passed.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        While Date.Now < until
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        End While
        Return condition()
    End Function

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' The status API host stays open (its pipe name is this test's own): closing a named-pipe
    ''' host takes a minute on Mono.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.StopAll()
        Service.Dispose()
    End Sub
End Class
