' Stand-in for Expand Central, the central licence and version server, which cannot be reached
' from here. As the stand-in of a licence server it refuses every request: no licence, no
' versions. It is compiled into the server program, which hands it to Server.
Imports DevExpress.Xpo.DB
Imports Expand.Communication
Imports Expand.Core.Setting

Public Class ExpandCentralStandIn
    Implements ILicenseService, IVersionService

    Public Function GetLicense(SiteCode As String, CurrentLicenseHash As String) As OperationResult(Of String) Implements ILicenseService.GetLicense
        Return New OperationResult(Of String)(New UnauthorizedAccessException("Expand Central refused the licence request"))
    End Function

    Public Function GetVersionsSince(SiteCode As String, VersionNumber As Long, IncludeBetas As Boolean) As OperationResult(Of XmlBmsUpdateInfo()) Implements IVersionService.GetVersionsSince
        Return New OperationResult(Of XmlBmsUpdateInfo())(New UnauthorizedAccessException("Expand Central refused the version request"))
    End Function
End Class
