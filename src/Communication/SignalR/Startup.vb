Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports Owin

Namespace Communication.SignalR
''' <summary>
''' OWIN start-up of a site's SignalR server (ServerSiteServiceOwinServer.Start): hub errors go to
''' the error report, every hub connection and call passes AuthenticationAttribute, then the hubs
''' are mapped at /signalr.
''' </summary>
Public Class Startup
    Public Sub Configuration(ByVal app As IAppBuilder)
        ' Each start gets its own resolver and so its own hub pipeline: SignalR refuses modules
        ' added to a pipeline that has already run, which a site restart would otherwise do.
        Dim config As New HubConfiguration With {.Resolver = New DefaultDependencyResolver()}
        Dim auth As New AuthenticationAttribute()
        config.Resolver.Resolve(Of IHubPipeline)().AddModule(New ErrorReportingModule()).AddModule(New AuthorizeModule(auth, auth))
        app.MapSignalR(config)
    End Sub
End Class
End Namespace
