Namespace Core.Setting
    ''' <summary>
    ''' How a client reaches a site: https://{LiteHttp.Address}:{LiteHttp.Port}/expand/{DbCode}/x/...
    ''' with the client certificate in Certificate.
    ''' </summary>
    Public Interface IRemoteSiteSetting
        Inherits IServiceSetting, IProxySetting

        ReadOnly Property Certificate As XmlCertificateSetting
        ReadOnly Property LiteHttp As ITransportSetting
        ReadOnly Property DbCode As String
    End Interface
End Namespace
