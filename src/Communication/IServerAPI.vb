' WCF control contract for server sites. It starts and stops one site by Guid or all sites, and
' reports status as ServerSiteStatus. It also logs, reloads settings, and fetches licenses and
' versions through the FromExpandCentral operations.
Imports System.Collections.Generic
Imports System.Net.Security
Imports System.ServiceModel
Imports Expand.Core
Imports Expand.Core.Licensing

Namespace Communication
    <ServiceContract(ProtectionLevel:=ProtectionLevel.None)> _
    Public Interface IServerAPI
        Inherits IDisposable

        <OperationContract()>
        Function StopAll() As Boolean
        <OperationContract()>
        Function [Stop](SiteGuid As Guid) As Boolean
        <OperationContract()>
        Function StartAll() As Boolean
        <OperationContract()>
        Function Start(SiteGuid As Guid) As Boolean

        ''' <summary>
        ''' This is one-way, so the caller gets no reply and no fault, and a failure while logging
        ''' on the server stays invisible to it.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        Sub LogError(Message As String, ex As Exception)
        <OperationContract(IsOneWay:=True)>
        Sub LogInfo(Message As String)
        <OperationContract()>
        Function GetServerSiteStatusAll() As List(Of ServerSiteStatus)
        <OperationContract()>
        Function GetServerSiteStatus(SiteGuid As Guid) As ServerSiteStatus
        <OperationContract(IsOneWay:=True)>
        Sub ReloadSettings()
        <OperationContract()>
        Function UpdateLicenseFromExpandCentral(SiteGuid As Guid) As Boolean

        <OperationContract()>
        Function GetLicenseFromExpandCentral(SiteCode As String, CurrentHash As String) As String
        <OperationContract()>
        Function UpdateVersionsFromExpandCentral() As Boolean

        ''' <summary>
        ''' Returns the BmsLicense for a site Guid, whereas GetLicenseFromExpandCentral takes a site
        ''' code and current hash and returns a string.
        ''' </summary>
        <OperationContract()>
        Function GetLicense(SiteGuid As Guid) As BmsLicense
    End Interface

    ''' <summary>
    ''' Status values a server site can report.
    ''' </summary>
    Public Enum ServerSiteStatusEnum
        OK
        [Failed]
        Stopping
        Starting
        LicenseFailed
        UpgradeRequired
    End Enum
End Namespace
