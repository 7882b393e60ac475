Namespace Core
    ''' <summary>
    ''' A file on the server's storage: where it lies below the storage root, where a client keeps
    ''' it locally, and a title for progress messages. FileTransferUpload renames it after the
    ''' server reports the final file name.
    ''' </summary>
    Public Interface IFileInfo
        Function GetRelativePath() As String
        Function GetLocalRelativePath() As String
        Function GetTitle() As String
        Property RemoteFileName As String
    End Interface
End Namespace
