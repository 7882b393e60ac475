Imports Expand.Communication
Namespace Extensions
Public Module CommunicationExtensionsModule

    <System.Runtime.CompilerServices.Extension>
    Public Function ToFileInfo(User As Expand.Data.Objects.User, RemoteFileName As String) As UserFileInfo
        ' Pairs the user with the remote file name. The other overloads each wrap a single object,
        ' and both QuoteTool and QuoteToolInfo map to ToolFileInfo.
        Return New UserFileInfo(User, RemoteFileName)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToFileInfo(Attachment As Expand.Data.Objects.Attachment) As AttachmentFileInfo
        Return New AttachmentFileInfo(Attachment)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToFileInfo(QuoteTool As Expand.Data.Objects.QuoteTool) As ToolFileInfo
        Return New ToolFileInfo(QuoteTool)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToFileInfo(QuoteToolInfo As Expand.Data.Objects.QuoteToolInfo) As ToolFileInfo
        Return New ToolFileInfo(QuoteToolInfo)
    End Function

End Module
End Namespace
