Namespace Core.Setting
    ''' <summary>
    ''' One site in the settings file: which site it is (Guid, SiteCode), whether the server starts
    ''' it by itself (AutoStart), and everything the site's services read.
    ''' </summary>
    Public Class XmlServerSiteSetting
        Implements IServerSiteSetting

        Public Property Guid As Guid
        Public Property SiteCode As String Implements IServerSiteSetting.SiteCode
        Public Property AutoStart As Boolean
        ''' <summary>Microsoft.Data.Sqlite form: "Data Source=/path/file.db".</summary>
        Public Property ConnectionString As String Implements IServerSiteSetting.ConnectionString
        Public Property DataStoragePath As String Implements IServerSiteSetting.DataStoragePath
        Public Property LicenseData As String Implements IServerSiteSetting.LicenseData
        Public Property HttpTransport As New XmlTransportSetting Implements IServerSiteSetting.HttpTransport
        Public Property LiteHttpTransport As New XmlTransportSetting Implements IServerSiteSetting.LiteHttpTransport
        Public Property Certificate As New XmlCertificateSetting Implements IServerSiteSetting.Certificate
        Public Property Email As New XmlEmailSetting Implements IServerSiteSetting.Email
        ''' <summary>Where SMSClient posts text messages.</summary>
        Public Property SmsGatewayUrl As String = "http://127.0.0.1:9090/sms" Implements IServerSiteSetting.SmsGatewayUrl
        Public Property ServiceMaxCalls As Integer = 200 Implements IServerSiteSetting.ServiceMaxCalls
        Public Property ServiceMaxSessions As Integer = 200 Implements IServerSiteSetting.ServiceMaxSessions
        Public Property ServiceMaxInstances As Integer = 200 Implements IServerSiteSetting.ServiceMaxInstances
        ''' <summary>KB</summary>
        Public Property ServiceMaxDataSize As Integer = 102400 Implements IServiceSetting.ServiceMaxDataSize
    End Class
End Namespace
