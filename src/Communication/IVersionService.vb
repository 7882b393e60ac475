' WCF contract that returns update info for versions since a given version number for a site code,
' optionally including betas.
Imports System.Net.Security
Imports System.ServiceModel
Imports DevExpress.Xpo.DB
Imports Expand.Core.Setting

Namespace Communication
    <ServiceContract(ProtectionLevel:=ProtectionLevel.None)>
    Public Interface IVersionService
        <OperationContract()>
        Function GetVersionsSince(SiteCode As String, VersionNumber As Long, IncludeBetas As Boolean) As OperationResult(Of XmlBmsUpdateInfo())
    End Interface
End Namespace
