Imports System.IO
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.Text
Imports Expand.Communication
Imports Expand.Communication.Services
Imports Expand.Core
Imports Expand.Extensions
Imports Expand.Pritetro
Imports Xunit

''' <summary>
''' The site's file store and PRITETRO databases, through BmsService as the client calls it.
''' File transfers, copies and deletes are for a signed-in user (TestSite.AsUser, process-wide),
''' so they run with the SiteStart tests.
''' </summary>
<Collection("SiteStart")>
Public Class FileTests

    ''' <summary>
    ''' The storage folder sits inside the site folder, and the service resolves every relative path
    ''' against it.
    ''' </summary>
    Private Shared Function Storage(t As TestSite) As String
        Return Path.Combine(t.Folder, "storage")
    End Function

    ''' <summary>
    ''' AsUser signs in for the whole process. Disposing the result signs out, which is why callers
    ''' hold it in a Using.
    ''' </summary>
    Private Shared Function SignedIn(t As TestSite) As IDisposable
        Return t.AsUser(t.AddUser("ann", "Secret#123"), "ann")
    End Function

    ''' <summary>
    ''' Uploads in two chunks at offsets 0 and half, as the client does. For 27 bytes that is 13
    ''' then 14. The hash is the content's real MD5 unless the caller gives one.
    ''' </summary>
    Private Shared Function Upload(t As TestSite, relativePath As String, content As Byte(), Optional hash As String = Nothing) As FileUploadEndResult
        Dim token = t.Bms.UploadFileBegin()
        Dim half = content.Length \ 2
        t.Bms.UploadFileChunk(token, 0, content.Take(half).ToArray())
        t.Bms.UploadFileChunk(token, half, content.Skip(half).ToArray())
        ' The end call checks the hash against the uploaded data and reports the name the file was
        ' stored under.
        Return t.Bms.UploadFileEndV2(token, relativePath, If(hash, New MemoryStream(content).ToMD5Hash()))
    End Function

    <Fact>
    Public Sub UploadInChunksStoresTheFileAndKeepsAnEarlierOneUnderANewName()
        Using t As New TestSite, user = SignedIn(t)
            ' The docs folder does not exist beforehand, so the upload must create it.
            Dim first = Upload(t, "docs/report.txt", Encoding.UTF8.GetBytes("first version of the report"))
            Assert.True(first.Successful, first.ErrorMessage)
            Assert.Equal("report.txt", first.FinalFilename)

            Dim second = Upload(t, "docs/report.txt", Encoding.UTF8.GetBytes("second"))
            Assert.True(second.Successful, second.ErrorMessage)
            ' A second upload to the same path keeps the first file. The new one gets six digits,
            ' a dash and four digits in parentheses before the extension.
            Assert.Matches("^report\(\d{6}-\d{4}\)\.txt$", second.FinalFilename)
            Assert.Equal("first version of the report", File.ReadAllText(Path.Combine(Storage(t), "docs", "report.txt")))
            Assert.Equal("second", File.ReadAllText(Path.Combine(Storage(t), "docs", second.FinalFilename)))
        End Using
    End Sub

    <Fact>
    Public Sub UploadWithAWrongHashOrACancelledTokenIsRefused()
        Using t As New TestSite, user = SignedIn(t)
            ' Thirty-two zeros have the length of an MD5 hex string but do not match the content,
            ' so the upload is refused.
            Dim corrupt = Upload(t, "bad.txt", Encoding.UTF8.GetBytes("content"), hash:=New String("0"c, 32))
            Assert.False(corrupt.Successful)
            Assert.Contains("signatures don't match", corrupt.ErrorMessage)
            Assert.False(t.Bms.FileExists("bad.txt"))
            ' A refused upload leaves no temp file behind.
            Assert.Empty(Directory.GetFiles(t.Site.TempPath))

            Dim cancelled = t.Bms.UploadFileBegin()
            t.Bms.UploadFileChunk(cancelled, 0, {1, 2, 3})
            ' Cancelling removes the chunks already sent. The token is then unknown, so the end
            ' call below fails.
            t.Bms.UploadFileCancel(cancelled)
            Assert.Empty(Directory.GetFiles(t.Site.TempPath))
            Dim unknown = t.Bms.UploadFileEndV2(cancelled, "bad.txt", New MemoryStream(New Byte() {1, 2, 3}).ToMD5Hash())
            Assert.False(unknown.Successful)
            Assert.Contains("upload token not found", unknown.ErrorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadReadsTheFileInChunksAndEndReleasesTheToken()
        Using t As New TestSite, user = SignedIn(t)
            ' 2500 bytes whose values cycle modulo 251.
            Dim content = Enumerable.Range(0, 2500).Select(Function(i) CByte(i Mod 251)).ToArray()
            File.WriteAllBytes(Path.Combine(Storage(t), "data.bin"), content)

            ' Begin writes a GZip copy named after the token plus .tmp into the temp folder. It
            ' reports the original's size and MD5.
            Dim info = t.Bms.DownloadFileBegin("data.bin")
            Assert.Equal(content.Length, info.OriginalFileSize)
            Assert.Equal(New MemoryStream(content).ToMD5Hash(), info.MD5Hash)
            Using gz As New GZipStream(File.OpenRead(Path.Combine(t.Site.TempPath, info.Token.ToString() & ".tmp")), CompressionMode.Decompress), copy As New MemoryStream
                gz.CopyTo(copy)
                Assert.Equal(content, copy.ToArray())
            End Using

            Dim received As New MemoryStream
            Do
                ' Chunks are read by path from the current offset, each at most 1024 bytes. The
                ' loop ends when the call returns Nothing.
                Dim chunk = t.Bms.DownloadFileChunk("data.bin", received.Length, 1)
                If chunk Is Nothing Then Exit Do
                Assert.True(chunk.Length <= 1024)
                received.Write(chunk, 0, chunk.Length)
            Loop
            Assert.Equal(content, received.ToArray())

            ' End releases the token. The first call gives True, and a second call on the released
            ' token faults.
            Assert.True(t.Bms.DownloadFileEnd(info.Token))
            Assert.Throws(Of FaultException)(Function() t.Bms.DownloadFileEnd(info.Token))
            ' Beginning a download of a missing file returns Nothing rather than faulting.
            Assert.Null(t.Bms.DownloadFileBegin("missing.bin"))
        End Using
    End Sub

    <Fact>
    Public Sub FileListAndFileInfoDescribeTheStorageFolder()
        ' No user is signed in here, because listing and file info work without one.
        Using t As New TestSite
            Directory.CreateDirectory(Path.Combine(Storage(t), "jobs", "2024"))
            File.WriteAllText(Path.Combine(Storage(t), "jobs", "a.txt"), "12345")

            Dim list = t.Bms.FileList("jobs")
            ' One subfolder and one file, so there are two entries.
            Assert.Equal(2, list.Length)
            Assert.True(list.Single(Function(f) f.Name = "2024").IsFolder)
            Dim a = list.Single(Function(f) f.Name = "a.txt")
            Assert.False(a.IsFolder)
            Assert.Equal(5L, a.Size)
            Assert.Equal(5L, t.Bms.GetFileInfo("jobs/a.txt").Size)
            ' A missing file gives Nothing, and a missing folder gives an empty list.
            Assert.Null(t.Bms.GetFileInfo("jobs/none.txt"))
            Assert.Empty(t.Bms.FileList("nothing-here"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyAndDeleteWorkInsideTheStorageFolder()
        Using t As New TestSite, user = SignedIn(t)
            File.WriteAllText(Path.Combine(Storage(t), "a.txt"), "a")
            ' The copy creates the copies folder for its target.
            Assert.True(t.Bms.CopyFile("a.txt", "copies/b.txt"))
            Assert.Equal("a", File.ReadAllText(Path.Combine(Storage(t), "copies", "b.txt")))
            File.WriteAllText(Path.Combine(Storage(t), "a.txt"), "new")
            Assert.True(t.Bms.CopyFile("a.txt", "copies/b.txt")) ' overwrites the target
            Assert.Equal("new", File.ReadAllText(Path.Combine(Storage(t), "copies", "b.txt")))
            ' Deleting the source leaves the copy in place.
            Assert.True(t.Bms.DeleteFile("a.txt"))
            Assert.False(t.Bms.FileExists("a.txt"))
            Assert.True(t.Bms.FileExists("copies/b.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub FileTransfersCopiesAndDeletesNeedASignedInUser()
        ' No sign-in, so every transfer, copy and delete below must fault.
        Using t As New TestSite
            File.WriteAllText(Path.Combine(Storage(t), "a.txt"), "a")
            Assert.Throws(Of FaultException)(Function() t.Bms.DeleteFile("a.txt"))
            Assert.Throws(Of FaultException)(Function() t.Bms.CopyFile("a.txt", "b.txt"))
            Assert.Throws(Of FaultException)(Function() t.Bms.DownloadFileChunk("a.txt", 0, 1))
            Assert.Throws(Of FaultException)(Function() t.Bms.UploadFileBegin())
            ' The refused calls left the storage folder unchanged.
            Assert.Equal({"a.txt"}, Directory.GetFiles(Storage(t)).Select(Function(f) Path.GetFileName(f)))
            ' They also left no temp file behind.
            Assert.Empty(Directory.GetFiles(t.Site.TempPath))
        End Using
    End Sub

    <Theory>
    <InlineData("../outside.txt")>
    <InlineData("docs/../../outside.txt")>
    Public Sub PathsOutsideTheStorageFolderAreRefused(relativePath As String)
        Using t As New TestSite, user = SignedIn(t)
            ' A file in the site folder, one level above storage, which is where these relative
            ' paths point.
            File.WriteAllText(Path.Combine(t.Folder, "outside.txt"), "secret")
            ' GetFilePath faults on such a path. The other calls below answer False or Nothing
            ' instead.
            Assert.Throws(Of FaultException)(Function() t.Bms.GetFilePath(relativePath))
            Assert.False(t.Bms.FileExists(relativePath))
            Assert.False(t.Bms.CopyFile(relativePath, "stolen.txt"))
            ' The copy was refused, so there is nothing to download.
            Assert.Null(t.Bms.DownloadFileBegin("stolen.txt"))
            Assert.False(t.Bms.DeleteFile(relativePath))
            Assert.True(File.Exists(Path.Combine(t.Folder, "outside.txt")))
            ' A path inside storage resolves to the full path. Its forward slashes become the
            ' platform separator through Path.Combine.
            Assert.Equal(Path.Combine(Storage(t), "docs", "in.txt"), t.Bms.GetFilePath("docs/in.txt"))
        End Using
    End Sub

    ''' <summary>
    ''' What BmsClient does for the transfer classes over its WCF channel, done in process: the
    ''' calls they make go to the site's BmsService with the file info's relative path.
    ''' </summary>
    Private Class InProcessFileClient
        Implements IBmsClientIo
        Private ReadOnly Bms As BmsService
        ''' <summary>
        ''' Runs after each chunk is uploaded or downloaded, so a test can pause or abort a transfer
        ''' between chunks.
        ''' </summary>
        Public AfterChunk As Action

        Public Sub New(bms As BmsService)
            Me.Bms = bms
        End Sub
        Public Function UploadFileBegin(Optional RetryCount As Integer = 0) As Guid Implements IBmsClientIo.UploadFileBegin
            Return Bms.UploadFileBegin()
        End Function
        Public Function UploadFileChunk(key As Guid, offset As Long, data() As Byte, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.UploadFileChunk
            ' The chunk is stored before the hook runs, so an abort from the hook lands between
            ' two chunks.
            Dim stored = Bms.UploadFileChunk(key, offset, data)
            AfterChunk?.Invoke()
            Return stored
        End Function
        Public Function UploadFileEnd(key As Guid, info As IFileInfo, hash As String, Optional RetryCount As Integer = 0) As FileUploadEndResult Implements IBmsClientIo.UploadFileEnd
            ' The file info is replaced by its relative path, which is all the service takes.
            Return Bms.UploadFileEndV2(key, info.GetRelativePath, hash)
        End Function
        Public Sub UploadFileCancel(key As Guid, Optional RetryCount As Integer = 0) Implements IBmsClientIo.UploadFileCancel
            Bms.UploadFileCancel(key)
        End Sub
        Public Function GetFileInfo(info As IFileInfo, Optional RetryCount As Integer = 0) As FolderFileInfo Implements IBmsClientIo.GetFileInfo
            Return Bms.GetFileInfo(info.GetRelativePath)
        End Function
        Public Function DownloadFileChunk(info As IFileInfo, offset As Long, bufferSize As Integer, Optional RetryCount As Integer = 0) As Byte() Implements IBmsClientIo.DownloadFileChunk
            Dim chunk = Bms.DownloadFileChunk(info.GetRelativePath, offset, bufferSize)
            AfterChunk?.Invoke()
            Return chunk
        End Function
        ' Not used by the transfer classes.
        Public Function CopyFile(fromStorageRelativePath As String, toStorageRelativePath As String, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.CopyFile
            Throw New NotSupportedException
        End Function
        Public Function DeleteFile(storageRelativePath As String, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.DeleteFile
            Throw New NotSupportedException
        End Function
        Public Function FileExists(info As IFileInfo, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.FileExists
            Throw New NotSupportedException
        End Function
        Public Function FileList(storageRelativePath As String, Optional RetryCount As Integer = 0) As FolderFileInfo() Implements IBmsClientIo.FileList
            Throw New NotSupportedException
        End Function
        Public Function GetFilePath(relativeStoragePath As String, Optional RetryCount As Integer = 0) As String Implements IBmsClientIo.GetFilePath
            Throw New NotSupportedException
        End Function
        Public Function DownloadFileBegin(relativeStoragePath As String, Optional RetryCount As Integer = 0) As DownloadFileInfo Implements IBmsClientIo.DownloadFileBegin
            Throw New NotSupportedException
        End Function
        Public Function DownloadFileEnd(token As Guid, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.DownloadFileEnd
            Throw New NotSupportedException
        End Function
    End Class

    <Fact>
    Public Sub ClientTransfersUploadAndDownloadThroughTheFileStore()
        Using t As New TestSite, user = SignedIn(t)
            Dim client As New InProcessFileClient(t.Bms)
            Dim content = Enumerable.Range(0, 50000).Select(Function(i) CByte(i Mod 253)).ToArray()
            ' This file info is stored under users/<user>/notes.bin inside storage, as the assert
            ' below checks.
            Dim target As New UserFileInfo("ann", "notes.bin")
            ' 50000 bytes, enough for several chunks.
            Dim up As New FileTransferUpload(client, New MemoryStream(content), target)
            up.PerformUpload()
            Assert.Equal(FileTransferBase.FileTransferState.Success, up.State)
            Assert.Equal(content, File.ReadAllBytes(Path.Combine(Storage(t), "users", "ann", "notes.bin")))

            Dim second As New UserFileInfo("ann", "notes.bin")
            Dim again As New FileTransferUpload(client, New MemoryStream(New Byte() {1, 2, 3}), second)
            again.PerformUpload()
            ' The second upload to the same target is renamed, and the new name is written back
            ' into its file info.
            Assert.StartsWith("notes(", second.RemoteFileName)

            Dim received As Stream = New MemoryStream
            ' The download reads the first target, which still holds the original content because
            ' the second upload was renamed.
            Dim down As New FileTransferDownload(client, received, target)
            down.PerformDownload()
            Assert.Equal(FileTransferBase.FileTransferState.Success, down.State)
            Assert.Equal(content, CType(received, MemoryStream).ToArray())

            Dim nowhere As Stream = New MemoryStream
            ' For a missing file the transfer ends Failed and keeps RemoteFileMissingException,
            ' instead of throwing.
            Dim missing As New FileTransferDownload(client, nowhere, New UserFileInfo("ann", "none.bin"))
            missing.PerformDownload()
            Assert.Equal(FileTransferBase.FileTransferState.Failed, missing.State)
            Assert.IsType(Of Expand.Communication.Exceptions.RemoteFileMissingException)(missing.TransferException)
        End Using
    End Sub

    <Fact>
    Public Sub ClientUploadAbortedMidwayIsCancelledOnTheServer()
        Using t As New TestSite, user = SignedIn(t)
            Dim client As New InProcessFileClient(t.Bms)
            Dim up As New FileTransferUpload(client, New MemoryStream(New Byte(49999) {}), New UserFileInfo("ann", "big.bin"))
            ' Aborting after the first chunk cancels the upload on the server, leaving no file and
            ' no temp data.
            client.AfterChunk = AddressOf up.Abort
            up.PerformUpload()
            Assert.Equal(FileTransferBase.FileTransferState.Aborted, up.State)
            Assert.False(File.Exists(Path.Combine(Storage(t), "users", "ann", "big.bin")))
            Assert.Empty(Directory.GetFiles(t.Site.TempPath))

            Dim paused As New FileTransferUpload(client, New MemoryStream(New Byte(49999) {}), New UserFileInfo("ann", "big.bin"))
            ' Pausing after the first chunk makes PerformUpload return in the Paused state. The
            ' later Abort still cancels the upload and clears the temp data.
            client.AfterChunk = AddressOf paused.Pause
            paused.PerformUpload()
            Assert.Equal(FileTransferBase.FileTransferState.Paused, paused.State)
            paused.Abort()
            Assert.Equal(FileTransferBase.FileTransferState.Aborted, paused.State)
            Assert.Empty(Directory.GetFiles(t.Site.TempPath))
        End Using
    End Sub

    <Fact>
    Public Sub ClientDownloadAbortedMidwayStops()
        Using t As New TestSite, user = SignedIn(t)
            Directory.CreateDirectory(Path.Combine(Storage(t), "users", "ann"))
            ' A 50000-byte file of zeros, so the download needs several chunks.
            File.WriteAllBytes(Path.Combine(Storage(t), "users", "ann", "big.bin"), New Byte(49999) {})
            Dim client As New InProcessFileClient(t.Bms)
            Dim received As New MemoryStream
            Dim down As New FileTransferDownload(client, received, New UserFileInfo("ann", "big.bin"))
            ' Aborting after the first chunk stops the download with fewer than all bytes
            ' received.
            client.AfterChunk = AddressOf down.Abort
            down.PerformDownload()
            Assert.Equal(FileTransferBase.FileTransferState.Aborted, down.State)
            Assert.True(received.Length < 50000)
        End Using
    End Sub

    ''' <summary>
    ''' Pause and Resume on the first chunk, before the transfer's loop has looked at the state: the
    ''' loop carries on, and no second loop may start beside it (it would ask for a chunk while the
    ''' first still waits here).
    ''' </summary>
    <Fact>
    Public Sub ClientTransferResumedBeforeThePauseTookHoldRunsOneLoop()
        Using t As New TestSite, user = SignedIn(t)
            Dim content = Enumerable.Range(0, 50000).Select(Function(i) CByte(i Mod 247)).ToArray()
            Dim client As New InProcessFileClient(t.Bms)
            ' On the first chunk the hook pauses and resumes at once, then waits up to 3000 ms. If
            ' another chunk call arrives during that wait, a second loop has started, and
            ' overlapped becomes True.
            Dim runsOneLoop = Function(transfer As FileTransferBase) As Boolean
                                  Dim first = True, overlapped = False
                                  Dim secondLoopAsked As New Threading.ManualResetEventSlim
                                  client.AfterChunk = Sub()
                                                          ' Every later chunk call only signals, and does not
                                                          ' pause again.
                                                          If Not first Then secondLoopAsked.Set() : Return
                                                          first = False
                                                          transfer.Pause()
                                                          transfer.Resume()
                                                          overlapped = secondLoopAsked.Wait(3000)
                                                      End Sub
                                  transfer.Start()
                                  ' SpinUntil waits up to 10000 ms for the transfer to reach
                                  ' Success.
                                  Threading.SpinWait.SpinUntil(Function() transfer.State = FileTransferBase.FileTransferState.Success, 10000)
                                  ' True when no chunk call came in while the first one was held.
                                  Return Not overlapped
                              End Function

            ' The upload runs first, because the download reads the file it stored.
            Assert.True(runsOneLoop(New FileTransferUpload(client, New MemoryStream(content), New UserFileInfo("ann", "notes.bin"))))
            Assert.Equal(content, File.ReadAllBytes(Path.Combine(Storage(t), "users", "ann", "notes.bin")))
            Dim received As New MemoryStream
            Assert.True(runsOneLoop(New FileTransferDownload(client, received, New UserFileInfo("ann", "notes.bin"))))
            Assert.Equal(content, received.ToArray())
        End Using
    End Sub

#Region "PRITETRO"
    ''' <summary>
    ''' A database is a folder of that name under storage, and Exists looks for it.
    ''' </summary>
    Private Shared Function NewDatabase(t As TestSite, name As String) As String
        Dim folder = Path.Combine(Storage(t), name)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub PritetroClientsAreAddedUpdatedAndSearched()
        Using t As New TestSite
            Assert.False(t.Bms.Exists("shop"))
            NewDatabase(t, "shop")
            Assert.True(t.Bms.Exists("shop"))

            ' UpdateClient with no ID adds a client and returns its new ID, 1 then 2. Given ID 1,
            ' it updates that client and returns 1.
            Assert.Equal(1, t.Bms.UpdateClient("shop", New Client With {.Name = "Acme Pty"}))
            Assert.Equal(2, t.Bms.UpdateClient("shop", New Client With {.Name = "Bolt Works"}))
            Assert.Equal(1, t.Bms.UpdateClient("shop", New Client With {.ID = 1, .Name = "ACME Holdings", .Phone = "555"}))

            ' A new BmsService instance gives the answers below, so they cannot come from the
            ' first instance's state.
            Dim reread As New BmsService(t.Service)
            ' The search ignores case: "acme" finds "ACME Holdings", which replaced the earlier
            ' name, and skips the other client.
            Assert.Equal({"ACME Holdings"}, reread.GetClients("shop", "acme").Select(Function(c) c.Name))
            ' An empty search returns all clients.
            Assert.Equal(2, reread.GetClients("shop", "").Length)
            Assert.Equal("555", reread.GetClient("shop", 1).Phone)
            ' An unknown ID gives Nothing.
            Assert.Null(reread.GetClient("shop", 9))
        End Using
    End Sub

    <Fact>
    Public Sub PritetroVendorsAreKeptAsLookups()
        Using t As New TestSite
            NewDatabase(t, "shop")
            Assert.Empty(t.Bms.GetLookups("shop").Vendors)
            ' The vendor IDs stored here are read back by a new service instance.
            Assert.True(t.Bms.SetVendor("shop", {4, 7}))
            Assert.Equal({4, 7}, New BmsService(t.Service).GetLookups("shop").Vendors)
        End Using
    End Sub

    <Fact>
    Public Sub PritetroOrdersSitesPartsAndSalesAreReadFromTheDatabaseFile()
        Using t As New TestSite
            ' The literal follows the layout of the database file. Only some fields are filled,
            ' and P-2 has no prices.
            Dim data = <PritetroDatabase>
                           <Orders>
                               <Order><ID>10</ID><ClientID>1</ClientID><Reference>PO-10</Reference><OrderDate>2024-03-01T00:00:00</OrderDate></Order>
                               <Order><ID>11</ID><ClientID>2</ClientID><Reference>PO-11</Reference><OrderDate>2024-03-02T00:00:00</OrderDate></Order>
                           </Orders>
                           <Sites>
                               <Site><ID>100</ID><OrderID>10</OrderID><Name>Main office</Name></Site>
                               <Site><ID>101</ID><OrderID>11</OrderID><Name>Depot</Name></Site>
                           </Sites>
                           <Parts>
                               <PartInfo><SiteID>100</SiteID><PartNum>P-1</PartNum><CostPrice>10.5</CostPrice><SalePrice>20</SalePrice><Quantity>3</Quantity></PartInfo>
                               <PartInfo><SiteID>100</SiteID><PartNum>P-2</PartNum><Quantity>1</Quantity></PartInfo>
                               <PartInfo><SiteID>101</SiteID><PartNum>P-3</PartNum><Quantity>1</Quantity></PartInfo>
                           </Parts>
                           <Sales>
                               <SaleInfo><SiteID>100</SiteID><GoodsDescription>Phones</GoodsDescription><OEMRevenue>1200.75</OEMRevenue></SaleInfo>
                           </Sales>
                       </PritetroDatabase>
            ' The file is saved under PritetroManager.DataFileName in the database's folder.
            data.Save(Path.Combine(NewDatabase(t, "shop"), PritetroManager.DataFileName))

            ' Orders are filtered by client 1, and sites by order 10.
            Assert.Equal({"PO-10"}, t.Bms.GetOrders("shop", 1).Select(Function(o) o.Reference))
            Assert.Equal({"Main office"}, t.Bms.GetSites("shop", 10).Select(Function(s) s.Name))
            ' Parts are filtered by site 100, giving P-1 and P-2 in file order.
            Dim parts = t.Bms.GetSiteParts("shop", 100)
            Assert.Equal({"P-1", "P-2"}, parts.Select(Function(p) p.PartNum))
            Assert.Equal(10.5D, parts(0).CostPrice)
            Assert.Equal(1200.75D, t.Bms.GetSaleData("shop", 100).OEMRevenue)
            ' Site 101 has no sale entry, so the result is Nothing.
            Assert.Null(t.Bms.GetSaleData("shop", 101))
        End Using
    End Sub

    <Fact>
    Public Sub PritetroCallsOnAMissingDatabaseFail()
        Using t As New TestSite
            ' SetVendor on a missing database returns False, while GetClients faults with
            ' FaultException(Of Exception).
            Assert.False(t.Bms.SetVendor("nope", {1}))
            Assert.Throws(Of FaultException(Of Exception))(Function() t.Bms.GetClients("nope", ""))
            ' Neither failed call creates the missing database's folder.
            Assert.False(Directory.Exists(Path.Combine(Storage(t), "nope")))
        End Using
    End Sub
#End Region

End Class
