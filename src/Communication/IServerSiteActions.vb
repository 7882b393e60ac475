' WCF contract a server site exposes for its settings, temp path, client version, download base
' URL and logging. Every result is wrapped in an OperationResult, so logging here waits for a
' reply instead of being one-way.
Imports System.Net.Security
Imports System.ServiceModel
Imports DevExpress.Xpo.DB
Imports Expand.Core.Setting

Namespace Communication
    <ServiceContract(ProtectionLevel:=ProtectionLevel.None)> _
    Public Interface IServerSiteActions

        ''' <summary>
        ''' These known types let the serializer carry these setting subtypes inside the returned
        ''' site setting.
        ''' </summary>
        <OperationContract()>
        <ServiceKnownType(GetType(XmlCertificateSetting))>
        <ServiceKnownType(GetType(XmlEmailSetting))>
        <ServiceKnownType(GetType(XmlTransportSetting))>
        Function GetSiteSetting() As OperationResult(Of XmlServerSiteSetting)

        <OperationContract()>
        Function GetTempPath() As OperationResult(Of String)

        <OperationContract()>
        Function GetClientCurrentVersion() As OperationResult(Of Long)

        <OperationContract()>
        Function GetDownloadBaseUrl() As OperationResult(Of String)

        <OperationContract()>
        Function LogError(Message As String, ex As Exception) As OperationResult(Of Boolean)

        <OperationContract()>
        Function LogInfo(Message As String) As OperationResult(Of Boolean)
    End Interface
End Namespace
