Imports Xunit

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

End Class
