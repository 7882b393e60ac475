' Downloads a remote file into a local stream chunk by chunk, normally on a background task.
' Download asks the server once for the file's info to learn the total size. It then requests
' chunks at the stream's position until the server returns no data, checking State before each
' chunk for pause and abort requests.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.Threading.Tasks
Imports Expand.Communication.Exceptions
Imports Expand.Communication.Extensions
Imports Expand.Core
Imports Expand.Extensions

Namespace Communication
Public Class FileTransferDownload
	Inherits FileTransferBase

#Region "Constructors, Properties & Fields"
	Public Sub New(ByVal RemoteFileServer As IBmsClientIo, ByRef LocalStream As Stream, ByVal RemoteFileInfo As IFileInfo)
		MyBase.New(RemoteFileServer, LocalStream, RemoteFileInfo)
	End Sub

	''' <summary>
	''' Fetched on the first Download call and reused, so resumes and retries do not ask the server
	''' for the size again.
	''' </summary>
	Private serverFileInfo As FolderFileInfo
	Private MaxRetryCount As Integer = 3
#End Region
#Region "Task/Transfer/Processing"
	Public Overrides Function GetTitle() As String
		Return "Downloading file..."
	End Function
	Public Overrides Function GetDescription() As String
		Return $"Downloading {Path.GetFileName(RemoteFileInfo.GetRelativePath)} from {RemoteFileInfo.GetTitle}"
	End Function
	Public Overrides Sub [Resume]()
		MyBase.Resume()
		' A loop that has not yet seen the pause carries on by itself. A new one starts only after
		' the previous one has stopped, and only if the transfer has not ended or paused since; it
		' then also answers a pause or abort requested meanwhile.
		Me.TransferTask = If(Me.TransferTask, Task.CompletedTask).ContinueWith(Sub(previous)
																				If Me.State = FileTransferBase.FileTransferState.InProgress OrElse Me.State = FileTransferBase.FileTransferState.Pausing OrElse Me.State = FileTransferBase.FileTransferState.Aborting Then Me.Download()
																			End Sub)
	End Sub
	Public Overrides Sub Start()
		MyBase.Start()
		' Starting over reads from remote offset 0, because Download takes its offset from this
		' position.
		Me.LocalStream.Position = 0L
		Me.TransferTask = New Task(New Action(Sub()
												  Me.Download()
											  End Sub))
		Me.TransferTask.Start()
	End Sub
	''' <summary>
	''' Runs the download synchronously on the caller's thread, without resetting the stream
	''' position or setting State.
	''' </summary>
	Public Sub PerformDownload()
		Me.Download()
	End Sub
	Protected Overrides Sub OnAborting()
		Me.OnAborted()
	End Sub

	''' <summary>
	''' Each failure inside the chunk loop calls Download again with RetryCount + 1. The call with
	''' RetryCount 4 is the first to exceed MaxRetryCount 3, so up to five attempts run before
	''' Failed. Failures outside that loop, such as in GetFileInfo, fail at once through OnError.
	''' </summary>
	Private Sub Download(Optional ByVal RetryCount As Integer = 0)
		Try
			Me.SessionStart = DateAndTime.Now
			Threading.Interlocked.Exchange(Me.SessionBytesSent, 0)
			If Me.serverFileInfo Is Nothing Then
				Me.serverFileInfo = Me.RemoteFileServer.GetFileInfo(Me.RemoteFileInfo, 0)
				If Me.serverFileInfo Is Nothing Then
					Me.TransferException = New RemoteFileMissingException("File does not exist on the remote server, please contact the system administrator if should not be the case")
					Me.State = FileTransferBase.FileTransferState.Failed
					Return
				End If
				Me.TotalBytes = Me.serverFileInfo.Size
			End If
			If serverFileInfo IsNot Nothing Then
				Try
					' The remote read offset is the local stream's position, so retries and resumes
					' carry on after the bytes already written.
					Dim fileReadPos As Long = Me.LocalStream.Position
					Do
						Dim startTime As Date = System.DateTime.Now
						If Me.State = FileTransferBase.FileTransferState.Aborting Then
							Me.OnAborting()
							Return
						End If
						Dim nextChunkData As Byte() = Me.RemoteFileServer.DownloadFileChunk(Me.RemoteFileInfo, fileReadPos, CInt(Me.PacketSizeKB), 0)
						' A Nothing chunk marks the end of the file: leaving the Try skips the
						' pause handling, flushes the stream and reports Success.
						If nextChunkData Is Nothing Then Exit Try
						Me.LocalStream.Write(nextChunkData, 0, nextChunkData.Length)
						fileReadPos += nextChunkData.Length
						Me.UpdateTransferredBytes(nextChunkData.Length)
						Me.CheckPacketSize(startTime)
					Loop While Me.State <> FileTransferBase.FileTransferState.Pausing
					Me.OnPaused()
					Return
				Catch ex As Exception
					If RetryCount > Me.MaxRetryCount Then
						Me.TransferException = ex
						Me.State = FileTransferBase.FileTransferState.Failed
						Return
					Else
						Me.Download(RetryCount + 1)
						Return
					End If
				End Try
				Me.LocalStream.Flush()
			End If
			Me.State = FileTransferBase.FileTransferState.Success
		Catch outerEx As Exception
			Me.TransferException = outerEx
			Me.OnError()
		End Try
	End Sub
#End Region
End Class
End Namespace
