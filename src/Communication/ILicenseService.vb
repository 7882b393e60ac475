' WCF contract that returns a site's license string in an OperationResult, given its site code and
' current license hash.
Imports System.Net.Security
Imports System.ServiceModel
Imports DevExpress.Xpo.DB

Namespace Communication
    <ServiceContract(ProtectionLevel:=ProtectionLevel.None)>
    Public Interface ILicenseService
        <OperationContract()>
        Function GetLicense(SiteCode As String, CurrentLicenseHash As String) As OperationResult(Of String)
    End Interface
End Namespace
