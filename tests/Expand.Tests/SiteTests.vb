Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Serialization
Imports Expand.Communication
Imports Expand.Communication.Services.Win
Imports Expand.Core.Setting
Imports Xunit

''' <summary>
''' Tests Server's site lifecycle against a fresh TestSite, which has its own temporary folder and
''' free loopback ports. Sites are started and stopped by Guid, and status is read through
''' GetServerSiteStatus and GetServerSiteStatusAll. Listening then confirms that the HTTP port is
''' really bound or released. Failure cases hold a site's port with a TcpListener during the start
''' and collect ErrorOccurred messages. Reload cases edit t.Store, Save it and call ReloadSettings.
''' The Collection attribute makes xUnit run these tests one after another rather than in parallel.
''' </summary>
<Collection("SiteStart")>
Public Class SiteTests

    <Fact>
    Public Sub ServerStartsAndStopsItsSite()
        Using t As New TestSite
            t.Server.AutoStart()
            Dim status = t.Server.GetServerSiteStatus(t.SiteGuid)
            Assert.True(status.IsOnline)
            t.Server.StopAll()
            Assert.False(t.Server.GetServerSiteStatus(t.SiteGuid).IsOnline)
        End Using
    End Sub

    ''' <summary>
    ''' Connects over TCP to the loopback port. A successful connect means something is bound there,
    ''' and a refused connect raises SocketException, which yields False.
    ''' </summary>
    Private Shared Function Listening(port As Integer) As Boolean
        Using client As New TcpClient
            Try
                client.Connect(IPAddress.Loopback, port)
                Return True
            Catch ex As SocketException
                Return False
            End Try
        End Using
    End Function

    <Fact>
    Public Sub SiteStopsAndStartsAgainByItsGuid()
        Using t As New TestSite
            t.Server.AutoStart()
            ' A second start of a running site does nothing.
            Assert.True(t.Server.Start(t.SiteGuid))
            Assert.Equal(ServerSiteStatusEnum.OK, t.Server.GetServerSiteStatus(t.SiteGuid).StatusCode)
            Assert.True(t.Server.Stop(t.SiteGuid))
            ' Assert.Single fails unless the server reports exactly one site, and returns that
            ' site's status for the checks below.
            Dim status = Assert.Single(t.Server.GetServerSiteStatusAll())
            Assert.Equal(t.SiteGuid, status.SiteGuid)
            Assert.False(status.IsOnline)
            Assert.Equal("Stopped", status.StatusDescription)
            ' A stopped site must have released its HTTP port, not just report itself offline.
            Assert.False(Listening(t.HttpPort))

            Assert.True(t.Server.Start(t.SiteGuid))
            Assert.True(t.Server.GetServerSiteStatus(t.SiteGuid).IsOnline)
            Assert.True(Listening(t.HttpPort))
        End Using
    End Sub

    <Fact>
    Public Sub FailedStartIsReportedAndTheSiteCanStartLater()
        Using t As New TestSite
            Dim errors As New List(Of String)
            AddHandler t.Server.ErrorOccurred, Sub(sender, e) errors.Add(e.Message)
            ' Binding the site's HTTP port first makes the site's own open fail during AutoStart.
            Dim blocker As New TcpListener(IPAddress.Loopback, t.HttpPort)
            blocker.Start()
            Try
                t.Server.AutoStart()
            Finally
                blocker.Stop()
            End Try
            Dim status = t.Server.GetServerSiteStatus(t.SiteGuid)
            Assert.False(status.IsOnline)
            Assert.Equal(ServerSiteStatusEnum.Failed, status.StatusCode)
            Assert.Contains(errors, Function(m) m.StartsWith("Error on site open command"))

            ' The return value is not asserted, so success is judged only by the online status.
            t.Server.Start(t.SiteGuid)
            Assert.True(t.Server.GetServerSiteStatus(t.SiteGuid).IsOnline)
        End Using
    End Sub

    <Fact>
    Public Sub ReloadSettingsStartsAnAddedSiteAndDropsARemovedOne()
        Using t As New TestSite
            ' The added site gets its own database file and a fresh free port, so it cannot clash
            ' with the existing site.
            Dim added As New XmlServerSiteSetting With {
                .Guid = Guid.NewGuid, .SiteCode = "ADDED", .AutoStart = True,
                .ConnectionString = "Data Source=" & Path.Combine(t.Folder, "added.db"),
                .DataStoragePath = t.Folder,
                .HttpTransport = New XmlTransportSetting With {.Address = "127.0.0.1", .Port = TestSite.FreePort()}}
            t.Store.Sites.Add(added)
            t.Store.Save()
            t.Server.ReloadSettings()
            Assert.Equal(2, t.Server.GetServerSiteStatusAll().Count)
            Assert.True(t.Server.GetServerSiteStatus(added.Guid).IsOnline)
            ' The original site was never started in this test, so the reload is expected to start
            ' only the newly added AutoStart site.
            Assert.False(t.Server.GetServerSiteStatus(t.SiteGuid).IsOnline)
            Assert.True(Listening(added.HttpTransport.Port))

            t.Store.Sites.Remove(added)
            t.Store.Save()
            t.Server.ReloadSettings()
            ' After the removal is saved and reloaded, the site must be gone from the server
            ' entirely, not just stopped, and its port must be released.
            Assert.False(t.Server.HasSite(added.Guid))
            Assert.Equal(t.SiteGuid, Assert.Single(t.Server.GetServerSiteStatusAll()).SiteGuid)
            Assert.False(Listening(added.HttpTransport.Port))
        End Using
    End Sub

    <Fact>
    Public Sub ReloadSettingsGoesOnPastAnAddedSiteThatFailsToStart()
        Using t As New TestSite
            Dim errors As New List(Of String)
            AddHandler t.Server.ErrorOccurred, Sub(sender, e) errors.Add(e.Message)
            Dim failing As New XmlServerSiteSetting With {
                .Guid = Guid.NewGuid, .SiteCode = "FAILING", .AutoStart = True,
                .ConnectionString = "Data Source=" & Path.Combine(t.Folder, "failing.db"), .DataStoragePath = t.Folder,
                .HttpTransport = New XmlTransportSetting With {.Address = "127.0.0.1", .Port = TestSite.FreePort()}}
            Dim added As New XmlServerSiteSetting With {
                .Guid = Guid.NewGuid, .SiteCode = "ADDED", .AutoStart = True,
                .ConnectionString = "Data Source=" & Path.Combine(t.Folder, "added.db"), .DataStoragePath = t.Folder,
                .HttpTransport = New XmlTransportSetting With {.Address = "127.0.0.1", .Port = TestSite.FreePort()}}
            t.Store.Sites.Add(failing)
            t.Store.Sites.Add(added)
            t.Store.Save()
            ' Only the first added site's port is held, so that site fails while the second one
            ' can still bind.
            Dim blocker As New TcpListener(IPAddress.Loopback, failing.HttpTransport.Port)
            blocker.Start()
            Try
                t.Server.ReloadSettings()
            Finally
                blocker.Stop()
            End Try
            Assert.Equal(ServerSiteStatusEnum.Failed, t.Server.GetServerSiteStatus(failing.Guid).StatusCode)
            Assert.Contains(errors, Function(m) m.StartsWith("Error on site open command"))
            ' The second site coming online shows that the reload carries on after the first site
            ' fails.
            Assert.True(t.Server.GetServerSiteStatus(added.Guid).IsOnline)
        End Using
    End Sub

    <Fact>
    Public Sub NoLicenceIsReportedAndExpandCentralRefusesUpdates()
        Using t As New TestSite
            Dim errors As New List(Of String)
            AddHandler t.Server.ErrorOccurred, Sub(sender, e) errors.Add(e.Message)
            ' No licence has been stored for the test site, so none is returned.
            Assert.Null(t.Server.GetLicense(t.SiteGuid))
            Assert.False(t.Server.UpdateLicenseFromExpandCentral(t.SiteGuid))
            Assert.False(t.Server.UpdateLicenseFromExpandCentral(Guid.NewGuid))
            ' Two errors are expected, one for each refused update: one for the existing site and
            ' one for an unknown Guid.
            Assert.Equal(2, errors.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsStoreTakesTheProposedClientVersionAndTheServerVersion()
        ' A unique name in the temp folder keeps runs from sharing a settings file.
        Dim settingsFile = Path.Combine(Path.GetTempPath(), "expand-settings-" & Guid.NewGuid.ToString("N") & ".settingdata")
        Try
            Dim setting As New XmlServerSettingStore
            ' Worked case: current 3 and proposed 5 are expected to load as current 5 and proposed
            ' 0.
            setting.UpdateInfo.ClientCurrentVersion = 3
            setting.UpdateInfo.ProposedClientVersion = 5
            Using writer As New StreamWriter(settingsFile)
                Call New XmlSerializer(GetType(XmlServerSettingStore)).Serialize(writer, setting)
            End Using

            ' The returned store is discarded. The test relies on this call having written the
            ' updated versions back to the file that Load reads next.
            ServerSettingHelper.GetSettingsStore(settingsFile)
            Dim info = XmlServerSettingStore.Load(settingsFile).UpdateInfo
            Assert.Equal(5L, info.ClientCurrentVersion)
            Assert.Equal(0L, info.ProposedClientVersion)
            ' The server version is expected to be the version number taken for the Server type.
            Assert.Equal(Expand.Core.CommonModule.GetVersionNumber(Of Server)(), info.ServerCurrentVersion)
        Finally
            ' The temporary file is removed even when an assertion fails.
            File.Delete(settingsFile)
        End Try
    End Sub

End Class
