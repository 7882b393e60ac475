' Wraps a self-hosted OWIN web app that runs the SignalR startup for one site. Construction gives
' the SignalR hub the site's database layer and builds the listen URL from the site's HTTP
' transport settings. Start launches the app, and Stop or Dispose tears it down.
Imports Expand.Core.Setting
Imports Microsoft.Owin.Hosting

Namespace Communication
Public Class ServerSiteServiceOwinServer
    Inherits ServerObjectBase
    Implements IDisposable

    Private Server As IDisposable
    Private WebOptions As Microsoft.Owin.Hosting.StartOptions

    Public Sub New(ByVal ServerSiteService As ServerSiteService)
        MyBase.New(ServerSiteService)
        Init()
    End Sub

    Public Sub Init()
        Communication.SignalR.SystemHub.SessionProvider = Me.ServerSiteService.DbLayer
        Dim Settings As Expand.Core.Setting.MemoryServerSiteSetting = Me.GetSetting()
        WebOptions = New Microsoft.Owin.Hosting.StartOptions()

        Dim url As String = $"http://{Settings.HttpTransport.Address}:{Settings.HttpTransport.Port}/"
        url = url.Replace("0.0.0.0", "+")
        WebOptions.Urls.Add(url)
        Me.LogInfo($"site ({url}) Owin/SignalR service Initialized")
    End Sub

    Public Sub Start()
        Server = WebApp.Start(Of Expand.Communication.SignalR.Startup)(WebOptions)
    End Sub

    Public Sub [Stop]()
        Server.Dispose()
        ' Clearing the field makes State report Closed again.
        Server = Nothing
    End Sub

    Public Function GetSetting() As Expand.Core.Setting.MemoryServerSiteSetting
        Return Me.Site.GetSetting()
    End Function

    Public ReadOnly Property State() As ServiceModel.CommunicationState
        Get
            If Server Is Nothing _
             Then Return ServiceModel.CommunicationState.Closed _
             Else Return ServiceModel.CommunicationState.Opened
        End Get
    End Property

    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag keeps a second Dispose from disposing the web app again.
        If Not Me.disposedValue Then
            If disposing Then
                Me.Server?.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Public Overrides Function GetServiceName() As String
        Return "OwinServer"
    End Function
End Class
End Namespace
