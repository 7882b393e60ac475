Namespace Core.Setting
    ''' <summary>
    ''' The settings of one site the server runs. The sub-settings have their XML classes as types,
    ''' so that one class serves the settings file, WCF and the code.
    ''' </summary>
    Public Interface IServerSiteSetting
        Inherits IServiceSetting

        ReadOnly Property SiteCode As String
        ReadOnly Property ConnectionString As String
        ReadOnly Property DataStoragePath As String
        ''' <summary>Base64 of the licence document (see LicenseHelper).</summary>
        ReadOnly Property LicenseData As String
        ''' <summary>Address and port of the OWIN/SignalR server.</summary>
        ReadOnly Property HttpTransport As XmlTransportSetting
        ''' <summary>Address and port of the WCF https endpoint.</summary>
        ReadOnly Property LiteHttpTransport As XmlTransportSetting
        ReadOnly Property Certificate As XmlCertificateSetting
        ReadOnly Property Email As XmlEmailSetting
        ReadOnly Property SmsGatewayUrl As String
        ReadOnly Property ServiceMaxCalls As Integer
        ReadOnly Property ServiceMaxSessions As Integer
        ReadOnly Property ServiceMaxInstances As Integer
    End Interface
End Namespace
