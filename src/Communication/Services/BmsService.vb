Imports System.IO
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Dispatcher
Imports System.Configuration
Imports Expand.Pritetro
Imports Expand.Data.Objects
Imports DevExpress.Xpo
Imports Expand.Core.Setting
Imports Expand.Extensions
Imports Expand.Data
Imports Expand.Data.Importer
Imports Expand.Core
Imports Expand.Security
Imports Expand.Security.Authentication
Imports Expand.Core.Licensing
Imports Expand.Communication.Exceptions
Imports DevExpress.Xpo.DB
Imports Newtonsoft.Json
Imports DevExpress.Xpo.Helpers
Imports Expand.Validation
Imports DevExpress.Data.Filtering
Imports Expand.Logging

Namespace Communication.Services
    ''' <summary>
    ''' One instance (InstanceContextMode.Single) serves every call. ConcurrencyMode.Multiple with
    ''' UseSynchronizationContext False lets calls run at the same time on pool threads. The lazily
    ''' created fields below are therefore shared by all callers, and DataLayer and Manager build
    ''' theirs under a lock. IncludeExceptionDetailInFaults sends exception details to clients, and
    ''' AddressFilterMode.Any accepts messages whatever their To address.
    ''' </summary>
    <ServiceBehavior(AddressFilterMode:=AddressFilterMode.Any, IncludeExceptionDetailInFaults:=True, ConcurrencyMode:=ConcurrencyMode.Multiple, InstanceContextMode:=InstanceContextMode.[Single], UseSynchronizationContext:=False)>
    Public Class BmsService
        Inherits ServerObjectBase
        Implements IBmsService, ISessionCreator
        ''' <summary>
        ''' Shared XPO data layer over Site.Datastore. It stays Nothing until the DataLayer property
        ''' first runs, and is then reused by every unit of work and session this service opens.
        ''' </summary>
        Private fDataLayer As ThreadSafeDataLayer
        ''' <summary>
        ''' Per-user info cache, created together with fDataLayer inside the DataLayer getter. Any
        ''' code that touches UserManager must read DataLayer first, or it finds Nothing here.
        ''' </summary>
        Private UserManager As UserInfoCacheManager
        ''' <summary>
        ''' License decoded from the site settings on the first GetLicense call and kept for the
        ''' life of the service instance.
        ''' </summary>
        Private fLicense As Expand.Core.Licensing.License
        ''' <summary>
        ''' Created on demand by the Manager property under fManagerLock and used by all the
        ''' Pritetro pass-through methods.
        ''' </summary>
        Private fManager As PritetroManager

#Region "File I/O"
        ''' <summary>
        ''' Starts a chunked upload. A new GUID names an empty temp file, UploadFileChunk writes
        ''' into it at given offsets, and UploadFileEnd or UploadFileEndV2 checks its MD5 and moves
        ''' it into storage. UploadFileCancel throws it away instead. If the temp file already
        ''' exists, Nothing is returned, which for a Guid is Guid.Empty.
        ''' </summary>
        Public Function UploadFileBegin() As Guid Implements IBmsService.UploadFileBegin
            DemandBmsUser()
            Try
                Dim newToken As Guid = System.Guid.NewGuid()
                If File.Exists(Path.Combine(GetTempFilePath(newToken))) Then
                    Return Nothing
                End If
                ' Close releases the handle at once so chunk writes can open the file. The empty
                ' file is what File.Exists in the End methods looks for to accept the token.
                File.Create(GetTempFilePath(newToken)).Close()
                Return newToken
            Catch ex As Exception
                Throw ServerError("UploadFileBegin", ex)
            End Try
        End Function

        Public Function ResetMainUserInfo(userId As Integer) As String Implements IBmsService.ResetMainUserInfo
            DemandBmsUser()
            Try
                Dim layer = DataLayer ' makes UserManager when this is the first call
                ' RemoveUser runs before GetUser, so the JSON returned is built from what the
                ' manager gives after the user's cached entry has been dropped, not from the entry
                ' held before the call.
                UserManager.RemoveUser(userId)

                Return JsonConvert.SerializeObject(UserManager.GetUser(userId))
            Catch ex As Exception
                Throw ServerError("ResetMainUserInfo", ex)
            End Try
        End Function

        ''' <summary>
        ''' Writes one chunk at its byte offset, so chunks may arrive in any order or be resent;
        ''' with 64 KB chunks the third goes at offset 131072. OpenOrCreate gives a token without a
        ''' Begin call its own file, and writing past the current end grows it. A null upload array
        ''' throws and comes back as a ServerError.
        ''' </summary>
        Public Function UploadFileChunk(ByVal uploadToken As Guid, ByVal offset As Long, ByVal upload As Byte()) As Boolean Implements IBmsService.UploadFileChunk
            DemandBmsUser()
            Try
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
        ''' Finishes an upload. The destination is resolved before the Try so its path is available
        ''' to the Catch for the error details. If the hash matches, any file already at the
        ''' destination is kept under a timestamped name and the upload takes its place.
        ''' </summary>
        Public Function UploadFileEnd(ByVal uploadToken As Guid, ByVal relativeStoragePath As String, ByVal fileMD5Hash As String) As Boolean Implements IBmsService.UploadFileEnd
            DemandBmsUser()
            Dim filePath As String = GetFilePath(relativeStoragePath)
            Try
                If File.Exists(GetTempFilePath(uploadToken)) Then
                    ' The client must send the hash in the same text form ToMD5Hash produces, or a
                    ' complete file is treated as corrupted.
                    If fileMD5Hash = ExtensionModule.ToMD5Hash(New System.IO.FileInfo(GetTempFilePath(uploadToken))) Then
                        'If the file exists already then backup it
                        If File.Exists(filePath) Then
                            ' The old file is renamed in its own folder with the local time
                            ' inserted before the extension: report.pdf becomes
                            ' report(yyMMdd-HHmm).pdf with those fields filled in. If that name is
                            ' already taken within the same minute, File.Move throws and the call
                            ' fails through the Catch.
                            File.Move(filePath, Path.Combine(Path.GetDirectoryName(filePath), String.Format("{0}({1:yyMMdd-HHmm}){2}", Path.GetFileNameWithoutExtension(filePath), DateTime.Now, Path.GetExtension(filePath))))
                            File.Move(GetTempFilePath(uploadToken), GetFilePath(relativeStoragePath))
                        Else
                            File.Move(GetTempFilePath(uploadToken), GetFilePath(relativeStoragePath))
                        End If
                        Return True
                    Else
                        ' A hash mismatch deletes the temp file, so the token is spent and the
                        ' client must start again from UploadFileBegin.
                        File.Delete(GetTempFilePath(uploadToken))
                        Throw New FaultException("File Corrupted, signatures don't match")
                    End If
                Else
                    ' This FaultException, like the one above, is raised inside the Try. The Catch
                    ' below wraps it, so the client sees it through ServerError rather than as
                    ' thrown here.
                    Throw New FaultException("File Not Found, upload token not found")
                End If
            Catch ex As Exception
                ' The temp path, the relative path and the resolved destination are put into the
                ' exception's Data, so whatever handles the ServerError result can see which files
                ' were involved.
                Dim uploadError As New Exception(String.Format("Could not finalise upload for path: {0}", relativeStoragePath), ex)
                uploadError.Data.Add("TempFilePath", GetTempFilePath(uploadToken))
                uploadError.Data.Add("RelativeStoragePath", relativeStoragePath)
                uploadError.Data.Add("NewFilePath", filePath)
                Throw ServerError("UploadFileEnd", uploadError)
            End Try
        End Function

        ''' <summary>
        ''' Same checks as UploadFileEnd, but an existing file is left untouched and the upload is
        ''' stored under a timestamped name instead. Every outcome, failures included, is returned
        ''' inside a FileUploadEndResult rather than thrown.
        ''' </summary>
        Public Function UploadFileEndV2(ByVal uploadToken As Guid, ByVal relativeStoragePath As String, ByVal fileMD5Hash As String) As FileUploadEndResult Implements IBmsService.UploadFileEndV2
            DemandBmsUser()
            Dim filePath As String = GetFilePath(relativeStoragePath)
            Try
                If File.Exists(GetTempFilePath(uploadToken)) Then
                    If fileMD5Hash = ExtensionModule.ToMD5Hash(New System.IO.FileInfo(GetTempFilePath(uploadToken))) Then
                        'If the file exists already then store the upload under a new name
                        If File.Exists(filePath) Then
                            ' Only the new upload's name changes here. If plan.dwg is already
                            ' present, the upload lands as plan(yyMMdd-HHmm).dwg beside it.
                            filePath = Path.Combine(Path.GetDirectoryName(filePath), String.Format("{0}({1:yyMMdd-HHmm}){2}", Path.GetFileNameWithoutExtension(filePath), DateTime.Now, Path.GetExtension(filePath)))
                        End If
                        File.Move(GetTempFilePath(uploadToken), filePath)
                        ' Only the file name is returned, so the client learns which name was used
                        ' without seeing the server's storage root.
                        Return New FileUploadEndResult(Path.GetFileName(filePath))
                    Else
                        File.Delete(GetTempFilePath(uploadToken))
                        Return New FileUploadEndResult(New FaultException("File Corrupted, signatures don't match"))
                    End If
                Else
                    Return New FileUploadEndResult(New FaultException("File Not Found, upload token not found"))
                End If
            Catch ex As Exception
                Dim uploadError As New Exception(String.Format("Could not finalise upload for path: {0}", relativeStoragePath), ex)
                uploadError.Data.Add("TempFilePath", GetTempFilePath(uploadToken))
                uploadError.Data.Add("RelativeStoragePath", relativeStoragePath)
                uploadError.Data.Add("NewFilePath", filePath)
                Return New FileUploadEndResult(ServerError("UploadFileEnd", uploadError))
            End Try
        End Function

        ''' <summary>
        ''' File.Delete does not throw for a missing file, so cancelling an unknown or already
        ''' finished token succeeds silently.
        ''' </summary>
        Public Sub UploadFileCancel(ByVal uploadToken As Guid) Implements IBmsService.UploadFileCancel
            DemandBmsUser()
            Try
                File.Delete(GetTempFilePath(uploadToken))
            Catch ex As Exception
                Throw ServerError("UploadFileCancel", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Upload and download tokens share this naming, one .tmp file per GUID in Site.TempPath,
        ''' so a token finds its temp file with no other lookup.
        ''' </summary>
        Private Function GetTempFilePath(ByVal uploadToken As Guid) As String
            Return Path.Combine(Site.TempPath, uploadToken.ToString() & ".tmp")
        End Function

        ''' <summary>
        ''' Prepares a download by gzip-compressing the stored file into a temp file named after a
        ''' new token. The returned info carries the token, the compressed length, and the original
        ''' length and MD5 of the uncompressed file, so the client can check the data after
        ''' decompressing. A missing file gives Nothing.
        ''' </summary>
        Public Function DownloadFileBegin(ByVal storageRelativePath As String) As DownloadFileInfo Implements IBmsService.DownloadFileBegin
            DemandBmsUser()
            Try
                Dim newToken As Guid = System.Guid.NewGuid()
                Dim filePath As String = GetFilePath(storageRelativePath)
                Dim tempPath As String = GetTempFilePath(newToken)
                If File.Exists(filePath) Then
                    Using fs As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Using tempFile As FileStream = New FileStream(tempPath, FileMode.Create)
                            Using zs As Compression.GZipStream = New Compression.GZipStream(tempFile, IO.Compression.CompressionMode.Compress)
                                ' A 32768-byte buffer (upper bound 32767). The loop copies until
                                ' Read returns 0, and the final Write of zero bytes does nothing.
                                Dim buffer(32767) As Byte, size As Integer
                                Do
                                    size = fs.Read(buffer, 0, buffer.Length)
                                    zs.Write(buffer, 0, size)
                                Loop Until size = 0
                            End Using
                        End Using
                    End Using
                    ' The FileInfo objects are read only after all three streams are disposed, so
                    ' the gzip footer has been flushed and fic.Length is the final compressed
                    ' size.
                    Dim fi As New System.IO.FileInfo(filePath)
                    Dim fic As New System.IO.FileInfo(tempPath)
                    Return New DownloadFileInfo With {.OriginalFileSize = fi.Length, .MD5Hash = ExtensionModule.ToMD5Hash(fi), .FileSize = fic.Length, .Token = newToken}
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw ServerError("DownloadFileBegin", ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns up to bufferSize kilobytes of the file at relativeStoragePath, starting at
        ''' offset. Repeated calls with the offset advanced by the returned length walk the file
        ''' until Nothing comes back. FileShare.Read lets several callers read the same file at
        ''' once.
        ''' </summary>
        Public Function DownloadFileChunk(ByVal relativeStoragePath As String, ByVal offset As Long, ByVal bufferSize As Integer) As Byte() Implements IBmsService.DownloadFileChunk
            DemandBmsUser()
            Try
                'Using data from shared resource
                Using fs As FileStream = New FileStream(GetFilePath(relativeStoragePath), FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' bufferSize is in kilobytes, so 64 gives a 65536-byte array. Zero gives an
                    ' empty array, whose read returns 0 and so Nothing.
                    Dim buf(bufferSize * 1024 - 1) As Byte
                    fs.Position = offset
                    Dim nBytes As Integer = fs.Read(buf, 0, buf.Length)
                    If nBytes = 0 Then
                        Return Nothing
                    End If
                    Dim rBuf() As Byte
                    ' A short read near the end is trimmed so no padding is returned. A
                    ' 100000-byte file read at offset 65536 with 64 KB returns 34464 bytes.
                    If Not nBytes = buf.Length Then
                        ReDim rBuf(nBytes - 1)
                        Array.Copy(buf, rBuf, nBytes)
                        Return rBuf
                    End If
                    Return buf
                End Using
            Catch ex As Exception
                Throw ServerError("DownloadFileChunk", ex)
            End Try
        End Function

        ''' <summary>
        ''' Removes the temp file made by DownloadFileBegin. An unknown token raises a fault that
        ''' the Catch wraps as a ServerError.
        ''' </summary>
        Public Function DownloadFileEnd(ByVal downloadToken As Guid) As Boolean Implements IBmsService.DownloadFileEnd
            DemandBmsUser()
            Try
                If File.Exists(GetTempFilePath(downloadToken)) Then
                    File.Delete(GetTempFilePath(downloadToken))
                    Return True
                Else
                    Throw New FaultException("Download token is invalid")
                End If
            Catch ex As Exception
                Throw ServerError("DownloadFileEnd", ex)
            End Try
        End Function
        ''' <summary>
        ''' Copies between two storage paths, overwriting the target. A missing source still returns
        ''' True with nothing copied. Any exception, including a path rejected by GetFilePath,
        ''' yields False instead of a fault.
        ''' </summary>
        Public Function CopyFile(ByVal fromStorageRelativePath As String, ByVal toStorageRelativePath As String) As Boolean Implements IBmsService.CopyFile
            DemandBmsUser()
            Try
                If File.Exists(GetFilePath(fromStorageRelativePath)) Then File.Copy(GetFilePath(fromStorageRelativePath), GetFilePath(toStorageRelativePath), True)
                Return True
            Catch ex As Exception
                Try
                    Return False
                Catch ex2 As Exception
                    Throw ServerError("CopyFile", ex2)
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Deletes a stored file if present. A missing file counts as success, and any exception
        ''' yields False.
        ''' </summary>
        Public Function DeleteFile(ByVal storageRelativePath As String) As Boolean Implements IBmsService.DeleteFile
            DemandBmsUser()
            Try
                If File.Exists(GetFilePath(storageRelativePath)) Then File.Delete(GetFilePath(storageRelativePath))
                Return True
            Catch ex As Exception
                Try
                    Return False
                Catch ex2 As Exception
                    Throw ServerError("DeleteFile", ex2)
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Lists one storage folder: subfolders first, marked IsFolder and carrying only a name,
        ''' then files with size and last write time in UTC. A missing folder gives an empty array
        ''' and an exception gives Nothing. GetFilePath creates the parent of the listed folder if
        ''' needed, but not the folder itself.
        ''' </summary>
        Public Function FileList(ByVal storageRelativePath As String) As FolderFileInfo() Implements IBmsService.FileList
            Try
                Dim results As New List(Of FolderFileInfo)
                If Directory.Exists(GetFilePath(storageRelativePath)) Then
                    Dim _dirinfo As DirectoryInfo = New DirectoryInfo(GetFilePath(storageRelativePath))
                    For Each dinf In _dirinfo.GetDirectories
                        results.Add(New FolderFileInfo With {.IsFolder = True, .Name = dinf.Name})
                    Next
                    For Each finf As FileInfo In _dirinfo.GetFiles
                        results.Add(New FolderFileInfo With {.Name = finf.Name, .Size = finf.Length, .LastModified = finf.LastWriteTimeUtc})
                    Next
                End If
                Return results.ToArray()
            Catch ex As Exception
                Try
                    Return Nothing
                Catch ex2 As Exception
                    Throw ServerError("FileList", ex2)
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Returns name, size and UTC write time for one stored file, or Nothing when it is missing
        ''' or any step throws.
        ''' </summary>
        Public Function GetFileInfo(ByVal storageRelativePath As String) As FolderFileInfo Implements IBmsService.GetFileInfo
            Try
                If File.Exists(GetFilePath(storageRelativePath)) Then
                    Dim _filinfo As New FileInfo(GetFilePath(storageRelativePath))
                    Return New FolderFileInfo With {.Name = _filinfo.Name, .Size = _filinfo.Length, .LastModified = _filinfo.LastWriteTimeUtc}
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Try
                    Return Nothing
                Catch ex2 As Exception
                    Throw ServerError("GtFileInfo", ex2)
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Any exception, such as a path outside the storage root, makes this report False. Because
        ''' GetFilePath runs first, the file's parent folder is created even when the file does not
        ''' exist.
        ''' </summary>
        Public Function FileExists(ByVal storageRelativePath As String) As Boolean Implements IBmsService.FileExists
            Try
                Return File.Exists(GetFilePath(storageRelativePath))
            Catch ex As Exception
                Try
                    Return False
                Catch ex2 As Exception
                    Throw ServerError("FileExists", ex2)
                End Try
            End Try
        End Function

#End Region

#Region "Constructors and Disposers"
        ''' <summary>
        ''' All working state is created on first use, so construction only hands the site service
        ''' to the base class.
        ''' </summary>
        Public Sub New(ServerSiteService As ServerSiteService)
            MyBase.New(ServerSiteService)

        End Sub
#End Region

#Region "API Endpoints"
        ''' <summary>
        ''' Blocks the calling thread for the given milliseconds and reports it; 1500 gives "done
        ''' after 1,500ms" with the culture's group separator. Other calls keep running meanwhile
        ''' because the service allows concurrent calls.
        ''' </summary>
        Public Function DoLongRunningThing(sleep As Integer) As String Implements IBmsService.DoLongRunningThing
            Threading.Thread.Sleep(sleep)
            Return String.Format("done after {0:N0}ms", sleep)
        End Function

        ''' <summary>
        ''' Emails an announcement once. It builds a message from the announcement and the site
        ''' settings, attaches a PDF, and adds every matching active user as a Bcc recipient. After
        ''' sending, it stamps LastBroadcastedOn, so any later call returns AlreadyBroadcast.
        ''' </summary>
        Public Function BroadcastAnnouncementViaEmail(AnnouncementId As Integer) As BroadcastResultEnum Implements IBmsService.BroadcastAnnouncementViaEmail
            DemandBmsUser()
            Try
                Using uow = New UnitOfWork(DataLayer)
                    ' GetObjectByKey gives Nothing for an unknown id. The member access on the
                    ' next line then throws, which reaches the client through the Catch as a
                    ' ServerError.
                    Dim announcement = uow.GetObjectByKey(Of Expand.Data.Objects.Announcement)(AnnouncementId)
                    If announcement.LastBroadcastedOn IsNot Nothing Then Return BroadcastResultEnum.AlreadyBroadcast

                    Dim msg As New EmailMessage
                    msg.From = announcement.AnnouncedBy.ToExpandEmailAddress(False)

                    'attach PDF
                    Using ms As Stream = New MemoryStream
                        announcement.ExportToPDF(ms)
                        msg.Attachments.Add(New EmailAttachment(ms, $"Announcement{announcement.ID}.pdf"))
                    End Using

                    msg.Subject = announcement.Title
                    ' FindObject with no criteria returns the first Setting record found. Its
                    ' announcement texts are appended to a body that starts empty.
                    Dim setting = uow.FindObject(Of Expand.Data.Objects.Setting)(Nothing)
                    msg.Body &= setting.AnnouncementText
                    ' Important announcements get high mail priority and the extra important-text
                    ' block after a line break.
                    If announcement.IsImportant Then
                        msg.Priority = Net.Mail.MailPriority.High
                        msg.Body &= Environment.NewLine
                        msg.Body &= setting.AnnouncementImportantText
                    End If

                    'Get all users in this bcc list
                    Using usrView = New XPView(uow, GetType(Expand.Data.Objects.User), String.Empty,
                                                   (Objects.User.Fields.Inactive = New OperandValue(False)))
                        ' The filter is grown by AddWith calls and finally assigned to
                        ' usrView.Criteria. That replaces the Inactive-only criteria passed to the
                        ' XPView constructor, so the Inactive condition is repeated in the filter.
                        Dim XpviewFilter As CriteriaOperator = Nothing
                        usrView.AddProperty(Objects.User.Fields.Username)
                        usrView.AddProperty(Objects.User.Fields.Fullname)
                        usrView.AddProperty(Objects.User.Fields.EmailAddress)
                        ' Users who opted out of broadcasts are skipped only for ordinary
                        ' announcements; an important one reaches them anyway.
                        If Not announcement.IsImportant Then
                            XpviewFilter = XpviewFilter.AddWith(Objects.User.Fields.IgnoreBroadcastAnnouncements = New OperandValue(False))
                        End If
                        XpviewFilter = XpviewFilter.AddWith(Objects.User.Fields.Inactive = New OperandValue(False))
                        ' Users are included only when their dealer's status is active.
                        XpviewFilter = XpviewFilter.AddWith(Objects.User.Fields.Dealer.Status.IsActive = New OperandValue(True))


                        ' Each role flag set on UserVisibility adds one condition joined with Or,
                        ' so a user with any selected role qualifies. SalesPerson plus
                        ' DealerPrincipal matches users flagged IsSalesPerson or
                        ' IsDealerPrincipal.
                        Dim VisibilityFilter As CriteriaOperator = Nothing

                        If announcement.UserVisibility.HasFlag(AnnouncementUserVisibilityEnum.SalesPerson) Then
                            VisibilityFilter = VisibilityFilter.AddWith(Objects.User.Fields.IsSalesPerson = True.ToOperandValue(), GroupOperatorType.Or)
                        End If
                        If announcement.UserVisibility.HasFlag(AnnouncementUserVisibilityEnum.SalesCoordinator) Then
                            VisibilityFilter = VisibilityFilter.AddWith(Objects.User.Fields.IsSalesCoordinator = True.ToOperandValue(), GroupOperatorType.Or)
                        End If
                        If announcement.UserVisibility.HasFlag(AnnouncementUserVisibilityEnum.AccountsOfficer) Then
                            VisibilityFilter = VisibilityFilter.AddWith(Objects.User.Fields.IsAccountsOfficer = True.ToOperandValue(), GroupOperatorType.Or)
                        End If
                        If announcement.UserVisibility.HasFlag(AnnouncementUserVisibilityEnum.DealerPrincipal) Then
                            VisibilityFilter = VisibilityFilter.AddWith(Objects.User.Fields.IsDealerPrincipal = True.ToOperandValue(), GroupOperatorType.Or)
                        End If
                        ' The whole role group goes into the main filter as a single term.
                        XpviewFilter = XpviewFilter.AddWith(VisibilityFilter)

                        Dim UserIds As New List(Of Integer)
                        Dim DealerIds As New List(Of Integer)
                        Dim DealerGroupIds As New List(Of Integer)
                        Dim DealerCategoryIds As New List(Of Integer)
                        Dim ManufacturerIds As New List(Of Integer)
                        ' Each filter row is sorted by its Type code into an id list: U users, D
                        ' dealers, DG dealer groups, DC dealer categories, DV manufacturers. Rows
                        ' with any other code are ignored.
                        For Each af In announcement.Filter
                            Select Case af.Type
                                Case "U"
                                    UserIds.Add(af.ID)
                                Case "D"
                                    DealerIds.Add(af.ID)
                                Case "DG"
                                    DealerGroupIds.Add(af.ID)
                                Case "DC"
                                    DealerCategoryIds.Add(af.ID)
                                Case "DV"
                                    ManufacturerIds.Add(af.ID)
                            End Select
                        Next

                        ' Only non-empty lists add a term, each an In over the ids. An
                        ' announcement with no filter rows is limited only by the conditions
                        ' above.
                        If UserIds.Count > 0 Then
                            XpviewFilter = XpviewFilter.AddWith(Objects.User.Fields.ID.In(UserIds.ConvertTo(Of OperandValue)(Function(i) i.ToOperandValue()).ToArray))
                        End If
                        If DealerIds.Count > 0 Then
                            XpviewFilter = XpviewFilter.AddWith(Objects.User.Fields.Dealer.ID.In(DealerIds.ConvertTo(Of OperandValue)(Function(i) i.ToOperandValue()).ToArray))
                        End If
                        If DealerGroupIds.Count > 0 Then
                            ' Matches users whose dealer has at least one group membership whose
                            ' DealerGroup is among the given ids.
                            XpviewFilter = XpviewFilter.AddWith(Objects.User.Fields.Dealer.DealerGroups.Contains(Expand.Data.Objects.DealerGroupMembership.Fields.DealerGroup.In(DealerGroupIds.ConvertTo(Of OperandValue)(Function(i) i.ToOperandValue()).ToArray)))
                        End If
                        If DealerCategoryIds.Count > 0 Then
                            XpviewFilter = XpviewFilter.AddWith(Objects.User.Fields.Dealer.Category.In(DealerCategoryIds.ConvertTo(Of OperandValue)(Function(i) i.ToOperandValue()).ToArray))
                        End If
                        If ManufacturerIds.Count > 0 Then
                            ' Matches users whose dealer has a vendor link to one of the given
                            ' manufacturer ids.
                            XpviewFilter = XpviewFilter.AddWith(Objects.User.Fields.Dealer.Vendors.Contains(Expand.Data.Objects.DealerVendor.Fields.Manufacturer.ID.In(ManufacturerIds.ConvertTo(Of OperandValue)(Function(i) i.ToOperandValue()).ToArray)))
                        End If
                        usrView.Criteria = XpviewFilter
                        ' Recipients go in Bcc so they cannot see each other. Addresses that fail
                        ' IsValidEmail are skipped, and an address already in Bcc is not added
                        ' again. Two users sharing one address produce a single entry under the
                        ' first user's name.
                        For Each usr As ViewRecord In usrView
                            If IsValidEmail(CStr(usr.Item(Objects.User.Fields.EmailAddress))) AndAlso Not msg.Bcc.Any(Function(bcc) bcc.Address = CStr(usr.Item(Objects.User.Fields.EmailAddress))) Then
                                msg.Bcc.Add(New EmailAddress(CStr(usr.Item(Objects.User.Fields.Fullname)), CStr(usr.Item(Objects.User.Fields.EmailAddress))))
                            End If
                        Next
                    End Using


                    ' The HTML export replaces the body outright, so HTML messages do not contain
                    ' the setting texts appended above.
                    If announcement.SendAsHTML Then
                        msg.Body = announcement.ExportToHtml()
                        msg.IsBodyHtml = True
                    End If
                    ' LastBroadcastedOn is set only after a successful send, so a failed send
                    ' leaves the announcement free to be broadcast again.
                    If Not SendEmailInternal(msg) Then Return BroadcastResultEnum.ErrorOccurred
                    announcement.LastBroadcastedOn = Now
                    announcement.Save(True, False, False)
                    Return BroadcastResultEnum.SubmittedToEmailQueue
                End Using
            Catch ex As Exception
                Throw ServerError("BroadcastAnnouncementViaEmail", ex)
            End Try
        End Function
        ''' <summary>
        ''' Offers an update only when the server's current client version is greater than the
        ''' caller's; an equal or higher caller version gets Nothing. The file name is built from
        ''' the version as formatted by GetVersion.
        ''' </summary>
        Public Function CheckVersion(VersionNumber As Long) As ClientUpdateInfo Implements IBmsService.CheckVersion
            If Site.GetClientCurrentVersion() > VersionNumber Then
                Return New ClientUpdateInfo With {.BaseDownloadUrl = Site.GetDownloadBaseUrl(), .FileName = "BMS-Client-" & GetVersion(Site.GetClientCurrentVersion()) & ".exe", .Description = String.Empty, .VersionNumber = Site.GetClientCurrentVersion()}
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the cached user info, with the current settings attached, serialized to JSON.
        ''' </summary>
        Public Function GetMainUserInfo(ByVal userId As Integer) As String Implements IBmsService.GetMainUserInfo
            DemandBmsUser()
            Try
                ' New UnitOfWork(DataLayer) reads DataLayer before UserManager is used on the next
                ' line, which guarantees UserManager has been created.
                Using session As New UnitOfWork(DataLayer)
                    Dim userInfo = UserManager.GetUser(userId)
                    userInfo.SettingInfo = session.FindObject(Of Expand.Data.Objects.Setting)(Nothing).ToSettingInfo()
                    Return JsonConvert.SerializeObject(userInfo)
                End Using
            Catch ex As Exception
                Throw ServerError("GetMainUserInfo", ex)
            End Try
        End Function
        ''' <summary>
        ''' Deletes awaiting-lock activities on an object, either all of them or only those the
        ''' caller created, commits, and returns the refreshed list from GetAwaitingUsers. If the
        ''' object is missing, is not an IActivitiesObject, or its type has no activity link field,
        ''' nothing changes and an empty result comes back.
        ''' </summary>
        Public Function ClearAwaitingUser(DataTypeName As String, ID As Integer, AllWaitingUsers As Boolean) As AwaitingUsersResult Implements IBmsService.ClearAwaitingUser
            DemandBmsUser()
            Dim retVal As AwaitingUsersResult = New AwaitingUsersResult
            Try
                Using sess = CreateCurrentUserSession()
                    ' DataTypeName must be a full type name from the assembly that defines
                    ' BaseObject; Assembly.GetType returns Nothing for any other name.
                    Dim dbt = GetType(BaseObject).Assembly.GetType(DataTypeName)
                    Dim bo = TryCast(sess.This.GetObjectByKey(sess.This.GetClassInfo(dbt), ID), BaseObject)
                    Dim LinkProperty = UserActivity.GetObjectLinkField(dbt)?.PropertyName
                    If bo IsNot Nothing AndAlso TypeOf bo Is IActivitiesObject AndAlso LinkProperty IsNot Nothing Then
                        Dim identity = GetIdentity()
                        Dim eligibleActivities = CType(bo, IActivitiesObject).Activities.Where(Function(a) a.ActivityType = UserActivity.ActivityTypeAwaitingLock).ToList()
                        If Not AllWaitingUsers Then
                            eligibleActivities = eligibleActivities.Where(Function(a) a.CreatedBy.ID = identity.UserId).ToList()
                        End If
                        For Each activity In eligibleActivities
                            activity.Delete(True)
                        Next
                        sess.CommitChanges()
                        ' Called after the commit, so the list is read in a fresh session and
                        ' reflects the deletions.
                        retVal = GetAwaitingUsers(DataTypeName, ID)
                    End If
                    Return retVal
                End Using
            Catch ex As Exception
                Throw ServerError("ClearAwaitingUser", ex)
            End Try
        End Function

        ''' <summary>
        ''' Session bound to the caller's identity, or Nothing when the caller has no positive user
        ''' id.
        ''' </summary>
        Public Function CreateSession() As ExpandSession Implements ISessionCreator.CreateSession
            Return CreateCurrentUserSession()
        End Function

        Public Function CreateSession(ByVal UserId As Integer) As ExpandSession Implements ISessionCreator.CreateSession
            Return New ExpandSession(UserId, DataLayer)
        End Function

        ''' <summary>
        ''' Uses user id -1, the same id DemandBmsUser refuses for incoming connections.
        ''' </summary>
        Public Function CreateBmsSystemSession() As ExpandSession
            Return New ExpandSession(-1, DataLayer)
        End Function


        Public Function CreateCurrentUserSession() As ExpandSession
            ' GetIdentity is called twice here. Without a security context it returns Nothing, and
            ' reading UserId then throws instead of this method returning Nothing.
            If GetIdentity.UserId > 0 Then
                Return New ExpandSession(GetIdentity.UserId, DataLayer)
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' ExecuteNonQuery, ExecuteQuery and ExecuteScalar pass the caller's SQL text unchanged to
        ''' the site data store through CommandChannelHelper, after DemandBmsUser.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal sql As String) As Integer Implements IBmsService.ExecuteNonQuery
            DemandBmsUser()
            Try
                Return CommandChannelHelper.ExecuteNonQuery(Site.Datastore, sql)
            Catch ex As Exception
                Throw ServerError("ExecuteNonQuery", ex)
            End Try
        End Function

        Public Function ExecuteQuery(ByVal sql As String) As SelectedData Implements IBmsService.ExecuteQuery
            DemandBmsUser()
            Try
                Return CommandChannelHelper.ExecuteQuery(Site.Datastore, sql)
            Catch ex As Exception
                Throw ServerError("ExecuteQuery", ex)
            End Try
        End Function

        Public Function ExecuteScalar(ByVal sql As String) As Object Implements IBmsService.ExecuteScalar
            DemandBmsUser()
            Try
                Return CommandChannelHelper.ExecuteScalar(Site.Datastore, sql)
            Catch ex As Exception
                Throw ServerError("ExecuteScalar", ex)
            End Try
        End Function

        ''' <summary>
        ''' Disconnects the session described by the identity string passed in, not by the call's
        ''' security context. A string that fails IsValid raises AuthFailureException before any
        ''' database work.
        ''' </summary>
        Public Sub FinaliseSession(ExpandIdentity As String) Implements IBmsService.FinaliseSession
            Dim Identity As ExpandLoginIdentity
            If ExpandLoginIdentity.IsValid(ExpandIdentity) Then
                Identity = ExpandLoginIdentity.Decode(ExpandIdentity)
            Else
                Throw New AuthFailureException(AuthenticateUserResult.AuthenticateUserStatusEnum.AuthFailure)
            End If

            Using uow As New UnitOfWork(DataLayer)
                AuthHelper.DisconnectUser(uow, Identity.UserId, Identity.HardwareKey, Identity.SessionId)
            End Using
        End Sub
        ''' <summary>
        ''' Reports the data store's schema auto-create option to the client.
        ''' </summary>
        Public Function GetAutoCreateOption() As AutoCreateOption Implements IBmsService.GetAutoCreateOption
            DemandBmsUser()
            Try
                Return Site.Datastore.AutoCreateOption
            Catch ex As Exception
                Throw ServerError("AutoCreateOption", ex)
            End Try
        End Function

        ''' <summary>
        ''' Lists the users waiting for the lock on an object. Only awaiting-lock activities whose
        ''' link value for this type points back to this same object are included. An activity with
        ''' no link value gets id -1 and is left out.
        ''' </summary>
        Public Function GetAwaitingUsers(DataTypeName As String, ID As Integer) As AwaitingUsersResult Implements IBmsService.GetAwaitingUsers
            DemandBmsUser()
            Dim retVal As AwaitingUsersResult = New AwaitingUsersResult
            Try
                Using sess = CreateCurrentUserSession()
                    Dim dbt = GetType(BaseObject).Assembly.GetType(DataTypeName)
                    Dim bo = TryCast(sess.This.GetObjectByKey(sess.This.GetClassInfo(dbt), ID), BaseObject)
                    If bo IsNot Nothing AndAlso TypeOf bo Is IActivitiesObject Then
                        Dim identity = GetIdentity()
                        Dim eligibleActivities = CType(bo, IActivitiesObject).Activities.Where(Function(a) a.ActivityType = UserActivity.ActivityTypeAwaitingLock AndAlso If(a.GetLinkValue(dbt)?.GetID(), -1) = bo.GetID()).ToList()
                        For Each activity In eligibleActivities
                            retVal.Users.Add(activity.ToAwaitingUserInfo)
                        Next
                    End If
                    sess.CommitChanges()
                    Return retVal
                End Using
            Catch ex As Exception
                Throw ServerError("GetAwaitingUsers", ex)
            End Try
        End Function
        Public Function GetCurrentDate() As DateTime Implements IBmsService.GetCurrentDate
            Try
                Return DateTime.Now
            Catch ex As Exception
                Throw ServerError("GetCurrentDate", ex)
            End Try
        End Function
        ''' <summary>
        ''' Looks up the session GUID stored for the caller's user id. Anything other than a Guid,
        ''' such as no matching row, returns Nothing, which for a Guid is Guid.Empty. With no
        ''' security context the identity decode throws.
        ''' </summary>
        Public Function GetCurrentSessionGuid() As Guid Implements IBmsService.GetCurrentSessionGuid
            Using uow As New UnitOfWork(DataLayer)
                Dim Identity = ExpandLoginIdentity.Decode(ServiceSecurityContext.Current.PrimaryIdentity.Name)
                Dim sessionGuid = uow.Evaluate(Of UserSession)(UserSession.Fields.GUID, UserSession.Fields.UserId = Identity.UserId)
                If TypeOf sessionGuid Is Guid Then
                    Return CType(sessionGuid, Guid)
                Else
                    Return Nothing
                End If
            End Using
        End Function
        ''' <summary>
        ''' Reports the server's UTC offset at the current local time, as computed by GetUtcOffset.
        ''' </summary>
        Public Function GetCurrentUtcOffset() As TimeSpan Implements IBmsService.GetCurrentUtcOffset
            Try
                Return GetUtcOffset(Date.Now)
            Catch ex As Exception
                Throw ServerError("GetCurrentUtcOffset", ex)
            End Try
        End Function

        Public Function GetDealerLicenseUsage() As Integer Implements IBmsService.GetDealerLicenseUsage
            DemandBmsUser()
            Try
                Using uow As New UnitOfWork(DataLayer)
                    Return AuthHelper.GetDealerUsage(uow)
                End Using
            Catch ex As Exception
                Throw ServerError("GetDealerLicenseUsage", ex)
            End Try

        End Function

        ''' <summary>
        ''' Maps a storage-relative path onto DataStoragePath. Every file method goes through this,
        ''' so each is subject to the check below and the folder creation after it. A bare name like
        ''' a.txt lands in the root because its directory part is empty.
        ''' </summary>
        Public Function GetFilePath(ByVal relativeStoragePath As String) As String Implements IBmsService.GetFilePath
            Try
                Dim storageRoot As String = Site.GetSetting().DataStoragePath
                Dim parentDirectory As String = IO.Path.Combine(storageRoot, IO.Path.GetDirectoryName(relativeStoragePath))
                Dim filePath As String = IO.Path.Combine(parentDirectory, IO.Path.GetFileName(relativeStoragePath))
                ' Rejects paths that resolve outside the root. ..\x.txt climbs above it, and a
                ' rooted input such as C:\x.txt replaces the root in Path.Combine; both throw
                ' UnauthorizedAccessException, which the Catch wraps.
                If Not IsInsideFolder(storageRoot, filePath) Then
                    Throw New UnauthorizedAccessException(String.Format("Path is outside the data storage folder: {0}", relativeStoragePath))
                End If
                ' The parent folder is created as a side effect, even for callers that only read
                ' or test for existence.
                If Not IO.Directory.Exists(parentDirectory) Then IO.Directory.CreateDirectory(parentDirectory)
                Return filePath
            Catch ex As Exception
                Throw ServerError("GetFilePath", ex)
            End Try
        End Function

        ''' <summary>
        ''' Both paths are made absolute, stripped of trailing separators and given exactly one,
        ''' then compared case-insensitively. The added separator stops C:\data from matching
        ''' C:\database\f.txt, since C:\data\ is not a prefix of C:\database\f.txt\. A path equal to
        ''' the root passes, and an empty argument stands for the current directory.
        ''' </summary>
        Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidatePath As String) As Boolean
            Dim separators() As Char = {IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar}
            Dim root As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder)).TrimEnd(separators) & IO.Path.DirectorySeparatorChar
            Dim full As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(candidatePath), ".", candidatePath)).TrimEnd(separators) & IO.Path.DirectorySeparatorChar
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        End Function
        ''' <summary>
        ''' Decodes the base64 license data from the site settings on first use and caches it. Later
        ''' changes to the setting are not seen by this instance.
        ''' </summary>
        Public Function GetLicense() As Expand.Core.Licensing.License Implements IBmsService.GetLicense
            If fLicense Is Nothing Then
                fLicense = LicenseHelper.GetLicenseObject(Site.GetSetting().LicenseData.ToBase64Bytes())
            End If
            Return fLicense
        End Function

        Public Function GetServerVersion() As String Implements IBmsService.GetServerVersion
            Try
                ' Reports the version of the assembly that contains this service.
                Return Assembly.GetExecutingAssembly.GetName.Version.ToString()
            Catch ex As Exception
                Throw ServerError("GetServerVersion", ex)
            End Try
        End Function

        ''' <summary>
        ''' This name is passed to ServerSiteService.LogError by the invoice import continuation.
        ''' </summary>
        Public Overrides Function GetServiceName() As String
            Return "BmsService"
        End Function

        Private ReadOnly fManagerLock As New Object
        ''' <summary>
        ''' Creates the manager once, rooted at the data storage path from ServerSiteService's
        ''' settings. The lock makes concurrent first calls share a single instance.
        ''' </summary>
        Private ReadOnly Property Manager As PritetroManager
            Get
                SyncLock fManagerLock
                    If fManager Is Nothing Then
                        Dim oSvrSetting As IServerSiteSetting = ServerSiteService.GetSetting()
                        fManager = New PritetroManager(oSvrSetting.DataStoragePath)
                    End If
                    Return fManager
                End SyncLock
            End Get
        End Property


        Private Function ServerPath() As String
            Return Manager.ServerPath()
        End Function

        ''' <summary>
        ''' The Pritetro methods from here on forward to Manager with the database name. Failures
        ''' are logged and returned to the client as FaultException(Of Exception) with a message
        ''' that names the operation.
        ''' </summary>
        Public Function Exists(ByVal Database As String) As Boolean Implements IBmsService.Exists
            Try
                Return Manager.Exists(Database)
            Catch ex As Exception
                LogError("Error in Pritetro Exists: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro Exists: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Unlike the other Pritetro methods, a failure here is logged and reported as False rather
        ''' than as a fault.
        ''' </summary>
        Public Function SetVendor(ByVal Database As String, ByVal Vendors As Integer()) As Boolean Implements IBmsService.SetVendor
            Try
                Return Manager.SetVendor(Database, Vendors)
            Catch ex As Exception
                Try
                    LogError("Error in Pritetro SetVendor: " & ex.Message, ex)
                    Return False
                Catch ex2 As Exception
                    LogError("Error in Pritetro SetVendor: " & ex2.Message, ex2)
                    Throw New FaultException(Of Exception)(ex2, "Error in Pritetro SetVendor: " & ex2.Message)
                End Try
            End Try
        End Function

        Public Function GetLookups(ByVal Database As String) As Expand.Pritetro.PRITETROLookups Implements IBmsService.GetLookups
            Try
                Return Manager.GetLookups(Database)
            Catch ex As Exception
                LogError("Error in Pritetro GetLookups: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro SetVendor: " & ex.Message)
            End Try
        End Function

        Public Function GetSiteParts(ByVal Database As String, ByVal SiteID As Integer) As Expand.Pritetro.PartInfo() Implements IBmsService.GetSiteParts
            Try
                Return Manager.GetSiteParts(Database, SiteID)
            Catch ex As Exception
                LogError("Error in Pritetro GetSiteParts: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetSiteParts: " & ex.Message)
            End Try
        End Function

        Public Function GetSaleData(ByVal Database As String, ByVal SiteID As Integer) As Expand.Pritetro.SaleInfo Implements IBmsService.GetSaleData
            Try
                Return Manager.GetSaleData(Database, SiteID)
            Catch ex As Exception
                LogError("Error in Pritetro GetSaleData: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetSaleData: " & ex.Message)
            End Try
        End Function
        Public Function UpdateClient(ByVal Database As String, ByVal Client As Expand.Pritetro.Client) As Integer Implements IBmsService.UpdateClient
            Try
                Return Manager.UpdateClient(Database, Client)
            Catch ex As Exception
                LogError("Error in Pritetro UpdateClient: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro UpdateClient: " & ex.Message)
            End Try
        End Function


        Public Function GetClients(ByVal Database As String, ByVal Search As String) As Expand.Pritetro.Client() Implements IBmsService.GetClients
            Try
                Return Manager.GetClients(Database, Search)
            Catch ex As Exception
                LogError("Error in Pritetro GetClients: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetClients: " & ex.Message)
            End Try
        End Function
        Public Function GetClient(ByVal Database As String, ByVal ClientId As Integer) As Expand.Pritetro.Client Implements IBmsService.GetClient
            Try
                Return Manager.GetClient(Database, ClientId)
            Catch ex As Exception
                LogError("Error in Pritetro GetClients: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetClients: " & ex.Message)
            End Try
        End Function
        Public Function GetOrders(ByVal Database As String, ByVal ClientID As Integer) As Expand.Pritetro.Order() Implements IBmsService.GetOrders
            Try
                Return Manager.GetOrders(Database, ClientID)
            Catch ex As Exception
                LogError("Error in Pritetro GetOrders: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetOrders: " & ex.Message)
            End Try
        End Function

        Public Function GetSites(ByVal Database As String, ByVal OrderID As Integer) As Expand.Pritetro.Site() Implements IBmsService.GetSites
            Try
                Return Manager.GetSites(Database, OrderID)
            Catch ex As Exception
                LogError("Error in Pritetro GetSites: " & ex.Message, ex)
                Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetSites: " & ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Returns the id of the user whose Username equals the argument, or -1 when none does.
        ''' Case handling is left to the data store, unlike the lowered compares in RegisterClient,
        ''' ResetPassword and SendUserAuthToken.
        ''' </summary>
        Public Function GetUserId(ByVal UserName As String) As Integer Implements IBmsService.GetUserId
            DemandBmsUser()
            Try
                Using uow As New UnitOfWork(DataLayer)
                    Dim eUser As User = uow.FindObject(Of User)(User.Fields.Username = UserName)
                    If eUser IsNot Nothing Then
                        Return eUser.ID
                    Else
                        Return -1
                    End If
                End Using
            Catch ex As Exception
                Throw ServerError("GetUserId", ex)
            End Try
        End Function

        ''' <summary>
        ''' Gets user license usage from AuthHelper within a short-lived unit of work.
        ''' </summary>
        Public Function GetUserLicenseUsage() As UserUsageInfo Implements IBmsService.GetUserLicenseUsage
            DemandBmsUser()
            Try
                Using uow As New UnitOfWork(DataLayer)
                    Return AuthHelper.GetUserUsage(uow)
                End Using
            Catch ex As Exception
                Throw ServerError("GetUserLicenseUsage", ex)
            End Try
        End Function
        ''' <summary>
        ''' Resolves current registration status of hardware ID
        ''' </summary>
        Public Function GetClientStatus(HardwareID As String) As SiteClientStatusEnum Implements IBmsService.GetClientStatus
            ' Checks in a fixed order. No record gives NotRegistered, and a record not yet
            ' authorised gives Registered whatever its IsAccessDenied. An authorised record gives
            ' Banned if access is denied and Authorised otherwise.
            Using uow As New UnitOfWork(DataLayer)
                'Check if we have already a record of this machine
                Dim regMachine = uow.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = HardwareID)
                If regMachine Is Nothing Then
                    Return SiteClientStatusEnum.NotRegistered
                Else
                    If Not regMachine.IsAuthorised Then
                        Return SiteClientStatusEnum.Registered
                    Else
                        If Not regMachine.IsAccessDenied Then
                            Return SiteClientStatusEnum.Authorised
                        Else
                            Return SiteClientStatusEnum.Banned
                        End If
                    End If
                End If
            End Using

        End Function
        ''' <summary>
        ''' Reports whether the object is locked. A lock older than five minutes is treated as
        ''' stale: it is released and saved here, so this read can also write, and the result says
        ''' unlocked. A lock taken four minutes ago is reported with its user and time.
        ''' </summary>
        Public Function IsObjectLocked(DataTypeName As String, ID As Integer) As LockObjectResult Implements IBmsService.IsObjectLocked
            DemandBmsUser()
            Try
                Using sess As New UnitOfWork(DataLayer)
                    Dim dbt = GetType(BaseObject).Assembly.GetType(DataTypeName)
                    Dim bo = TryCast(sess.GetObjectByKey(sess.GetClassInfo(dbt), ID), BaseObject)
                    Dim retVal As New LockObjectResult
                    If bo IsNot Nothing AndAlso bo.LockedBy IsNot Nothing Then
                        Dim dtNow As Date = Date.Now
                        ' LockedOn.Value is read whenever LockedBy is set, so the two are expected
                        ' to be set and cleared together, as SetObjectLock does.
                        If dtNow.Subtract(bo.LockedOn.Value).TotalMinutes > 5 Then
                            bo.ReleaseLock()
                            bo.Save(True, False, False)
                        Else
                            retVal.IsLocked = True
                            retVal.LockedByUserId = bo.LockedBy.ID
                            retVal.LockedOn = bo.LockedOn
                        End If
                    End If
                    Return retVal
                End Using
            Catch ex As Exception
                Throw ServerError("IsObjectLocked", ex)
            End Try
        End Function
        ''' <summary>
        ''' Runs a batch of modification statements sent as bytes. The Compress flag picks the
        ''' compressed or plain serializer for both the request and the reply, so the reply comes
        ''' back encoded the way the request was.
        ''' </summary>
        Public Function ModifyData(ByVal Compress As Boolean, ByVal dmlStatementsData As Byte()) As Byte() Implements IBmsService.ModifyData
            DemandBmsUser()
            Try
                If Compress Then
                    Return CompressedSerialiser.Compress(Of ModificationResult)(Site.Datastore.ModifyData(CompressedSerialiser.Decompress(Of List(Of ModificationStatement))(dmlStatementsData).ToArray()))
                Else
                    Return CompressedSerialiser.Serialise(Of ModificationResult)(Site.Datastore.ModifyData(CompressedSerialiser.Deserialise(Of List(Of ModificationStatement))(dmlStatementsData).ToArray()))
                End If
            Catch ex As Exception
                Throw ServerError("ModifyData", ex)
            End Try
        End Function

        ''' <summary>
        ''' Runs the statements directly and retries on failure. There are up to three attempts,
        ''' since the loop ends once tryCount passes 2, with a random pause of 100 to 399 ms after
        ''' each failure. Success clears lastError; after the third failure the last exception is
        ''' rethrown and wrapped by the outer Catch.
        ''' </summary>
        Public Function ModifyDataLegacy(ParamArray dmlStatements() As ModificationStatement) As ModificationResult Implements IBmsService.ModifyDataLegacy
            DemandBmsUser()
            Try
                Dim startTime As Date = Now
                Dim tryCount As Integer = 0
                Dim modifyOK As Boolean = False
                Dim modiResult As ModificationResult = Nothing
                Dim lastError As Exception = Nothing

                Do
                    Try
                        modiResult = Site.Datastore.ModifyData(dmlStatements)
                        lastError = Nothing
                        xInfo("SvrModifyData: " & (Now.Subtract(startTime)).TotalMilliseconds)
                        modifyOK = True
                    Catch ex As Exception
                        xInfo("Error Updating User/Session from auth: " & ex.Message)
                        tryCount += 1
                        System.Threading.Thread.Sleep(New Random().Next(100, 400))
                        lastError = ex
                    End Try
                Loop Until modifyOK Or tryCount > 2
                If lastError IsNot Nothing Then
                    Throw lastError
                Else
                    Return modiResult
                End If
            Catch ex As Exception
                Throw ServerError("ModifyDataLegacy", ex)
            End Try
        End Function

        ''' <summary>
        ''' Does nothing and needs no credentials, so a client can check that the service answers.
        ''' </summary>
        Public Sub Ping() Implements IBmsService.Ping
        End Sub

        ''' <summary>
        ''' Works through each notification rule on the sale's current status: it collects
        ''' recipients, optionally adds follow-up reminder notes, emails them from the current user
        ''' and commits. There is one commit per rule, so notes from earlier rules stay saved if a
        ''' later rule fails. A non-positive id or a sale without a dealer returns without doing
        ''' anything.
        ''' </summary>
        Public Sub ProcessSaleStatusChange(saleId As Integer, saleStatusFrom As Integer) Implements IBmsService.ProcessSaleStatusChange
            DemandBmsUser()
            Try
                If saleId <= 0 Then Return
                Dim identity = GetIdentity()
                Using uow = CreateCurrentUserSession()
                    Dim sale = uow.GetObjectByKey(Of Expand.Data.Objects.Sale)(saleId)
                    If sale.Dealer Is Nothing Then
                        Return
                    End If
                    For Each sn As Expand.Data.Objects.SaleStatusNotification In sale.Status.Notifications
                        Dim toNotify As New List(Of Expand.Data.Objects.User)
                        ' Dealer users qualify through any role the rule targets. And here is VB's
                        ' non-short-circuit logical And on Booleans, so both operands are
                        ' evaluated.
                        toNotify.AddRange(sale.Dealer.Users.Where(Function(u) (sn.ToDealerAccountsOfficer And u.IsAccountsOfficer) OrElse (sn.ToDealerPrincipal And u.IsDealerPrincipal) OrElse (sn.ToDealerSalesCoordinator And u.IsSalesCoordinator)))

                        ' Accounts officers of the account manager's own dealer are added when the
                        ' rule targets partner support accounts. toNotify is a plain list, so a
                        ' user reached by two conditions is present twice.
                        toNotify.AddRange(sale.Dealer.AccountManager.Dealer.Users.Where(Function(u) (sn.ToPartnerSupportAccounts And u.IsAccountsOfficer)))
                        If sn.ToPartnerSupportManager Then
                            toNotify.Add(sale.Dealer.AccountManager)
                        End If

                        ' Creates one note per recipient, due ReminderDays days from now (3 means
                        ' three days after this runs), attached to the sale and saved in the
                        ' session.
                        If sn.SetReminder And sn.ReminderDays > 0 Then
                            For Each userToRemind As Expand.Data.Objects.User In toNotify
                                Dim nt As New Expand.Data.Objects.Note(uow)
                                nt.Notes = sn.GetProcessedMessage(sale)
                                nt.ReminderAction = "Follow up sale"
                                nt.ReminderDue = Now.AddDays(sn.ReminderDays)
                                nt.ReminderFor = userToRemind
                                sale.Notes.Add(nt)
                                nt.Save(False, False, False)
                            Next
                        End If

                        Dim msg As New EmailMessage
                        For Each usr In toNotify
                            ' Recipients without an email address still get their reminder note;
                            ' they are only left out of the To list.
                            If usr.EmailAddress IsNot Nothing AndAlso usr.EmailAddress <> String.Empty Then
                                msg.[To].Add(New EmailAddress(usr.Fullname, usr.EmailAddress))
                            End If
                        Next

                        msg.Subject = $"Sale {sale.ID} status changed to {sale.Status.Title}"
                        msg.Body = sn.GetProcessedMessage(sale)
                        msg.IsBodyHtml = False
                        msg.From = New EmailAddress(uow.GetCurrentUser.Fullname, uow.GetCurrentUser.EmailAddress)
                        SendEmailInternal(msg)
                        uow.CommitChanges()
                    Next
                End Using
            Catch ex As Exception
                Throw ServerError("ProcessSaleStatusChange", ex)
            End Try
        End Sub
        ''' <summary>
        ''' Starts an invoice import in the background and returns before it finishes. The session
        ''' is not in a Using block because it must outlive this method; it is disposed on each
        ''' early return and by the continuation after the import. The invoice is flagged in
        ''' progress and locked, then committed, before the import starts.
        ''' </summary>
        Public Sub ProcessTelstraInvoiceImport(invoiceId As Integer) Implements IBmsService.ProcessTelstraInvoiceImport
            DemandBmsUser()
            Try
                If invoiceId <= 0 Then Return
                Dim uow As ExpandSession = CreateCurrentUserSession()
                Dim eInvoice = uow.GetObjectByKey(Of Expand.Data.Objects.SupplierCommissionInvoice)(invoiceId)
                If eInvoice Is Nothing Then
                    uow.Dispose()
                    Return
                End If

                Dim oImp As New Expand.Data.Importer.ExpandTelstraInvoiceImporter(uow)
                Dim teImportLogs As New List(Of Expand.Data.Importer.ImportLogTelstraInvoice)
                Dim txtResults As New List(Of String)
                ' These handlers collect the error texts and per-item logs the importer raises
                ' while it runs.
                AddHandler oImp.ExceptionOccurred, Sub(o, e)
                                                       txtResults.Add(e.Message & " Exception was: " & e.Exception.ToFullMessage)
                                                   End Sub
                AddHandler oImp.ProgressUpdate, Sub(o, e)
                                                    If e.Log IsNot Nothing Then
                                                        teImportLogs.Add(CType(e.Log, Expand.Data.Importer.ImportLogTelstraInvoice))
                                                    Else
                                                        txtResults.Add(e.Message)
                                                    End If
                                                End Sub

                If eInvoice.InvoiceAttachment Is Nothing Then
                    uow.Dispose()
                    Return
                End If
                Dim fi As AttachmentFileInfo = New AttachmentFileInfo(eInvoice.InvoiceAttachment)
                eInvoice.ImportInProgress = True
                eInvoice.SetLock(uow.GetCurrentUser.ID, Date.Now)
                ' Committing here makes ImportInProgress and the lock visible to other sessions
                ' while the import runs.
                uow.CommitChanges()
                oImp.LoadFiles(GetFilePath(fi.GetRelativePath))
                ' The continuation runs after the import task ends, with or without an exception.
                ' It records the outcome, clears the flag, releases the lock and commits. Nothing
                ' can be thrown back to the caller from here, so errors are only logged.
                oImp.ProcessImportAsync(False).ContinueWith(Sub(t)
                                                                If t.Exception IsNot Nothing Then
                                                                    ServerSiteService.LogError(GetServiceName(), "Error in ProcessTelstraInvoiceImport: " & t.Exception.ToFullMessage(), t.Exception)
                                                                End If
                                                                Try
                                                                    eInvoice.ImportInProgress = False
                                                                    eInvoice.ImportSucceeded = t.Exception Is Nothing
                                                                    eInvoice.ReleaseLock()
                                                                    uow.CommitChanges()
                                                                    uow.Dispose()
                                                                Catch ex2 As Exception
                                                                    ServerSiteService.LogError(GetServiceName(), "Error in ProcessTelstraInvoiceImport: " & ex2.ToFullMessage(), ex2)
                                                                    uow.Dispose()
                                                                End Try
                                                            End Sub)


            Catch ex As Exception
                Throw ServerError("ProcessTelstraInvoiceImport", ex)
            End Try
        End Sub
        ''' <summary>
        ''' Registers a client machine after checking the user's password. HardwareID,
        ''' WindowsUsername, IPAddress, Username and Password are required; the other values may be
        ''' empty.
        ''' </summary>
        Public Function RegisterClient(HardwareID As String, WindowsUsername As String, WindowsComputerName As String, IPAddress As String, Fullname As String, Description As String, Username As String, Password As String) As RegisterClientResultEnum Implements IBmsService.RegisterClient
            If String.IsNullOrEmpty(HardwareID) Then Return RegisterClientResultEnum.DataMissing
            If String.IsNullOrEmpty(WindowsUsername) Then Return RegisterClientResultEnum.DataMissing
            If String.IsNullOrEmpty(IPAddress) Then Return RegisterClientResultEnum.DataMissing
            If String.IsNullOrEmpty(Username) Then Return RegisterClientResultEnum.DataMissing
            If String.IsNullOrEmpty(Password) Then Return RegisterClientResultEnum.DataMissing


            Using uow As New UnitOfWork(DataLayer)
                ' Both sides are lowered, so user names match case-insensitively.
                Dim eUser As User = uow.FindObject(Of User)(New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, User.Fields.Username), New OperandValue(Username.ToLower()), BinaryOperatorType.Equal))
                If eUser Is Nothing OrElse Not AuthenticationModule.ValidateUserPassword(eUser, Password) Then Return RegisterClientResultEnum.LoginFailure
                Dim regMachine As UserHardware = Nothing
                regMachine = uow.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = HardwareID)
                'If we do then lets just return the current state
                If regMachine IsNot Nothing Then
                    ' A known machine keeps its stored state: authorised wins even if access is
                    ' denied, otherwise denied gives Denied and anything else Registered. The
                    ' details sent in this call are not written to the existing record.
                    If regMachine.IsAuthorised Then
                        Return RegisterClientResultEnum.Authorised
                    Else
                        If regMachine.IsAccessDenied Then
                            Return RegisterClientResultEnum.Denied
                        Else
                            Return RegisterClientResultEnum.Registered
                        End If
                    End If
                Else
                    'Record not found so create it
                    'We need to create a machine record
                    regMachine = New UserHardware(uow)
                    regMachine.IPAddress = IPAddress
                    regMachine.WindowsComputerName = WindowsComputerName
                    regMachine.WindowsUsername = WindowsUsername
                    regMachine.HardwareKey = HardwareID
                    regMachine.ConnectedBy = eUser
                    regMachine.Description = Description
                    regMachine.Fullname = Fullname
                    ' Without a Setting record the call returns before the record's Save call.
                    Dim settings = uow.FindObject(Of Expand.Data.Objects.Setting)(Nothing)
                    If settings Is Nothing Then  'Just a safeguard
                        Return RegisterClientResultEnum.SystemUserMissing
                    Else
                        ' With auto-authorise on, the machine is stamped as authorised by the
                        ' system user found by its fixed username. If that user is missing, the
                        ' call returns SystemUserMissing before saving.
                        If settings.AutoAuthoriseClientHardware Then
                            'Get system user object
                            Dim sysUser = uow.FindObject(Of User)(New BinaryOperator(User.Fields.Username, New OperandValue("bms.system"), BinaryOperatorType.Equal))
                            If sysUser Is Nothing Then
                                Return RegisterClientResultEnum.SystemUserMissing
                            Else
                                'Lets authorise it without human interaction
                                regMachine.AuthorisedBy = sysUser
                                regMachine.Save(True, False, False)
                                Return RegisterClientResultEnum.Authorised
                            End If
                        Else
                            'Just register it untill someone does the manual authorise
                            regMachine.Save(True, False, False)
                            Return RegisterClientResultEnum.Registered
                        End If
                    End If
                End If
            End Using
        End Function

        ''' <summary>
        ''' Resets a password using an emailed token, with no login needed. Invalid and expired
        ''' tokens give distinct results, and any other token result goes on to the strength check.
        ''' Only a password rated Ok is hashed, together with the user's GUID, and saved; a weak
        ''' password's rating is returned.
        ''' </summary>
        Public Function ResetPassword(Username As String, Password As String, Token As String) As ResetPasswordResultInfo Implements IBmsService.ResetPassword
            Try
                Using uow As New UnitOfWork(DataLayer)
                    Dim eUser As User = uow.FindObject(Of User)(New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, User.Fields.Username), New OperandValue(Username.ToLower()), BinaryOperatorType.Equal))
                    If eUser Is Nothing Then
                        Return New ResetPasswordResultInfo(ResetPasswordResultEnum.FailedInvalidUser)
                    End If
                    Dim ValidateTokenResult = AuthenticationTokenModule.ValidateToken(eUser, Token)
                    If ValidateTokenResult = ValidateTokenResultEnum.InvalidToken Then
                        Return New ResetPasswordResultInfo(ResetPasswordResultEnum.FailedTokenInvalid)
                    ElseIf ValidateTokenResult = ValidateTokenResultEnum.ExpiredToken Then
                        Return New ResetPasswordResultInfo(ResetPasswordResultEnum.FailedTokenExpired)
                    Else
                        Dim ValidatePasswordResult = AuthenticationModule.ValidatePasswordStrength(Username, Password)
                        If ValidatePasswordResult = PasswordStrengthResultEnum.Ok Then
                            eUser.PasswordHash = AuthenticationModule.HashPassword(eUser.GUID, Password)
                            eUser.Save(True, False, False)
                            Return New ResetPasswordResultInfo(ResetPasswordResultEnum.Success)
                        Else
                            Return New ResetPasswordResultInfo(ResetPasswordResultEnum.FailedPasswordInvalid, ValidatePasswordResult)
                        End If
                    End If
                End Using
            Catch ex As Exception
                Throw ServerError("SendUserAuthToken", ex)
            End Try
        End Function
        ''' <summary>
        ''' Same byte-level pattern as ModifyData: the flag chooses compressed or plain
        ''' serialization for both the incoming select list and the outgoing result.
        ''' </summary>
        Public Function SelectData(ByVal Compress As Boolean, ByVal selectsData() As System.Byte) As System.Byte() Implements IBmsService.SelectData
            DemandBmsUser()
            Try
                Dim selects As List(Of SelectStatement)
                If Compress Then
                    selects = CompressedSerialiser.Decompress(Of List(Of SelectStatement))(selectsData)
                Else
                    selects = CompressedSerialiser.Deserialise(Of List(Of SelectStatement))(selectsData)
                End If
                Dim selectedData As SelectedData = Site.Datastore.SelectData(selects.ToArray())
                Dim selectedDataWrapper As Byte() = Nothing
                If Compress Then
                    selectedDataWrapper = CompressedSerialiser.Compress(Of SelectedData)(selectedData)
                Else
                    selectedDataWrapper = CompressedSerialiser.Serialise(Of SelectedData)(selectedData)
                End If
                Return selectedDataWrapper
            Catch ex As Exception
                Throw ServerError("SelectData", ex)
            End Try
        End Function
        ''' <summary>
        ''' Runs each select separately under a budget of 50000 values, counted as rows times
        ''' selected operands. The budget is checked before each statement, so the statement that
        ''' crosses the limit is still returned whole and every later one is marked NotProcessed. A
        ''' first result of 20000 rows by 3 operands (60000) stops the rest.
        ''' </summary>
        Public Function SelectDataLegacy(ParamArray selects() As ExpandSelectStatement) As ExpandSelectedData Implements IBmsService.SelectDataLegacy
            DemandBmsUser()
            Try
                Dim startTime As Date = Now
                Dim SRList As New Generic.List(Of ExpandSelectStatementResult)
                Dim MaxRecords As Integer = 50000
                Dim SelectedRecords As Integer = 0
                For i = 0 To selects.Length - 1
                    If SelectedRecords <= MaxRecords Then
                        With selects(i)
                            Dim SelectResult As SelectStatementResult = Site.Datastore.SelectData({.SelectStatement}).ResultSet(0)
                            Dim MoreAvailable As Boolean = False
                            Dim skip As Integer = .Skip
                            Dim selectedCount As Integer = SelectResult.Rows.Length
                            Dim uptoPosition As Integer = skip + selectedCount
                            Dim totaltopRecords As Integer = .ActualTopSelectedRecords
                            Dim topRecords As Integer = .SelectStatement.TopSelectedRecords
                            Dim PageAmount As Integer = ExpandSelectStatement.PageAmount

                            ' MoreAvailable is set only when a full page was requested and
                            ' returned and the page end is not the known total. Page size 1000,
                            ' skip 2000, 1000 rows and a total of 5000 give 3000, so more exists;
                            ' with a total of 3000 it does not.
                            If topRecords = PageAmount AndAlso selectedCount = topRecords AndAlso uptoPosition <> totaltopRecords Then
                                MoreAvailable = True
                            End If
                            SRList.Add(New ExpandSelectStatementResult(.Skip, New SelectStatementResult(SelectResult.Rows), MoreAvailable))
                            SelectedRecords += SelectResult.Rows.Count * .SelectStatement.Operands.Count
                            SelectResult = Nothing
                        End With
                    Else
                        SRList.Add(New ExpandSelectStatementResult() With {.NotProcessed = True})
                    End If
                Next
                Dim selectedData As New ExpandSelectedData(SRList.ToArray())
                xInfo($"{DateTime.Now.ToString("HH:mm:ss")} - SvrSelectData: {(Now.Subtract(startTime)).TotalMilliseconds}")
                Return selectedData
            Catch ex As Exception
                Throw ServerError("SelectDataLegacy", ex)
            End Try
        End Function
        ''' <summary>
        ''' Version three allows partial selects
        ''' </summary>
        Public Function SelectDataV3(ParamArray selects() As ExpandSelectStatementV3) As ExpandSelectedDataV3 Implements IBmsService.SelectDataV3
            ' Uses the same budget as SelectDataLegacy, but stops once it is exceeded. The result
            ' holds only the statements run, and ProcessedUpUntil is the index of the last one.
            ' Three selects where the first gives 60000 values return one result with
            ' ProcessedUpUntil 0.
            DemandBmsUser()
            Try
                Dim startTime As Date = Now
                Dim MaxRecords As Integer = 50000
                Dim SelectedRecords As Integer = 0
                Dim SRList As New List(Of SelectStatementResult)
                Dim selectedData As New ExpandSelectedDataV3
                For i = 0 To selects.Length - 1
                    If SelectedRecords > MaxRecords Then Exit For
                    With selects(i)
                        Dim SelectResult As SelectStatementResult = Site.Datastore.SelectData({.SelectStatement}).ResultSet(0)
                        SRList.Add(SelectResult)
                        selectedData.ProcessedUpUntil = i
                        SelectedRecords += SelectResult.Rows.Count * .SelectStatement.Operands.Count
                        SelectResult = Nothing
                    End With
                Next
                Dim esd = New ExpandSelectedDataV3(SRList.ToArray()) With {.ProcessedUpUntil = selectedData.ProcessedUpUntil}
                xInfo($"{DateTime.Now.ToString("HH:mm:ss")} - SvrSelectData: {(Now.Subtract(startTime)).TotalMilliseconds}")
                Return esd
            Catch ex As Exception
                Throw ServerError("SelectDataLegacy", ex)
            End Try
        End Function

        ''' <summary>
        ''' Decompresses an EmailMessage, stamps it with the caller's user id (0 without an
        ''' identity) and sends it with the site's SMTP settings. Failures are logged and returned
        ''' as False, never as a fault.
        ''' </summary>
        Public Function SendEmail(EmailData As Byte()) As Boolean Implements IBmsService.SendEmail
            DemandBmsUser()
            Try
                Dim setting As MemoryServerSiteSetting = Site.GetSetting()
                Dim Email As EmailMessage = CompressedSerialiser.Decompress(Of EmailMessage)(EmailData)
                Email.UserId = If(GetIdentity()?.UserId, 0)
                SmtpHelper.SendEmail(setting.Email, Email, False)
                Return True
            Catch ex As Exception
                LogError("Error in SendEmail: " & ex.Message, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same as SendEmail but for an already built message. BroadcastAnnouncementViaEmail and
        ''' ProcessSaleStatusChange send through this, so the DemandBmsUser check runs again.
        ''' </summary>
        Public Function SendEmailInternal(Email As EmailMessage) As Boolean Implements IBmsService.SendEmailInternal
            DemandBmsUser()
            Try
                Dim setting As MemoryServerSiteSetting = Site.GetSetting()
                Email.UserId = If(GetIdentity()?.UserId, 0)
                SmtpHelper.SendEmail(setting.Email, Email, False)
                Return True
            Catch ex As Exception
                LogError("Error in SendEmail: " & ex.Message, ex)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Needs no login. The user is found by lowered username and handed, possibly as Nothing,
        ''' to the token module, whose result is returned.
        ''' </summary>
        Public Function SendUserAuthToken(Username As String) As SendUserAuthTokenResultInfo Implements IBmsService.SendUserAuthToken
            Try
                Using uow As New UnitOfWork(DataLayer)
                    Return AuthenticationTokenModule.SendUserAuthToken(uow.FindObject(Of User)(New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, User.Fields.Username), New OperandValue(Username.ToLower()), BinaryOperatorType.Equal)))
                End Using
            Catch ex As Exception
                Throw ServerError("SendUserAuthToken", ex)
            End Try
        End Function
        ''' <summary>
        ''' Records that the caller is waiting for an object's lock, keeping one awaiting record per
        ''' user. With none, a new activity carrying Reason is added; otherwise the first record
        ''' gets the new Reason and any extras are removed and deleted. The refreshed waiting list
        ''' is then returned and the session committed.
        ''' </summary>
        Public Function SetAwaitingUser(DataTypeName As String, ID As Integer, Reason As String) As AwaitingUsersResult Implements IBmsService.SetAwaitingUser
            DemandBmsUser()
            Dim retVal As AwaitingUsersResult = New AwaitingUsersResult
            Try
                Using sess = CreateCurrentUserSession()
                    Dim dbt = GetType(BaseObject).Assembly.GetType(DataTypeName)
                    Dim bo = TryCast(sess.This.GetObjectByKey(sess.This.GetClassInfo(dbt), ID), BaseObject)
                    Dim LinkProperty = UserActivity.GetObjectLinkField(dbt)?.PropertyName
                    If bo IsNot Nothing AndAlso TypeOf bo Is IActivitiesObject AndAlso LinkProperty IsNot Nothing Then
                        Dim identity = GetIdentity()
                        'Get all awaiting users apart from us/
                        'If we already have an awaiting record then just update the notes/reason
                        Dim activitiesObject = CType(bo, IActivitiesObject)
                        ' Setting Filter narrows the activities collection itself to awaiting-lock
                        ' rows, so the later reads of Activities see only those.
                        activitiesObject.Activities.Filter = UserActivity.Fields.ActivityType = UserActivity.ActivityTypeAwaitingLock.ToOperandValue()
                        Dim waitingUsers As List(Of UserActivity) = activitiesObject.Activities.Where(Function(a) a.ActivityType = UserActivity.ActivityTypeAwaitingLock).ToList()
                        Dim ourRecords As List(Of UserActivity) = waitingUsers.Where(Function(a) If(a.CreatedBy?.ID, -1) = identity.UserId).ToList()
                        If ourRecords.Count = 0 Then
                            Dim ua As New UserActivity(sess)
                            ua.ActivityType = UserActivity.ActivityTypeAwaitingLock
                            ua.ActivityNote = Reason
                            waitingUsers.Add(ua)
                            activitiesObject.Activities.Add(ua)
                        Else
                            ourRecords(0).ActivityNote = Reason
                        End If
                        ' With three records of the caller's, the first is kept and the second and
                        ' third are removed from both lists and deleted.
                        If ourRecords.Count > 1 Then
                            For i = 1 To ourRecords.Count - 1
                                waitingUsers.Remove(ourRecords(i))
                                activitiesObject.Activities.Remove(ourRecords(i))
                                ourRecords(i).Delete(False)
                            Next
                        End If
                        ' The list is rebuilt from the collection and limited to activities linked
                        ' to this very object, the same rule GetAwaitingUsers uses.
                        waitingUsers = activitiesObject.Activities.Where(Function(u) u.ActivityType = UserActivity.ActivityTypeAwaitingLock AndAlso If(u.GetLinkValue(dbt)?.GetID(), -1) = bo.GetID()).ToList()
                        For Each activity In waitingUsers
                            retVal.Users.Add(activity.ToAwaitingUserInfo)
                        Next
                        sess.CommitChanges()
                    End If
                    Return retVal
                End Using
            Catch ex As Exception
                Throw ServerError("SetAwaitingUser", ex)
            End Try
        End Function

        ''' <summary>
        ''' Takes or drops the caller's lock on an object and returns the resulting lock state. A
        ''' lock can be taken when the object is free, already the caller's, or held by someone else
        ''' for more than five minutes, and taking it deletes the caller's own awaiting records. An
        ''' unlock request never clears another user's lock.
        ''' </summary>
        Public Function SetObjectLock(DataTypeName As String, ID As Integer, LockObject As Boolean) As LockObjectResult Implements IBmsService.SetObjectLock
            DemandBmsUser()
            Try
                Dim identity = GetIdentity()
                Using sess As New ExpandSession(identity.UserId, DataLayer)
                    Dim dbt = GetType(BaseObject).Assembly.GetType(DataTypeName)
                    Dim bo = TryCast(sess.GetObjectByKey(sess.GetClassInfo(dbt), ID), BaseObject)
                    Dim retVal As New LockObjectResult
                    If bo IsNot Nothing Then
                        Dim objectLockedByAnotherUser As Boolean = bo.LockedBy IsNot Nothing AndAlso bo.LockedBy.ID <> identity.UserId
                        If LockObject Then
                            'Check if this object is locked now
                            If Not objectLockedByAnotherUser OrElse (bo.LockedOn.HasValue AndAlso Date.Now.Subtract(bo.LockedOn.Value).TotalMinutes > 5) Then
                                bo.LockedBy = sess.GetObjectByKey(Of User)(identity.UserId)
                                bo.LockedOn = Date.Now()
                                If TypeOf bo Is IActivitiesObject Then
                                    Dim awaitingActivities As List(Of UserActivity) = CType(bo, IActivitiesObject).Activities.Where(Function(a) a.CreatedBy.ID = identity.UserId AndAlso a.ActivityType = UserActivity.ActivityTypeAwaitingLock).ToList()
                                    For Each awaitingActivity In awaitingActivities
                                        awaitingActivity.Delete(False)
                                    Next
                                End If
                            End If
                        Else
                            'Unlocking the object
                            If Not objectLockedByAnotherUser Then
                                bo.LockedBy = Nothing
                                bo.LockedOn = Nothing
                            End If
                        End If

                        ' The result reflects the state after the request, so a refused lock or
                        ' unlock reports the current holder. LockedByUserId is 0 when the object
                        ' is free.
                        retVal.IsLocked = bo.LockedBy IsNot Nothing
                        retVal.LockedByUserId = If(bo.LockedBy?.ID, 0)
                        retVal.LockedOn = bo.LockedOn
                    Else
                        retVal.ErrorOccurred = True
                        retVal.ObjectNotFound = True
                    End If
                    ' Commits even when the object was not found, in which case there are no
                    ' changes to save.
                    sess.CommitChanges()
                    Return retVal
                End Using
            Catch ex As Exception
                Throw ServerError("SetObjectLock", ex)
            End Try
        End Function

        ''' <summary>
        ''' Forwards schema updates for the given tables to the site data store.
        ''' </summary>
        Public Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ParamArray tables() As DBTable) As UpdateSchemaResult Implements IBmsService.UpdateSchema
            DemandBmsUser()
            Try
                Return Site.Datastore.UpdateSchema(dontCreateIfFirstTableNotExist, tables)
            Catch ex As Exception
                Throw ServerError("UpdateSchema", ex)
            End Try
        End Function
#End Region

#Region "Helpers"
        ''' <summary>
        ''' Guard at the start of most endpoints: it requires a security context whose decoded user
        ''' id is not -1. Both rejections are thrown inside this Try, so its Catch wraps them once
        ''' more under the DemandBmsUser label. The time the check takes is logged through xInfo.
        ''' </summary>
        Private Sub DemandBmsUser()
            Try
                Dim startTime As Date = Now
                If ServiceSecurityContext.Current IsNot Nothing AndAlso ServiceSecurityContext.Current.PrimaryIdentity IsNot Nothing Then
                    If ExpandLoginIdentity.Decode(ServiceSecurityContext.Current.PrimaryIdentity.Name).UserId = -1 Then
                        Throw ServerError("Operation", New Exception("Connection not authorised, database credentials MUST be provided to perform this operation"))
                    End If
                Else
                    Throw ServerError("Operation", New Exception("Connection not authorised, no database credentials were provided"))
                End If
                xInfo("DemandBmsUser: " & (Now.Subtract(startTime)).TotalMilliseconds)
            Catch ex As Exception
                Throw ServerError("DemandBmsUser", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Decodes the caller's identity from the security context on every call, and returns
        ''' Nothing for calls without one.
        ''' </summary>
        Private Function GetIdentity() As ExpandLoginIdentity
            If ServiceSecurityContext.Current IsNot Nothing AndAlso ServiceSecurityContext.Current.PrimaryIdentity IsNot Nothing Then
                Return ExpandLoginIdentity.Decode(ServiceSecurityContext.Current.PrimaryIdentity.Name)
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region "Properites"
        Private ReadOnly fDataLayerLock As New Object
        ''' <summary>
        ''' Builds the shared data layer over Site.Datastore once, under the lock, and the user
        ''' cache with it, so all threads see both appear together.
        ''' </summary>
        Private ReadOnly Property DataLayer As ThreadSafeDataLayer
            Get
                SyncLock fDataLayerLock
                    If fDataLayer Is Nothing Then
                        fDataLayer = DatalayerHelper.GetDataLayer(Of BaseObject)(Site.Datastore)
                        UserManager = New UserInfoCacheManager(fDataLayer)
                    End If
                    Return fDataLayer
                End SyncLock
            End Get
        End Property
#End Region

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' Only records disposal in disposedValue; the data layer and manager are left as they are.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            disposedValue = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

        ''' <summary>
        ''' Gives ISessionCreator the same lazily built layer, so reading it also ensures
        ''' UserManager exists.
        ''' </summary>
        Private ReadOnly Property ISessionCreator_DataLayer As ThreadSafeDataLayer Implements ISessionCreator.DataLayer
            Get
                Return DataLayer
            End Get
        End Property

#End Region

    End Class
End Namespace
