' Hosts every configured site in one process and exposes control of them on a local named pipe as
' the IServerAPI service. Settings live in a cache object and are read through short leases, so
' the constructor must install it before Init opens the pipe host and LoadSites builds one
' ServerSite per site setting. ReloadSettings swaps in a reloaded store and reconciles the site
' list against it: removed sites are stopped, and new auto-start sites are started. Errors and
' messages leave through the ErrorOccurred and LogInfo events.
Imports System.ServiceModel
Imports System.Threading
Imports Expand.Core
Imports Expand.Core.Setting
Imports Expand.Core.Licensing
Imports Expand.Data

Namespace Communication
''' <summary>
''' With a single instance, the object that Init hands to ServiceHostEx serves every pipe call
''' against the same site list.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class Server
    Implements IServerAPI

    Public Delegate Sub ErrorOccurredEventHandler(ByVal sender As Object, ByVal e As ErrorOccurredEventArgs)
    Public Event ErrorOccurred As ErrorOccurredEventHandler
    Public Delegate Sub LogInfoEventHandler(ByVal Message As String)
    Public Event LogInfo As LogInfoEventHandler

    Dim _autoUpgrade As Boolean

    ''' <summary>
    ''' Read through SettingsLease. ReloadSettings replaces the whole cache object.
    ''' </summary>
    Dim fSettings As DisposableCacheObject(Of IServerSettingStore)
    Dim fSites As New List(Of ServerSite)

    Private StatusServer As ServiceHostEx


    Public Sub New(ByVal Settings As IServerSettingStore)
        MyBase.New()
        fSettings = New DisposableCacheObject(Of IServerSettingStore)(Settings)
        ' Exceptions from faulted tasks that nobody observed are routed to ErrorOccurred.
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf TaskScheduler_UnobservedTaskException
        Init()
        LoadSites()
    End Sub

    Private Sub TaskScheduler_UnobservedTaskException(ByVal sender As Object, ByVal e As UnobservedTaskExceptionEventArgs)
        RaiseLogError($"Unobserved Task Exception Error: {e.Exception.Message}", e.Exception)
    End Sub

    Public Shared Function GetCurrentVersionNumber(ByVal Store As IServerSettingStore) As Long
        ' Takes the larger of the number GetVersionNumber gives for the Server type and the stored
        ' server version. For example, a build number of 12 against a stored 15 gives 15.
        If GetVersionNumber(Of Server)() > Store.UpdateInfo.ServerCurrentVersion _
            Then Return GetVersionNumber(Of Server)() _
            Else Return Store.UpdateInfo.ServerCurrentVersion
    End Function

    Public Shared Function GetLocalServerAPIUri(ByVal ServiceName As String) As Uri
        ' The service name becomes part of the pipe path, so each service on the machine gets its
        ' own status endpoint.
        Return New Uri("net.pipe://localhost/expand/" & ServiceName & "/status")
    End Function

    Public Sub LogError(ByVal Message As String, ByVal ex As Exception) Implements IServerAPI.LogError
        ' Passes "ApiLogError" as the method name, so errors reported over the API carry that tag
        ' instead of this method's name.
        RaiseLogError(Message, ex, "ApiLogError")
    End Sub

    Public Sub ApiLogInfo(ByVal Message As String) Implements IServerAPI.LogInfo
        RaiseLogInfo(Message)
    End Sub

    ''' <summary>
    ''' Only sites flagged as auto-start are started. Start logs each failure, and the loop carries
    ''' on.
    ''' </summary>
    Public Sub AutoStart()

        For Each Site In fSites
            If Site.IsAutoStart Then Me.Start(Site)
        Next
    End Sub

    Public Function GetClientCurrentVersion() As Long
        Using Setting = SettingsLease()
            GetClientCurrentVersion = Setting.Item.UpdateInfo.ClientCurrentVersion
        End Using
    End Function

    Public Function GetDownloadBaseUrl() As String
        Using Setting = SettingsLease()
            GetDownloadBaseUrl = Setting.Item.UpdateInfo.BaseDownloadUrl
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown site guid.
    ''' </summary>
    Public Function GetLicense(SiteGuid As Guid) As BmsLicense Implements IServerAPI.GetLicense
        Dim Site = Me.GetSite(SiteGuid)
        If Site IsNot Nothing Then
            Return Site.GetLicense()
        Else : Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Expand Central, the central licence and version server; the program hands in its clients.
    ''' </summary>
    Public Shared LicenseService As ILicenseService
    ''' <summary>
    ''' The Expand Central methods call both shared services directly, so they must be assigned
    ''' before those calls run.
    ''' </summary>
    Public Shared VersionService As IVersionService

    Public Function GetLicenseFromExpandCentral(SiteCode As String, CurrentHash As String) As String Implements IServerAPI.GetLicenseFromExpandCentral
        Try
            ' Any exception from the call is logged, and the caller gets Nothing.
            Return LicenseService.GetLicense(SiteCode, CurrentHash).HandleError()
        Catch ex As Exception
            RaiseLogError($"Licence for site {SiteCode} from Expand Central failed: {ex.Message}", ex)
            Return Nothing
        End Try
    End Function

    Public Function GetServerSiteStatusAll() As List(Of ServerSiteStatus) Implements IServerAPI.GetServerSiteStatusAll
        Dim statuses As New List(Of ServerSiteStatus)
        For Each site In fSites
            statuses.Add(Me.GetServerSiteStatus(site))
        Next
        Return statuses
    End Function

    Public Function GetServerSiteStatus(SiteGuid As Guid) As ServerSiteStatus Implements IServerAPI.GetServerSiteStatus
        ' An unknown guid yields a new empty status rather than Nothing.
        If Me.HasSite(SiteGuid) Then
            Return Me.GetServerSiteStatus(GetSite(SiteGuid))
        Else : Return New ServerSiteStatus()
        End If
    End Function

    Public Function GetServerSiteStatus(Site As ServerSite) As ServerSiteStatus
        If Site IsNot Nothing Then
            Return Site.Status
        Else : Return New ServerSiteStatus
        End If
    End Function

    Public Function GetSite(SiteGuid As Guid) As ServerSite
        ' Linear search. The first site with a matching guid is returned.
        For Each lsite In fSites
            If lsite.SiteGuid = SiteGuid Then Return lsite
        Next
        Return Nothing
    End Function

    Public Function HasSite(SiteGuid As Guid) As Boolean
        Return GetSite(SiteGuid) IsNot Nothing
    End Function

    Public Sub Init()
        StatusServer = New ServiceHostEx(Me)
        ' Raising the pool minimum for worker and I/O threads to 50 lets bursts of pipe and site
        ' calls start without waiting for the pool's gradual thread injection.
        Dim MinThreads = 50
        ThreadPool.SetMinThreads(MinThreads, MinThreads)
        Using Setting = SettingsLease

            Dim Store = Setting.Item
            Dim NamedPipeBinding = BindingHelper.CreateNamedPipeBinding(Nothing)
            Dim addr = Server.GetLocalServerAPIUri(Store.Service.ServiceName)
            StatusServer.AddServiceEndpoint(GetType(IServerAPI), NamedPipeBinding, addr)
            StatusServer.Open()
        End Using

    End Sub

    Public Sub LoadSites()

        ' Sites are stopped before the list is cleared, so none is left running without a
        ' reference held here.
        Me.StopAll()

        fSites.Clear()
        Using Setting = SettingsLease()

            Dim Store As IServerSettingStore = Setting.Item
            If fSettings Is Nothing Then Exit Sub
            For Each SiteSetting In Store.Sites

                fSites.Add(New ServerSite(Me, SiteSetting.Guid))
            Next

        End Using
    End Sub

    ''' <summary>
    ''' The compiler fills in the method, file and line from each call site unless the caller passes
    ''' them, as LogError does for the method name.
    ''' </summary>
    Public Sub RaiseLogError(Message As String, ex As System.Exception,
            <System.Runtime.CompilerServices.CallerMemberName()>
            Optional MethodName As String = "NA",
            <System.Runtime.CompilerServices.CallerFilePath()>
            Optional File As String = "NA",
            <System.Runtime.CompilerServices.CallerLineNumber()>
            Optional LineNumber As Integer = Integer.MinValue)
        RaiseEvent ErrorOccurred(Me, New ErrorOccurredEventArgs(Message, ex, MethodName, File, LineNumber))
    End Sub

    Public Sub RaiseLogInfo(Message As String)
        RaiseEvent LogInfo(Message)
    End Sub

    Public Sub ReloadSettings() Implements IServerAPI.ReloadSettings

        RaiseLogInfo("Settings reloading...")

        Dim NewSettings As IServerSettingStore
        ' The current store produces its reloaded successor. The new cache object is installed
        ' before the old one is disposed, so later leases see the new store.
        Using Lease = SettingsLease()

            NewSettings = Lease.Item.Reload()

            Dim OldSettings = fSettings
            fSettings = New DisposableCacheObject(Of IServerSettingStore)(NewSettings)
            OldSettings.Dispose()
        End Using
        Using Setting = SettingsLease()

            Dim Store = Setting.Item
            ' Uses an index loop because sites are removed during the pass, and i only advances
            ' when a site stays. For example, with A, B and C where B is gone from the settings: A
            ' is kept and i becomes 1, B is removed, and C moves to index 1 and is checked next.
            Dim i As Integer = 0
            While i <= fSites.Count - 1
                Dim lSite = fSites(i)
                If Store.Sites.Where(Function(item) item.Guid = lSite.SiteGuid).FirstOrDefault() Is Nothing Then
                    RaiseLogInfo($"site ({lSite.SiteGuid}) is not found in current settings, will be stopped and removed from server")
                    lSite.Stop(True)
                    fSites.Remove(lSite)
                Else
                    i += 1
                End If
            End While

            ' A second pass adds sites that are new to the settings, starting them when marked
            ' auto-start, and refreshes the licence of sites already known.
            For Each SiteSetting In Store.Sites
                If Not Me.HasSite(SiteSetting.Guid) Then
                    RaiseLogInfo($"site ({SiteSetting.SiteCode}) has been added to the server configuration")
                    fSites.Add(New ServerSite(Me, SiteSetting.Guid))
                    If SiteSetting.AutoStart Then Me.Start(Me.GetSite(SiteSetting.Guid))
                Else
                    Me.GetSite(SiteSetting.Guid).RefreshLicense()
                End If
            Next

            RaiseLogInfo("Settings Reloaded")
        End Using
    End Sub

    ''' <summary>
    ''' Returns True whatever happens; per-site failures only show through ErrorOccurred.
    ''' </summary>
    Public Function StartAll() As Boolean Implements IServerAPI.StartAll
        For Each lServerSite In fSites
            Start(lServerSite)
        Next
        Return True
    End Function

    Public Function Start(SiteGuid As Guid) As Boolean Implements IServerAPI.Start
        ' An unknown guid reaches Start(Site) as Nothing and is ignored, and True is still
        ' returned.
        Me.Start(GetSite(SiteGuid))
        Return True
    End Function

    Public Sub Start(Site As ServerSite)
        Try
            If Site Is Nothing Then Exit Sub
            Site.Start()
        Catch ex As Exception
            RaiseLogError("Error on site open command: " & ex.Message, ex)
        End Try
    End Sub

    Public Function StopAll() As Boolean Implements IServerAPI.StopAll
        For Each lServerSite In fSites
            [Stop](lServerSite)
        Next
        Return True
    End Function

    Public Function [Stop](SiteGuid As Guid) As Boolean Implements IServerAPI.Stop
        Me.[Stop](GetSite(SiteGuid))
        Return True
    End Function

    Public Sub [Stop](Site As ServerSite)
        Try
            If Site Is Nothing Then Exit Sub
            Site.Stop(True)
        Catch ex As Exception
            RaiseLogError("Error on site close command: " & ex.Message, ex)
        End Try
    End Sub

    Public Function UpdateLicenseFromExpandCentral(SiteGuid As Guid) As Boolean Implements IServerAPI.UpdateLicenseFromExpandCentral
        ' A missing site is reported with a SiteMissing exception and gives False.
        If HasSite(SiteGuid) _
            Then Return GetSite(SiteGuid).UpdateLicenseFromExpandCentral()
        RaiseLogError("Update License for site " & SiteGuid.ToString & " failed, no site exists with this site code", New Exception("SiteMissing"))
        Return False
    End Function

    ''' <summary>
    ''' The newest client version Expand Central offers becomes the proposed client version.
    ''' </summary>
    Public Function UpdateVersionsFromExpandCentral() As Boolean Implements IServerAPI.UpdateVersionsFromExpandCentral
        Try
            Using Setting = SettingsLease()
                Dim Store = Setting.Item
                ' Asks for versions newer than GetCurrentVersionNumber. If none come back, the
                ' result is False and the proposed version is left unchanged.
                Dim Versions = VersionService.GetVersionsSince(Store.Service.ServiceName, GetCurrentVersionNumber(Store), False).HandleError()
                If Versions Is Nothing OrElse Versions.Length = 0 Then Return False
                ' For example, entries with client versions 4, 9 and 7 propose 9.
                Store.UpdateInfo.ProposedClientVersion = Versions.Max(Function(v) v.ClientCurrentVersion)
                Return True
            End Using
        Catch ex As Exception
            RaiseLogError($"Versions from Expand Central failed: {ex.Message}", ex)
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops all sites first, then closes the status pipe host.
        StopAll()
        StatusServer.Close()
    End Sub

    Private Sub GetVersionInfo()

    End Sub

    Public Property AutoUpgrade As Boolean
        Get
            Return _autoUpgrade
        End Get
        Set(value As Boolean)
            _autoUpgrade = value
            ' Pushes the value to each site currently in the list.
            For Each Site In fSites
                Site.AutoUpgrade = value
            Next
        End Set
    End Property

    Public ReadOnly Property SettingsLease() As CachedObjectLease(Of IServerSettingStore)
        Get
            ' Each read obtains a new lease from the current cache object. Callers release it with
            ' Using.
            Return fSettings.ObtainLease()
        End Get
    End Property
End Class
End Namespace
