Imports System.IO
Imports Expand.Core.Licensing
Imports Expand.Core.Setting
Imports Expand.Extensions

Namespace Communication
''' <summary>
''' One configured site of the server. It keeps an in-memory copy of the site's settings (taken
''' when the site is made and again at each start, so a running site keeps its settings while the
''' store is reloaded), runs the site's ServerSiteService while started, and passes the service's
''' log messages on to the Server.
''' </summary>
Public Class ServerSite

    Private fServer As Server
    Private fSiteGuid As Guid
    Private fSetting As MemoryServerSiteSetting
    Private fService As ServerSiteService
    Private fLicense As BmsLicense
    Private fStatus As ServerSiteStatus

    Public Sub New(ByVal Server As Server, ByVal SiteGuid As Guid)
        fServer = Server
        fSiteGuid = SiteGuid
        fStatus = New ServerSiteStatus() With {.SiteGuid = SiteGuid}
        fSetting = New MemoryServerSiteSetting(GetStoreSetting())
        RefreshLicense()
    End Sub

    Public ReadOnly Property SiteGuid As Guid
        Get
            Return fSiteGuid
        End Get
    End Property

    Public ReadOnly Property IsAutoStart As Boolean
        Get
            Return fSetting.AutoStart
        End Get
    End Property

    Public Property AutoUpgrade As Boolean

    Public ReadOnly Property Status As ServerSiteStatus
        Get
            Return fStatus
        End Get
    End Property

    ''' <summary>
    ''' The running site's database; only there while the site is started.
    ''' </summary>
    Public ReadOnly Property Datastore As DevExpress.Xpo.DB.IDataStore
        Get
            Return fService.Datastore
        End Get
    End Property

    ''' <summary>
    ''' Where uploads are kept until they are finished: a folder of this site under the system's
    ''' temporary folder, made on first use.
    ''' </summary>
    Public ReadOnly Property TempPath As String
        Get
            Dim p = Path.Combine(Path.GetTempPath(), "ExpandBms", fSiteGuid.ToString())
            Directory.CreateDirectory(p)
            Return p
        End Get
    End Property

    Public Function GetSetting() As MemoryServerSiteSetting
        Return fSetting
    End Function

    ''' <summary>
    ''' This site's entry in the server's settings store as it is now.
    ''' </summary>
    Private Function GetStoreSetting() As XmlServerSiteSetting
        Using Lease = fServer.SettingsLease
            Return Lease.Item.Sites.First(Function(item) item.Guid = fSiteGuid)
        End Using
    End Function

    ''' <summary>
    ''' Does nothing while the site runs. A failed start leaves the site stopped with status Failed
    ''' and passes the exception on.
    ''' </summary>
    Public Sub Start()
        If fService IsNot Nothing Then Return
        fSetting = New MemoryServerSiteSetting(GetStoreSetting())
        SetStatus(False, ServerSiteStatusEnum.Starting, "Starting")
        fService = New ServerSiteService(Me)
        AddHandler fService.LogMessage, AddressOf Service_LogMessage
        Try
            fService.Start()
        Catch ex As Exception
            DropService(True)
            SetStatus(False, ServerSiteStatusEnum.Failed, ex.Message)
            Throw
        End Try
        SetStatus(True, ServerSiteStatusEnum.OK, "Started")
        fServer.RaiseLogInfo($"site ({fSetting.SiteCode}) started")
    End Sub

    ''' <summary>
    ''' Abort tears the site's hosts down at once instead of letting running calls finish. Either
    ''' way the service is disposed, so the next Start builds a new one.
    ''' </summary>
    Public Sub [Stop](ByVal Abort As Boolean)
        If fService Is Nothing Then Return
        SetStatus(True, ServerSiteStatusEnum.Stopping, "Stopping")
        Try
            DropService(Abort)
        Finally
            SetStatus(False, ServerSiteStatusEnum.OK, "Stopped")
        End Try
        fServer.RaiseLogInfo($"site ({fSetting.SiteCode}) stopped")
    End Sub

    Private Sub DropService(ByVal Abort As Boolean)
        Try
            If Abort Then fService.Abort() Else fService.Stop()
        Finally
            RemoveHandler fService.LogMessage, AddressOf Service_LogMessage
            fService.Dispose()
            fService = Nothing
        End Try
    End Sub

    Private Sub SetStatus(ByVal IsOnline As Boolean, ByVal Code As ServerSiteStatusEnum, ByVal Text As String)
        fStatus.IsOnline = IsOnline
        fStatus.StatusCode = Code
        fStatus.StatusDescription = Text
    End Sub

    Private Sub Service_LogMessage(ByVal sender As Object, ByVal message As LogMessage)
        If message.Type = LogMessage.LogType.Error Then
            fServer.RaiseLogError(message.Message, message.Exception)
        Else
            fServer.RaiseLogInfo(message.Message)
        End If
    End Sub

    Public Function GetLicense() As BmsLicense
        Return fLicense
    End Function

    ''' <summary>
    ''' Reads the licence again from the site's LicenseData in the settings store; no or unreadable
    ''' data gives no licence.
    ''' </summary>
    Public Sub RefreshLicense()
        fLicense = LicenseHelper.GetLicenseObject(Of BmsLicense)(GetStoreSetting().LicenseData?.ToBase64Bytes)
    End Sub

    ''' <summary>
    ''' Expand Central, the central licence server, cannot be reached from here: the update is
    ''' refused, logged and reported as False.
    ''' </summary>
    Public Function UpdateLicenseFromExpandCentral() As Boolean
        fServer.RaiseLogError($"Update License for site {fSetting.SiteCode} failed, Expand Central refused the request", New Exception("ExpandCentralRefused"))
        Return False
    End Function

    Public Function GetClientCurrentVersion() As Long
        Return fServer.GetClientCurrentVersion()
    End Function

    Public Function GetDownloadBaseUrl() As String
        Return fServer.GetDownloadBaseUrl()
    End Function
End Class
End Namespace
