Imports Expand.Extensions
Imports System.IO
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Description
Imports System.Net.Security
Imports System.ServiceModel.Security
Imports Expand.Core
Imports Expand.Security.Authentication
Imports Expand.Security.Authorization
Imports System.ServiceModel.Channels

Namespace Communication.Services
    ''' <summary>
    ''' One instance serves every call, and calls run at the same time; each operation works only on
    ''' files and its own locals, so concurrent calls share no per-call state.
    ''' </summary>
    <ServiceBehavior(AddressFilterMode:=AddressFilterMode.Any, IncludeExceptionDetailInFaults:=True, ConcurrencyMode:=ConcurrencyMode.Multiple, InstanceContextMode:=InstanceContextMode.Single, UseSynchronizationContext:=False)>
    Public Class FileService
        Inherits ServerObjectBase
        Implements IFileService, IDisposable

        Public Sub New(ServerSiteService As ServerSiteService)
            MyBase.New(ServerSiteService)
        End Sub


        ''' <summary>
        ''' No DemandBmsUser here, so a client can call this before it has logged in with database
        ''' credentials.
        ''' </summary>
        Public Sub Ping() Implements IFileService.Ping
            ' this function does nothing... simply returns and can be used by clients to check server connection status
        End Sub


        ''' <summary>
        ''' Upload sequence: Begin creates an empty temp file named after a new token, Chunk writes
        ''' into it at given offsets, End checks the MD5 and moves it into storage, and Cancel
        ''' deletes it. If a file for the new token already exists, Guid.Empty is returned instead.
        ''' </summary>
        Public Function UploadFileBegin() As System.Guid Implements IFileService.UploadFileBegin
            DemandBmsUser()
            Try
                Dim token As System.Guid = Guid.NewGuid
                If File.Exists(Path.Combine(GetTempFilePath(token))) Then
                    Return Guid.Empty
                Else
                    ' The handle is closed at once so that later chunk writes can open the file.
                    File.Create(GetTempFilePath(token)).Close()
                    Return token
                End If
            Catch ex As Exception
                Throw ServerError("UploadFileBegin", ex)
            End Try
        End Function

        Public Function UploadFileChunk(uploadToken As System.Guid, offset As Long, upload As Byte()) As Boolean Implements IFileService.UploadFileChunk
            DemandBmsUser()
            Try
                ' OpenOrCreate lets chunks arrive in any order; a chunk past the current end
                ' extends the file, and a repeated offset overwrites. A token unknown to Begin
                ' still gets a new temp file here.
                Using fs As New FileStream(GetTempFilePath(uploadToken), FileMode.OpenOrCreate, FileAccess.Write)
                    fs.Position = offset
                    fs.Write(upload, 0, upload.Length)
                    fs.Flush()
                    fs.Close()
                End Using
                Return True
            Catch ex As Exception
                Throw ServerError("UploadFileChunk", ex)
            End Try
        End Function
        ''' <summary>
        ''' A hash mismatch deletes the temp file, so that token cannot be finished or retried; a
        ''' new upload must begin.
        ''' </summary>
        Public Function UploadFileEnd(uploadToken As System.Guid, relativeStoragePath As String, fileMD5Hash As String) As Boolean Implements IFileService.UploadFileEnd
            DemandBmsUser()
            Try
                If File.Exists(GetTempFilePath(uploadToken)) Then
                    If fileMD5Hash = New FileInfo(GetTempFilePath(uploadToken)).ToMD5Hash Then
                        Dim final As String = GetFilePath(relativeStoragePath)
                        If File.Exists(final) Then
                            ' Any file already at the target is kept by renaming it with a
                            ' ten-digit stamp of year, month, day, hour and minute before its
                            ' extension, so report.pdf becomes report followed by those digits,
                            ' then .pdf.
                            File.Move(final, Path.Combine(Path.GetDirectoryName(final), Path.GetFileNameWithoutExtension(final) & DateTime.Now.ToString("yyMMddHHmm") & Path.GetExtension(final)))
                        End If
                        File.Move(GetTempFilePath(uploadToken), GetFilePath(relativeStoragePath))
                        Return True
                    Else
                        File.Delete(GetTempFilePath(uploadToken))
                        ' This fault, like the one below, is caught by the Catch of this method
                        ' and passed to ServerError like any other failure.
                        Throw New FaultException("File Corrupted, signatures don't match")
                    End If
                Else
                    Throw New FaultException("File Not Found, upload token not found")
                End If
            Catch ex As Exception
                Throw ServerError("UploadFileEnd", ex)
            End Try
        End Function
        Public Sub UploadFileCancel(uploadToken As System.Guid) Implements IFileService.UploadFileCancel
            DemandBmsUser()
            Try
                File.Delete(GetTempFilePath(uploadToken))
            Catch ex As Exception
                Throw ServerError("UploadFileCancel", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Upload and download temp files share one folder per site and the name token.tmp, so each
        ''' token names one file.
        ''' </summary>
        Private Function GetTempFilePath(uploadToken As System.Guid) As String
            Return Path.Combine(Site.TempPath, uploadToken.ToString & ".tmp")
        End Function

        ''' <summary>
        ''' Rejects calls with no security identity, and calls whose identity decodes to UserId -1.
        ''' Ping, GetFilePath, FileList, GetFileInfo and FileExists do not call it.
        ''' </summary>
        Private Sub DemandBmsUser()
            If ServiceSecurityContext.Current Is Nothing OrElse ServiceSecurityContext.Current.PrimaryIdentity Is Nothing Then
                Throw ServerError("Operation", New Exception("Connection not authorised, no database credentials were provided"))
            ElseIf Expand.Data.ExpandLoginIdentity.Decode(ServiceSecurityContext.Current.PrimaryIdentity.Name).UserId = -1 Then
                Throw ServerError("Operation", New Exception("Connection not authorised, database credentials MUST be provided to perform this operation"))
            End If
        End Sub

        ''' <summary>
        ''' The relative path is split into folder and file name and joined under DataStoragePath.
        ''' With root D:\Data, docs\a.txt gives D:\Data\docs\a.txt, and ..\a.txt resolves to
        ''' D:\a.txt and is refused. The folder is created even when the caller only reads or lists.
        ''' </summary>
        Public Function GetFilePath(relativeStoragePath As String) As String Implements IFileService.GetFilePath
            Try
                Dim storageRoot As String = Site.GetSetting.DataStoragePath
                Dim directoryPath As String = Path.Combine(storageRoot, Path.GetDirectoryName(relativeStoragePath))
                Dim filePath As String = Path.Combine(directoryPath, Path.GetFileName(relativeStoragePath))
                If Not IsWithinStorageRoot(storageRoot, filePath) Then
                    Throw New FaultException("Invalid storage path")
                End If
                If Not Directory.Exists(directoryPath) Then Directory.CreateDirectory(directoryPath)
                Return filePath
            Catch ex As Exception
                Throw ServerError("GetFilePath", ex)
            End Try
        End Function


        Private Shared Function IsWithinStorageRoot(storageRoot As String, candidatePath As String) As Boolean
            ' Trailing separators are trimmed so D:\Data\ and D:\Data compare equal. The separator
            ' is appended before StartsWith so a root of D:\Data does not accept D:\Data2\x. The
            ' comparison ignores case, and an empty path means the current directory.
            Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(storageRoot), ".", storageRoot)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim full As String = Path.GetFullPath(If(String.IsNullOrEmpty(candidatePath), ".", candidatePath)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Return String.Equals(full, root, StringComparison.OrdinalIgnoreCase) OrElse
                full.StartsWith(root & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Gzips the whole stored file into the token's temp file. It returns the original size,
        ''' the MD5 of the original and the compressed size, or Nothing when the stored file does
        ''' not exist.
        ''' </summary>
        Public Function DownloadFileBegin(storageRelativePath As String) As DownloadFileInfo Implements IFileService.DownloadFileBegin
            DemandBmsUser()
            Try
                Dim token As Guid = Guid.NewGuid
                Dim infileName As String = GetFilePath(storageRelativePath)
                Dim outfileName As String = GetTempFilePath(token)
                If File.Exists(infileName) Then
                    Using infile As FileStream = New FileStream(infileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Using outfile As FileStream = New FileStream(outfileName, FileMode.Create)
                            Using Compress As GZipStream = New GZipStream(outfile, CompressionMode.Compress)
                                Dim read As Integer
                                Dim buffer As Byte() = New Byte(32768 - 1) {}
                                Do
                                    read = infile.Read(buffer, 0, buffer.Length)
                                    ' The last pass writes zero bytes, and the loop ends once Read
                                    ' returns 0.
                                    Compress.Write(buffer, 0, read)
                                Loop While read <> 0
                            End Using
                        End Using
                    End Using
                    ' These FileInfo objects are read after the Using blocks have closed the gzip
                    ' stream, so the compressed length includes the flushed trailer.
                    Dim sourceInfo As New FileInfo(infileName)
                    Dim compressedInfo As New FileInfo(outfileName)
                    Return New DownloadFileInfo() With {
                    .OriginalFileSize = sourceInfo.Length,
                    .MD5Hash = sourceInfo.ToMD5Hash,
                    .FileSize = compressedInfo.Length,
                    .Token = token
                }
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw ServerError("DowmloadFileBegin", ex)
            End Try
        End Function

        ''' <summary>
        ''' bufferSize counts kilobytes; 64 means 65,536 bytes. Chunks come from the stored file
        ''' itself, not the token's temp file. With a 100,000-byte file, offset 65,536 returns
        ''' 34,464 bytes, and offset 100,000 returns Nothing, which marks the end.
        ''' </summary>
        Public Function DownloadFileChunk(relativeStoragePath As String, offset As Long, bufferSize As Integer) As Byte() Implements IFileService.DownloadFileChunk
            DemandBmsUser()
            Try
                Using fs As New FileStream(GetFilePath(relativeStoragePath), FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim buffer As Byte() = New Byte(bufferSize * 1024 - 1) {}
                    fs.Position = offset
                    Dim read As Integer = fs.Read(buffer, 0, buffer.Length)
                    If read = 0 Then
                        Return Nothing
                    ElseIf read <> buffer.Length Then
                        Dim data(read - 1) As Byte
                        Array.Copy(buffer, data, read)
                        Return data
                    Else
                        Return buffer
                    End If
                End Using
            Catch ex As Exception
                Throw ServerError("DownloadFileChunk", ex)
            End Try
        End Function
        ''' <summary>
        ''' Deletes the token's temp file; a token with no temp file gets a fault instead of False.
        ''' </summary>
        Public Function DownloadFileEnd(downloadToken As Guid) As Boolean Implements IFileService.DownloadFileEnd
            DemandBmsUser()
            Try
                If (File.Exists(GetTempFilePath(downloadToken))) Then
                    File.Delete(GetTempFilePath(downloadToken))
                    Return True
                End If
                Throw New FaultException("Download token is invalid")
            Catch ex As Exception
                Throw ServerError("DownloadFileEnd", ex)
            End Try
        End Function
        ''' <summary>
        ''' The target is overwritten. A missing source still returns True, and any exception is
        ''' reported as False rather than as a fault.
        ''' </summary>
        Public Function CopyFile(fromStorageRelativePath As String, toStorageRelativePath As String) As Boolean Implements IFileService.CopyFile
            DemandBmsUser()
            Try
                If File.Exists(GetFilePath(fromStorageRelativePath)) Then
                    File.Copy(GetFilePath(fromStorageRelativePath), GetFilePath(toStorageRelativePath), True)
                End If
                Return True
            Catch ex As Exception
                Try
                    Return False
                Catch subex As Exception
                    Throw ServerError("CopyFile", subex)
                End Try
            End Try
        End Function
        ''' <summary>
        ''' A file that is already missing counts as deleted and returns True; errors return False.
        ''' </summary>
        Public Function DeleteFile(storageRelativePath As String) As Boolean Implements IFileService.DeleteFile
            DemandBmsUser()
            Try
                If File.Exists(GetFilePath(storageRelativePath)) Then File.Delete(GetFilePath(storageRelativePath))
                Return True
            Catch ex As Exception
                Try
                    Return False
                Catch subex As Exception
                    Throw ServerError("DeleteFile", subex)
                End Try
            End Try
        End Function
        ''' <summary>
        ''' Folders come first and carry only their name; files follow with size and last write time
        ''' in UTC. A path that is not a folder gives an empty array, and an error gives Nothing.
        ''' </summary>
        Public Function FileList(storageRelativePath As String) As FolderFileInfo() Implements IFileService.FileList
            Try
                Dim list As New List(Of FolderFileInfo)
                If Directory.Exists(GetFilePath(storageRelativePath)) Then
                    For Each item In New DirectoryInfo(GetFilePath(storageRelativePath)).GetDirectories()
                        list.Add(New FolderFileInfo() With {
                            .IsFolder = True,
                            .Name = item.Name
                        })
                    Next
                    For Each item In New DirectoryInfo(GetFilePath(storageRelativePath)).GetFiles()
                        list.Add(New FolderFileInfo() With {
                             .Name = item.Name,
                             .Size = item.Length,
                            .LastModified = item.LastWriteTimeUtc
                         })
                    Next
                End If
                Return list.ToArray
            Catch ex As Exception
                Try
                    Return Nothing
                Catch subex As Exception
                    Throw ServerError("FileList", subex)
                End Try
            End Try
        End Function
        ''' <summary>
        ''' Nothing means either that there is no such file or that the lookup failed; the two cases
        ''' are not told apart.
        ''' </summary>
        Public Function GetFileInfo(storageRelativePath As String) As FolderFileInfo Implements IFileService.GetFileInfo
            Try
                If File.Exists(GetFilePath(storageRelativePath)) Then
                    Dim info As New FileInfo(GetFilePath(storageRelativePath))
                    Return New FolderFileInfo() With {
                    .Name = info.Name,
                    .Size = info.Length,
                            .LastModified = info.LastWriteTimeUtc
                   }
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Try
                    Return Nothing
                Catch subex As Exception
                    Throw ServerError("GtFileInfo", subex)
                End Try

            End Try
        End Function
        ''' <summary>
        ''' Any error is reported as False, the same as a missing file.
        ''' </summary>
        Public Function FileExists(storageRelativePath As String) As Boolean Implements IFileService.FileExists
            Try
                Return File.Exists(GetFilePath(storageRelativePath))
            Catch ex As Exception
                Try
                    Return False
                Catch subex As Exception
                    Throw ServerError("FileExists", subex)
                End Try
            End Try
        End Function


        ''' <summary>
        ''' This name identifies the file service among the site's services.
        ''' </summary>
        Public Overrides Function GetServiceName() As String
            Return "FileServer"
        End Function


        Private disposedValue As Boolean

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
            End If
            Me.disposedValue = True
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
        End Sub

        ''' <summary>
        ''' Only UploadFileEnd finishes an upload; this contract member refuses every call.
        ''' </summary>
        Private Function IFileService_UploadFileEndV2(uploadToken As Guid, relativeStoragePath As String, fileMD5Hash As String) As FileUploadEndResult Implements IFileService.UploadFileEndV2
            Throw New NotSupportedException()
        End Function
    End Class


End Namespace
