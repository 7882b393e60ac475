' Hosts one server object as a WCF service for a site, exposing its contract on an HTTPS endpoint
' and a named-pipe endpoint built from the site's settings. The constructor hands the instance to
' ServiceHostEx, which registers the error handler. Init then applies throttling, adds both
' endpoints, attaches per-endpoint behaviours and sets credentials, all before the host opens.
' OnClosed shuts down any HttpListener the channel dispatchers still hold. ServerSiteStatus is a
' separate holder for a site's online flag, status code and description.
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.IdentityModel.Selectors

Namespace Communication
Public Class ServerSiteServiceWcfHost(Of T As ServerObjectBase, I As {Class, IBaseService})
    Inherits ServiceHostEx

    Dim fServer As T
    ReadOnly Property Server As T
        Get
            Return fServer
        End Get
    End Property

    ReadOnly Property ServiceClassType As Type
        Get
            Return GetType(T)
        End Get
    End Property

    ReadOnly Property ServiceContractType As Type
        Get
            Return GetType(I)
        End Get
    End Property

    ''' <summary>
    ''' Hosting an existing instance makes WCF route every call to that one object. fServer must be
    ''' set before Init, because Init reads the site settings through it.
    ''' </summary>
    Sub New(ByVal serviceInstance As T)
        MyBase.New(serviceInstance)
        fServer = serviceInstance
        Init()
    End Sub


    Private Sub Init()
        Dim SiteSetting As Core.Setting.IServerSiteSetting = fServer.ServerSiteService.GetSetting
        SetThrottle(SiteSetting.ServiceMaxCalls, SiteSetting.ServiceMaxSessions, SiteSetting.ServiceMaxInstances)

        Dim uri As String = String.Format("https://{0}:{1}/expand/{2}/x/{3}",
                                          SiteSetting.LiteHttpTransport.Address,
                                          SiteSetting.LiteHttpTransport.Port, SiteSetting.SiteCode, Me.ServiceContractType.Name)
        fServer.ServerSiteService.LogInfo(Me.ServiceContractType.Name, $"site ({SiteSetting.SiteCode}) {Me.ServiceContractType.Name} service Http Binding Initializing (proposed uri {uri})")


        Dim HttpBinding As CustomBinding = BindingHelper.CreateNetHttpBinding(SiteSetting)
        Dim addressHTTP As New Uri(uri)
        Me.AddServiceEndpoint(Me.ServiceContractType, HttpBinding, addressHTTP)
        fServer.ServerSiteService.LogInfo(Me.ServiceContractType.Name, $"site ({SiteSetting.SiteCode}) {Me.ServiceContractType.Name} service Https Binding Initialized ({addressHTTP.ToString})")


        Dim PipeBinding As NetNamedPipeBinding = BindingHelper.CreateNamedPipeBinding(SiteSetting)
        Dim uriPIPE As Uri = BindingHelper.CreateNamedPipeUri(SiteSetting, Me.ServiceContractType)
        Me.AddServiceEndpoint(Me.ServiceContractType, PipeBinding, uriPIPE)
        fServer.ServerSiteService.LogInfo(Me.ServiceContractType.Name, $"site ({SiteSetting.SiteCode}) {Me.ServiceContractType.Name} service NamedPipe Binding Initialized ({uriPIPE.ToString})")


        ' Runs after both endpoints are added, so each gets its own ErrorHandlerBehavior and the
        ' raised serializer limit; an endpoint added after Init would get neither.
        For Each endpoint As ServiceEndpoint In Me.Description.Endpoints
            'Add error handling
            endpoint.EndpointBehaviors.Add(New ErrorHandlerBehavior())

            '' Increase serializer depth
            For Each operation As OperationDescription In endpoint.Contract.Operations
                ' Operations without a DataContractSerializerOperationBehavior are left unchanged.
                Dim serializerBehaviour As DataContractSerializerOperationBehavior = operation.Behaviors.Find(Of DataContractSerializerOperationBehavior)()
                If serializerBehaviour IsNot Nothing Then
                    ' Increase obj graph size
                    serializerBehaviour.MaxItemsInObjectGraph = Integer.MaxValue

                End If
            Next
        Next

        ' Username credentials go to ServerDomainAuthentication, built with the hosted server, and
        ' client certificates go to CustomCertificateValidator. Each is used only because its mode
        ' is set to Custom.
        Me.Credentials.ServiceCertificate.Certificate = SiteSetting.Certificate.GetCertificate
        'Set Custom Auth Handler
        Me.Credentials.UserNameAuthentication.CustomUserNamePasswordValidator = New ServerDomainAuthentication(fServer)
        Me.Credentials.UserNameAuthentication.UserNamePasswordValidationMode = System.ServiceModel.Security.UserNamePasswordValidationMode.Custom

        'Set Custom Cert Validator
        Me.Credentials.ClientCertificate.Authentication.CertificateValidationMode = System.ServiceModel.Security.X509CertificateValidationMode.Custom
        Me.Credentials.ClientCertificate.Authentication.CustomCertificateValidator = New CustomCertificateValidator

    End Sub

    ''' <summary>
    ''' Runs after the base close. Each dispatcher's listener is asked for an HttpListener, and
    ''' those that return Nothing are skipped. Any exception here is swallowed, so closing cannot
    ''' fail at this step.
    ''' </summary>
    Protected Overrides Sub OnClosed()
        MyBase.OnClosed()
        Try
            For Each d As ChannelDispatcherBase In Me.ChannelDispatchers
                Using l As HttpListener = d.Listener.GetProperty(Of HttpListener)()
                    If l IsNot Nothing Then

                        l.Abort()
                        l.Stop()

                    End If
                End Using
            Next
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnClosing()
        MyBase.OnClosing()

    End Sub

End Class


''' <summary>
''' Both constructors leave SiteGuid at its default, so it has to be set separately.
''' </summary>
Public Class ServerSiteStatus
    Private fIsOnline As Boolean
    Private fSiteGuid As Guid

    Private fStatusCode As ServerSiteStatusEnum

    Private fStatusDescription As String

    Public Sub New(ByVal IsOnline As Boolean, ByVal StatusCode As ServerSiteStatusEnum, ByVal Description As String)
        MyBase.New()
        Me.IsOnline = IsOnline
        Me.StatusCode = StatusCode
        Me.StatusDescription = Description
    End Sub

    ''' <summary>
    ''' Default status: offline, code OK and an empty description.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.IsOnline = False
        Me.StatusCode = ServerSiteStatusEnum.OK
        Me.StatusDescription = ""
    End Sub

    Public Property IsOnline() As Boolean
        Get
            Return Me.fIsOnline
        End Get
        Set(ByVal value As Boolean)
            Me.fIsOnline = value
        End Set
    End Property

    Public Property SiteGuid() As Guid
        Get
            Return Me.fSiteGuid
        End Get
        Set(ByVal value As Guid)
            Me.fSiteGuid = value
        End Set
    End Property

    Public Property StatusCode() As ServerSiteStatusEnum
        Get
            Return Me.fStatusCode
        End Get
        Set(ByVal value As ServerSiteStatusEnum)
            Me.fStatusCode = value
        End Set
    End Property

    Public Property StatusDescription() As String
        Get
            Return Me.fStatusDescription
        End Get
        Set(ByVal value As String)
            Me.fStatusDescription = value
        End Set
    End Property


End Class


End Namespace
