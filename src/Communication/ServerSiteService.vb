' Runs one site's services. On the first Start it creates the database layer, the WCF host for
' IBmsService (skipped on Mono) and the OWIN/SignalR server, then opens them; Stop and Abort shut
' them down. The database layer is built on first use of DbLayer, and at that moment it points the
' data module's session and setting hooks and the SMTP settings hook at this site. LogInfo and
' LogError raise LogMessage with the service name as a prefix. Deriving from MarshalByRefObject
' lets the object be used by reference across application domains.
Imports Expand.Communication.Services
Imports Expand.Core.Setting
Imports Expand.Data
Imports Expand.Data.Db

Namespace Communication
Public Class ServerSiteService
    Inherits System.MarshalByRefObject
    Implements IDisposable

    Public Delegate Sub LogMessageEventHandler(ByVal sender As Object, ByVal message As LogMessage)
    Public Event LogMessage As LogMessageEventHandler
    Private fBmsService As ServerSiteServiceWcfHost(Of BmsService, IBmsService)
    Private fOwinService As ServerSiteServiceOwinServer

    Public ReadOnly Property BmsService As ServerSiteServiceWcfHost(Of BmsService, IBmsService)
        Get
            Return fBmsService
        End Get
    End Property

    Public ReadOnly Property OwinService As ServerSiteServiceOwinServer
        Get
            Return fOwinService
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The OWIN server is disposed and the WCF host closed here, and any error from them is swallowed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposing Then

            Try
                Me.OwinService.Dispose()
            Catch ex As Exception

            End Try

            Try
                Me.BmsService?.Close()
            Catch ex As Exception

            End Try

        End If
    End Sub
    Private fSite As ServerSite
    Public ReadOnly Property Site() As ServerSite
        Get
            Return fSite
        End Get
    End Property
    Public Sub New(ByVal site As ServerSite)
        fSite = site
    End Sub
    ''' <summary>
    ''' Reading Datastore forces the database layer into existence.
    ''' </summary>
    Public ReadOnly Property Datastore() As DevExpress.Xpo.DB.IDataStore
        Get
            Return DbLayer.Datastore
        End Get
    End Property
    Private _dbLayer As DbLayer

    Public ReadOnly Property DbLayer() As DbLayer
        Get
            InitialiseDbLayer()
            Return _dbLayer
        End Get
    End Property

    Private Sub InitialiseDbLayer()

        ' The layer is created once; later reads reuse it, and the hooks set below stay pointed at
        ' this layer and site.
        If _dbLayer Is Nothing Then
            ' GetSetting reads through Site, so it relies on the site that the constructor stores.
            _dbLayer = New DbLayer(GetSetting().ConnectionString, True, False)
            DataModule.OnCreateSession = Function(userId) _dbLayer.GetSession()
            DataModule.OnGetSiteSetting = AddressOf fSite.GetSetting
            SmtpHelper.OnGetSettings = Function() GetSetting().Email
        End If
    End Sub
    Private IsInitiated As Boolean
    Private Sub Initiate()
        ' Runs only on the first Start. The OWIN server reads DbLayer while it is being built.
        InitialiseDbLayer()
        ' Mono's WCF overflows its stack describing IBmsService (a contract that inherits IDisposable
        ' through IBaseService) and has no NetHttpsBinding, so there the site runs without it.
        If Type.GetType("Mono.Runtime") Is Nothing Then fBmsService = New ServerSiteServiceWcfHost(Of BmsService, IBmsService)(New BmsService(Me))
        fOwinService = New ServerSiteServiceOwinServer(Me)
        IsInitiated = True
    End Sub
    Public Sub Start()

        If Not IsInitiated Then Me.Initiate()

        ' On Mono only the error is logged, and the OWIN server still starts.
        If Me.BmsService Is Nothing Then LogError("BmsService", "The WCF host cannot run on Mono; the site runs without it", Nothing) Else Me.BmsService.Open()
        Me.OwinService.Start()

    End Sub
    Public Sub [Stop]()
        ' Before the first Start neither service exists, and the null-conditional checks skip
        ' both. The OWIN server is stopped only while it is running.
        If Me.OwinService?.State = ServiceModel.CommunicationState.Opened Then Me.OwinService.Stop()
        Me.BmsService?.Close()
    End Sub
    Public Sub Abort()
        If Me.OwinService?.State = ServiceModel.CommunicationState.Opened Then Me.OwinService.Stop()
        ' Abort drops the WCF host without the orderly close that Stop performs.
        Me.BmsService?.Abort()
    End Sub
    Public Function GetSetting() As IServerSiteSetting
        Return Me.Site.GetSetting
    End Function

    Private SiteGuid As Guid
    Public Sub SetGuid(guid As Guid)
        Me.SiteGuid = guid
    End Sub

    Public Sub LogInfo(service As String, message As String)
        RaiseEvent LogMessage(Me, New LogMessage(Expand.Communication.LogMessage.LogType.Info, $"({service}) {message}"))
    End Sub

    Public Sub LogError(service As String, message As String, ex As Exception)
        ' ex may be Nothing, as on Mono from Start, and the text then ends in an empty part,
        ' giving "(BmsService) The WCF host cannot run on Mono; the site runs without it - ".
        RaiseEvent LogMessage(Me, New LogMessage(Expand.Communication.LogMessage.LogType.Error, $"({service}) {message} - {ex?.Message}", ex))
    End Sub


    Public ReadOnly Property State() As ServiceModel.CommunicationState
        Get
            Return ServiceModel.CommunicationState.Closed
        End Get
    End Property
End Class
End Namespace
