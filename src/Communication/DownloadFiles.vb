' Declares two data-contract records for service calls: a download descriptor with two sizes, an
' MD5 hash and a token, and a folder listing entry with a folder flag, name, size and last change
' time.
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Communication
<DataContract>
Public Class DownloadFileInfo
    <DataMember>
    Public Property OriginalFileSize As Long

    <DataMember>
    Public Property FileSize As Long

    <DataMember>
    Public Property MD5Hash As String

    <DataMember>
    Public Property Token As Guid

End Class

<DataContract>
Public Class FolderFileInfo

    <DataMember>
    Public Property IsFolder As Boolean

    <DataMember>
    Public Property Name As String

    <DataMember>
    Public Property Size As Long

    <DataMember>
    Public Property LastModified As DateTime
End Class
End Namespace
