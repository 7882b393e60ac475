' Client-side storage file operations, each with an optional RetryCount defaulting to 0. Uploads
' run as begin, then chunks by offset, then end with the local file hash (or cancel), all keyed by
' the Guid from UploadFileBegin. Downloads run as begin, then chunks by offset and buffer size,
' then end with a Guid token.
Imports Expand.Core

Namespace Communication
    Public Interface IBmsClientIo

        Function CopyFile(fromStorageRelativePath As String, toStorageRelativePath As String, Optional RetryCount As Integer = 0) As Boolean

        Function DeleteFile(storageRelativePath As String, Optional RetryCount As Integer = 0) As Boolean
        Function FileExists(FileTransferInfo As IFileInfo, Optional RetryCount As Integer = 0) As Boolean
        Function FileList(storageRelativePath As String, Optional RetryCount As Integer = 0) As FolderFileInfo()
        Function GetFileInfo(remoteFileInfo As IFileInfo, Optional RetryCount As Integer = 0) As FolderFileInfo

        Function GetFilePath(relativeStoragePath As String, Optional RetryCount As Integer = 0) As String
        Function DownloadFileBegin(relativeStoragePath As String, Optional RetryCount As Integer = 0) As DownloadFileInfo
        ''' <summary>
        ''' Unlike IFileService.DownloadFileChunk, which takes a relative path, this takes an
        ''' IFileInfo describing the remote file.
        ''' </summary>
        Function DownloadFileChunk(remoteFileInfo As IFileInfo, offset As Long, bufferSize As Integer, Optional RetryCount As Integer = 0) As Byte()
        Function DownloadFileEnd(downloadToken As Guid, Optional RetryCount As Integer = 0) As Boolean
        Function UploadFileBegin(Optional RetryCount As Integer = 0) As Guid
        Sub UploadFileCancel(key As Guid, Optional RetryCount As Integer = 0)

        Function UploadFileChunk(key As Guid, offset As Long, data() As Byte, Optional RetryCount As Integer = 0) As Boolean
        Function UploadFileEnd(key As Guid, FileTransferInfo As IFileInfo, localFileHash As String, Optional RetryCount As Integer = 0) As Expand.Communication.Services.FileUploadEndResult


    End Interface
End Namespace
