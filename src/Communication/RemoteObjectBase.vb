' Gives clients of a remote service contract T a pool of channels built from one shared
' ChannelFactory. The constructor checks the client certificate, builds the factory through
' ConfigureFactory, takes one channel through the pool, and only then marks the object connected
' and calls OnReady. Callers get channels through NewLease and, when an operation fails, pass the
' exception and a retry count to HandleOperationException. That method turns known faults into
' exceptions, stops after MaxRetryCount, and rebuilds the factory when the security context has
' expired. Dispose rebuilds the factory once more with a disposing marker in the user name before
' it closes everything.
Imports System.Configuration
Imports System.IdentityModel.Selectors
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports Expand.Communication.Services
Imports Expand.Core
Imports Expand.Core.Setting
Imports Expand.Extensions

Namespace Communication
Public MustInherit Class RemoteObjectBase(Of T As {Class, IBaseService, IDisposable})
    Inherits RemoteObjectCore
    Implements IDisposable
    Implements IRemoteObjectBase
    Protected Const INTMaxKb As Integer = 1000000

    ''' <summary>
    ''' Read only when ChannelPool first creates the pool, which already happens in the constructor
    ''' through ConfigureFactory, so later changes don't resize the existing pool.
    ''' </summary>
    Public ChannelPoolCount As Integer = 5
    ''' <summary>
    ''' With the default of 3, HandleOperationException lets RetryCount 3 through and throws for
    ''' RetryCount 4.
    ''' </summary>
    Public MaxRetryCount As Integer = 3
    Protected fBinding As Binding
    Protected fEndpoint As EndpointAddress
    Protected fFactory As ChannelFactory(Of T)
    Protected fFaults As Integer
    Private disposedValue As Boolean
    Private fBindingSetting As ITransportSetting

    Private fChannelPool As ClientPool(Of T)
    Private fCredentials As RemoteCredentialInfo
    Private fHardwareKey As String
    Private fIsConnected As Boolean
    Private fRemoteHostSetting As IRemoteSiteSetting
    ''' <summary>
    ''' Set by Dispose before its last ConfigureFactory, so the user name built then gets a trailing
    ''' "|true" field.
    ''' </summary>
    Private IsDisposing As Boolean


    Public Sub New(RemoteHostSetting As IRemoteSiteSetting)
        Me.New(RemoteHostSetting, "eXpandTestCommunicationUser", "<communication-password>")
    End Sub

    Public Sub New(RemoteHostSetting As IRemoteSiteSetting, Username As String, Password As String, Optional HardwareKey As String = Nothing)
        xInfo(Date.Now.ToString("HH:mm:ss.fff") & " - New RemoteObjectBase")
        fRemoteHostSetting = RemoteHostSetting
        SetHardwareKey(HardwareKey)
        fCredentials = New RemoteCredentialInfo(Username, Password)
        ' Checked before any binding or factory exists; the same data is Base64-decoded later in
        ' ConfigureFactory.
        If String.IsNullOrEmpty(RemoteHostSetting.Certificate.Data) Then Throw New ConfigurationErrorsException("No Client Certificate configured, cannot connect")
        fBindingSetting = RemoteHostSetting.LiteHttp
        ' ConfigureFactory reads fRemoteHostSetting and fCredentials, so both must be assigned
        ' before this call.
        ConfigureFactory()
        ' Takes (and so opens) one channel during construction, before IsConnected is set, and puts
        ' it back in the pool.
        ChannelPool.Return(ChannelPool.Take())
        ' IsConnected becomes True only if building the factory and taking the channel threw
        ' nothing.
        fIsConnected = True
        OnReady()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Fault codes "ServerError" and "AuthError" put the SubCode name in the message, and
    ''' "AuthFailure" uses only the fault message. Other faults and non-fault exceptions fall
    ''' through, and returning normally tells the caller it may retry.
    ''' </summary>
    Public Sub HandleOperationException(ex As Exception, RetryCount As Integer)
        If TypeOf ex Is FaultException Then
            Dim faultEx = DirectCast(ex, FaultException)

            If faultEx.Code.Name = "ServerError" Then
                Throw New Exception("Error occurred on server: " + faultEx.Code.SubCode.Name + Environment.NewLine + faultEx.Message, New Exception(faultEx.Message))
            End If

            If faultEx.Code.Name = "AuthFailure" Then
                Throw New Exception("Authentication Error: " + faultEx.Message)
            End If

            If faultEx.Code.Name = "AuthError" Then
                Throw New Exception("Authentication Error: " + faultEx.Code.SubCode.Name, New Exception(faultEx.Message))
            End If
        End If

        If RetryCount > MaxRetryCount Then
            Throw New ExcessiveFaultException(ex)
        End If

        ' Only an expired or invalid security context clears the pool and rebuilds the factory;
        ' other failures leave the channels as they are.
        If IsSecurityContextFaultException(ex) Then
            ConfigureFactory()
        End If
    End Sub

    Public Function NewLease() As Lease(Of T)
        Return New Lease(Of T)(ChannelPool)
    End Function
    Friend Sub ConfigureFactory()
        ' Failures while clearing the pool are ignored so the factory is still rebuilt.
        Try
            ChannelPool.Clear()
        Catch ex As Exception
        End Try

        fBinding = BindingHelper.CreateNetHttpBinding(RemoteHostSetting, RemoteHostSetting)
        fEndpoint = New EndpointAddress(
            New Uri($"https://{RemoteHostSetting.LiteHttp.Address}:{RemoteHostSetting.LiteHttp.Port}/expand/{RemoteHostSetting.DbCode}/x/{GetType(T).Name}"),
            New DnsEndpointIdentity(RemoteHostSetting.Certificate.GetCertificate.GetNameInfo(System.Security.Cryptography.X509Certificates.X509NameType.DnsName, False)))
        Dim newFactory As ChannelFactory(Of T) = New ChannelFactory(Of T)(fBinding, fEndpoint)
        ' Lifts MaxItemsInObjectGraph to Integer.MaxValue on each operation that has a
        ' DataContractSerializer behavior, so large object graphs are not refused.
        For Each op In newFactory.Endpoint.Contract.Operations
            Dim OperationSerializerBehavior = op.Behaviors.Find(Of DataContractSerializerOperationBehavior)()
            If OperationSerializerBehavior IsNot Nothing Then
                OperationSerializerBehavior.MaxItemsInObjectGraph = Integer.MaxValue
            End If
        Next

        ' Fields are pipe-separated, and ConnectionKey itself holds three, so the result reads
        ' "version|hardwareKey|session|userId|username|". While disposing, the last field is
        ' "|true", so the string ends in "username||true".
        newFactory.Credentials.UserName.UserName = String.Format("{0}|{1}|{2}|{3}", ConnectionKey, Credentials.UserId, Credentials.Username, If(IsDisposing, "|true", String.Empty))
        newFactory.Credentials.UserName.Password = Credentials.Password
        ' One certificate, built from the Base64 data and PlainPassword, serves as both the client
        ' certificate and the default service certificate. The service certificate is then checked
        ' by CustomCertificateValidator.
        newFactory.Credentials.ClientCertificate.Certificate = New System.Security.Cryptography.X509Certificates.X509Certificate2(Convert.FromBase64String(fRemoteHostSetting.Certificate.Data), fRemoteHostSetting.Certificate.PlainPassword)
        newFactory.Credentials.ServiceCertificate.DefaultCertificate = New System.Security.Cryptography.X509Certificates.X509Certificate2(Convert.FromBase64String(fRemoteHostSetting.Certificate.Data), fRemoteHostSetting.Certificate.PlainPassword)
        newFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = ServiceModel.Security.X509CertificateValidationMode.Custom
        newFactory.Credentials.ServiceCertificate.Authentication.CustomCertificateValidator = New CustomCertificateValidator()
        ' The new factory is published before the old one is closed, so ChannelFactory already
        ' returns the new factory while the old one shuts down.
        Dim previousFactory = fFactory
        fFactory = newFactory

        If previousFactory IsNot Nothing Then
            Try
                ' Errors closing the old factory are ignored; the new one is already in place.
                previousFactory.CloseOrAbort(True)
            Catch ex As Exception
            End Try
        End If
        xInfo(Date.Now.ToString("HH:mm:ss.fff") & " - configured factory")
    End Sub
    ''' <summary>
    ''' Runs OnDisposing, sets IsDisposing, clears the pool and rebuilds the factory so its
    ''' credentials carry the disposing marker. It then takes and returns one channel under those
    ''' credentials before clearing the pool and closing the factory.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                OnDisposing()
                IsDisposing = True
                ChannelPool.Clear()
                ConfigureFactory()
                ChannelPool.Return(ChannelPool.Take())
                ChannelPool.Clear()
                fFactory.CloseOrAbort(False)
                fFactory = Nothing
                fChannelPool = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    Protected Overridable Sub OnDisposing()


    End Sub

    Protected Overridable Sub OnReady()
    End Sub

    Private Function IsSecurityContextFaultException(ex As Exception) As Boolean

        ' Matches on message text and recurses through InnerException, so a matching message is
        ' found however deeply it is wrapped.
        If ex.Message.Contains("message contains an invalid or expired security context token") Then Return True
        If ex.Message.Contains("security context token is expired or is not valid") Then Return True
        If ex.InnerException IsNot Nothing Then Return IsSecurityContextFaultException(ex.InnerException)
        Return False

    End Function

    Public ReadOnly Property ConnectionKey As String
        Get
            ' Gives "version|hardwareKey|sessionId", which ConfigureFactory places first in the
            ' user name.
            Return Core.GetVersionNumber(Of Services.BmsClient)().ToString & "|" & HardwareKey & "|" & CurrentSessionId.ToString()

        End Get
    End Property

    ''' <summary>
    ''' The new credentials reach the factory only at the next ConfigureFactory call.
    ''' </summary>
    Public Sub SetCredentials(Credentials As RemoteCredentialInfo)
        fCredentials = Credentials
    End Sub

    Public ReadOnly Property Credentials As RemoteCredentialInfo
        Get
            Return fCredentials
        End Get
    End Property

    Public ReadOnly Property CurrentSessionId As Integer
        Get
            Return System.Diagnostics.Process.GetCurrentProcess.SessionId
        End Get
    End Property

    Public ReadOnly Property HardwareKey As String
        Get
            ' Computed by LicenseHelper.GetHardwareKey on first read when none was set;
            ' SetHardwareKey with Nothing or an empty string makes the next read compute it again.
            If String.IsNullOrEmpty(fHardwareKey) Then
                fHardwareKey = Core.Licensing.LicenseHelper.GetHardwareKey()
            End If

            Return fHardwareKey
        End Get
    End Property

    Public Sub SetHardwareKey(key As String)
        fHardwareKey = key
    End Sub

    Public ReadOnly Property IsConnected As Boolean Implements IRemoteObjectBase.IsConnected
        Get
            Return fIsConnected
        End Get
    End Property

    Public Property ProxySettings As IProxySetting

    Public ReadOnly Property RemoteHostSetting As IRemoteSiteSetting
        Get
            Return fRemoteHostSetting
        End Get
    End Property

    Friend ReadOnly Property ChannelFactory As ChannelFactory(Of T)
        Get
            Return fFactory
        End Get
    End Property

    Public ReadOnly Property ChannelPool As ClientPool(Of T)
        Get
            ' Created lazily from ChannelPoolCount and this object; Dispose sets fChannelPool to
            ' Nothing, so a later read builds a new pool.
            If fChannelPool Is Nothing Then
                fChannelPool = New Services.ClientPool(Of T)(ChannelPoolCount, Me)
            End If

            Return fChannelPool
        End Get
    End Property

    ''' <summary>
    ''' Value type holding the login; the two-argument constructor leaves UserId at 0 until it is
    ''' set.
    ''' </summary>
    Public Structure RemoteCredentialInfo

        Private fUserId As Integer
        Private fUsername As String
        Private fPassword As String

        Public ReadOnly Property Password As String
            Get
                Return fPassword
            End Get
        End Property

        Public Sub New(UserId As Integer, Username As String, Password As String)
            fUserId = UserId
            fUsername = Username
            fPassword = Password
        End Sub

        Public Sub New(Username As String, Password As String)
            fUsername = Username
            fPassword = Password
        End Sub

        Public Property UserId As Integer
            Get
                Return fUserId
            End Get
            Set(value As Integer)
                fUserId = value
            End Set
        End Property

        Public ReadOnly Property Username As String
            Get
                Return fUsername
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' Every message gets the prefix "Excessive fault count occurred: ".
    ''' </summary>
    Public Class ExcessiveFaultException
        Inherits Exception

        ''' <summary>
        ''' Reuses the wrapped exception's message and keeps that exception as InnerException.
        ''' </summary>
        Public Sub New(Exception As Exception)
            Me.New(Exception.Message, Exception)
        End Sub

        Public Sub New(message As String)
            MyBase.New("Excessive fault count occurred: " & message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New("Excessive fault count occurred: " & message, innerException)
        End Sub

    End Class
End Class
End Namespace
