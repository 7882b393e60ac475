Namespace Core.Setting
    ''' <summary>
    ''' A copy in memory of a site's settings, so that a running site keeps its settings while the
    ''' store is reloaded or saved. The sub-settings are shared with the source.
    ''' </summary>
    Public Class MemoryServerSiteSetting
        Inherits XmlServerSiteSetting

        Public Sub New(Source As XmlServerSiteSetting)
            Guid = Source.Guid
            SiteCode = Source.SiteCode
            AutoStart = Source.AutoStart
            ConnectionString = Source.ConnectionString
            DataStoragePath = Source.DataStoragePath
            LicenseData = Source.LicenseData
            HttpTransport = Source.HttpTransport
            LiteHttpTransport = Source.LiteHttpTransport
            Certificate = Source.Certificate
            Email = Source.Email
            SmsGatewayUrl = Source.SmsGatewayUrl
            ServiceMaxCalls = Source.ServiceMaxCalls
            ServiceMaxSessions = Source.ServiceMaxSessions
            ServiceMaxInstances = Source.ServiceMaxInstances
            ServiceMaxDataSize = Source.ServiceMaxDataSize
        End Sub
    End Class
End Namespace
