Imports System.Runtime.Serialization

Namespace Communication.Services
    ''' <summary>
    ''' What CheckVersion tells a client that is older than the current client version: where to
    ''' download the new client and which version it is.
    ''' </summary>
    <DataContract()>
    Public Class ClientUpdateInfo
        <DataMember()>
        Public Property BaseDownloadUrl As String
        <DataMember()>
        Public Property FileName As String
        <DataMember()>
        Public Property Description As String
        <DataMember()>
        Public Property VersionNumber As Long
    End Class
End Namespace
