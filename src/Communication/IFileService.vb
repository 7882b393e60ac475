Imports System.Net.Security
Imports System.ServiceModel
Imports Expand.Data
Imports Expand.Core

Namespace Communication
    ''' <summary>
    ''' An upload starts with UploadFileBegin, which returns the token. UploadFileChunk then sends
    ''' data at Long offsets, and the upload finishes with UploadFileEnd or UploadFileEndV2.
    ''' UploadFileCancel is one-way, so the caller is not told whether resources were released. A
    ''' download starts with DownloadFileBegin, reads chunks by relative path with
    ''' DownloadFileChunk, and ends with DownloadFileEnd using the download token. The client-side
    ''' DownloadFileChunk takes an IFileInfo instead of a path, so the client implementation has to
    ''' map between the two. Every operation inherits Ping from IBaseService. The contract's
    ''' Namespace and Name form its identity on the wire, so changing either breaks existing
    ''' clients. ProtectionLevel.None asks for no message signing or encryption; any protection
    ''' comes from the binding.
    ''' </summary>
    <ServiceContract(Namespace:="http://expand/file", Name:="FileTransfer", ProtectionLevel:=ProtectionLevel.None)>
    Public Interface IFileService
        Inherits IBaseService

#Region "Upload"

        ''' <summary>
        '''     Cancels the upload with the specified token.
        '''     Release all resources allocated for the upload.
        ''' </summary>
        ''' <param name="uploadToken">The token of the upload process.</param>
        <OperationContract(IsOneWay:=True)>
        Sub UploadFileCancel(uploadToken As Guid)

        ''' <summary>
        '''     Indicates the start of an upload.
        ''' </summary>
        ''' <returns>Unique identifier of the upload.</returns>
        <OperationContract()>
        Function UploadFileBegin() As Guid

        ''' <summary>
        '''     Send file's next chunk.
        ''' </summary>
        ''' <param name="uploadToken">The token of the upload process.</param>
        ''' <param name="offset">The file's current position.</param>
        ''' <param name="upload">Chunk's content.</param>
        ''' <returns>
        '''     <c>true</c> if successfully uploaded the chunk.
        '''     <c>false</c> if the upload failed.
        ''' </returns>
        <OperationContract()>
        Function UploadFileChunk(uploadToken As Guid, offset As Long, upload As Byte()) As Boolean

        ''' <summary>
        '''     Indicates the end of the upload, finalize the upload.
        ''' </summary>
        ''' <param name="uploadToken">The token of the upload process.</param>
        ''' <param name="storageRelativePath">Storage Document' new realtive path.</param>
        ''' <param name="localMD5Hash">Client's local file MD5 hash</param>
        ''' <returns>
        '''     <c>true</c> if successfully uploaded the file.
        '''     <c>false</c> if the upload failed.
        ''' </returns>
        <OperationContract()>
        Function UploadFileEnd(uploadToken As Guid, storageRelativePath As String, localMD5Hash As String) As Boolean

#End Region

#Region "Download"

        ''' <summary>
        '''     Initiate the download of a file from the storgae.
        ''' </summary>
        ''' <param name="storageRelativePath">Storage Document' relative path.</param>
        ''' <returns>DownloadFileInfo</returns>
        <OperationContract()>
        Function DownloadFileBegin(storageRelativePath As String) As DownloadFileInfo

        ''' <summary>
        '''     Get the next chunk of the file.
        '''     Retrieve a portion of the file from the storage into the memory.
        ''' </summary>
        ''' <param name="relativeStoragePath">The file's relative path.</param>
        ''' <param name="offset">The file's current position.</param>
        ''' <param name="bufferSize">The buffer size.</param>
        ''' <returns>A chunk's content as a byte array.</returns>
        <OperationContract()>
        Function DownloadFileChunk(relativeStoragePath As String, offset As Long, bufferSize As Integer) As Byte()

        ''' <summary>
        '''  Indicates the end of the download, finalize the download.
        '''  The client has successfully downloaded the file from the server.
        '''  It's time to release all resources allocated for the download and remove temporary storage.
        ''' </summary>
        <OperationContract()>
        Function DownloadFileEnd(downloadToken As Guid) As Boolean

#End Region

        ''' <summary>
        '''     Delete a file from the specified location.
        ''' </summary>
        ''' <param name="storageRelativePath">Storage Document' relative path.</param>
        ''' <returns>
        '''     <c>true</c> if successfully deleted the file.
        '''     <c>false</c> if the delete failed.
        ''' </returns>
        <OperationContract()>
        Function DeleteFile(storageRelativePath As String) As Boolean

        ''' <summary>
        '''     Retrieves a list of files from the specified directory.
        ''' </summary>
        ''' <param name="storageRelativePath">Storage Document' relative path.</param>
        ''' <returns>
        '''     The files from the specified directory.
        ''' </returns>
        <OperationContract()>
        Function FileList(storageRelativePath As String) As FolderFileInfo()

        ''' <summary>
        '''     Retrieves a file informations from the specified directory.
        ''' </summary>
        ''' <param name="storageRelativePath">Storage Document' relative path.</param>
        ''' <returns>
        '''     file information or null if file not exists
        ''' </returns>
        <OperationContract()>
        Function GetFileInfo(storageRelativePath As String) As FolderFileInfo

        ''' <summary>
        '''     Overwrites an existing file on the server, or create a new file if not existing.
        '''     Copy the content of the file into new file.
        ''' </summary>
        ''' <param name="fromStorageRelativePath">Storage Document' source relative path.</param>
        ''' <param name="toStorageRelativePath">Storage Document' target directory relative path.</param>
        ''' <returns>
        '''     <c>true</c> if the file was successfully overwritten or created.
        '''     <c>false</c> if the overwrite operation failed.
        ''' </returns>
        <OperationContract()>
        Function CopyFile(fromStorageRelativePath As String, toStorageRelativePath As String) As Boolean

        ''' <summary>
        '''     Get the serverside file path.
        ''' </summary>
        ''' <param name="storageRelativePath">Storage Document' relative path.</param>
        ''' <returns>
        '''     server side file path
        ''' </returns>
        <OperationContract()>
        Function GetFilePath(storageRelativePath As String) As String

        ''' <summary>
        '''     Determines whether the specified file exists.
        ''' </summary>
        ''' <param name="storageRelativePath">Storage Document' relative path.</param>
        ''' <returns>
        '''     <c>true</c> if the specified file exists;<c>false</c> if the file does not exists.
        ''' </returns>
        <OperationContract()>
        Function FileExists(storageRelativePath As String) As Boolean
        ''' <summary>
        ''' Takes the same arguments as UploadFileEnd but returns FileUploadEndResult instead of a
        ''' Boolean, so callers can see more than pass or fail.
        ''' </summary>
        <OperationContract()>
        Function UploadFileEndV2(uploadToken As Guid, relativeStoragePath As String, fileMD5Hash As String) As Services.FileUploadEndResult

    End Interface
End Namespace
