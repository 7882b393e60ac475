' Uploads a local file or stream to the remote server in chunks, normally on a background task.
' Upload opens a server-side transfer key once and sends each chunk with its offset under that
' key. After the last read, UploadFileEnd receives a hash of the local stream and returns the
' stored file name. Pause and abort requests are checked between chunks, and aborting cancels the
' server-side transfer.
Imports System.IO
Imports System.ServiceModel
Imports System.Threading.Tasks
Imports Expand.Communication.Services
Imports Expand.Core
Imports Expand.Extensions

Namespace Communication
Public Class FileTransferUpload
	Inherits FileTransferBase

#Region "Constructors"
	Public Sub New(ByVal RemoteFileServer As IBmsClientIo, ByVal LocalFilePath As String, ByVal RemoteFileInfo As IFileInfo)
		MyBase.New(RemoteFileServer, New FileStream(LocalFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), RemoteFileInfo)
	End Sub
	Public Sub New(ByVal RemoteFileServer As IBmsClientIo, ByVal LocalStream As System.IO.Stream, ByVal RemoteFileInfo As IFileInfo)
		MyBase.New(RemoteFileServer, LocalStream, RemoteFileInfo)
	End Sub
#End Region
#Region "Task/Transfer/Processing"
	Public Overrides Function GetTitle() As String
		Return "Uploading file..."
	End Function
	Public Overrides Function GetDescription() As String
		Return $"Uploading {Path.GetFileName(RemoteFileInfo.GetRelativePath())} to {RemoteFileInfo.GetTitle()}"
	End Function
	Public Overrides Sub [Resume]()
		MyBase.Resume()
		' A loop that has not yet seen the pause carries on by itself. A new one starts only after
		' the previous one has stopped, and only if the transfer has not ended or paused since; it
		' then also answers a pause or abort requested meanwhile.
		TransferTask = If(TransferTask, Task.CompletedTask).ContinueWith(Sub(previous)
																			 If State = FileTransferState.InProgress OrElse State = FileTransferState.Pausing OrElse State = FileTransferState.Aborting Then Upload()
																		 End Sub)
	End Sub

	Public Overrides Sub Start()
		MyBase.Start()
		LocalStream.Position = 0L
		TotalBytes = LocalStream.Length
		TransferTask = New Task(AddressOf Upload)
		TransferTask.Start()
	End Sub
	''' <summary>
	''' Does the same reset as Start, but runs Upload on the caller's thread and leaves State
	''' unchanged.
	''' </summary>
	Public Sub PerformUpload()
		LocalStream.Position = 0
		TotalBytes = LocalStream.Length
		Upload()
	End Sub
	Protected Overrides Sub OnAborting()
		' Without a key the server has nothing to cancel. Any error from the cancel call is
		' ignored, so the transfer still reaches Aborted.
		If TransferKey <> Guid.Empty Then
			Try
				RemoteFileServer.UploadFileCancel(TransferKey, 0)
			Catch ex As Exception
			End Try
		End If
		Me.OnAborted()
	End Sub

	Private Sub Upload()
		Try
			SessionStart = DateAndTime.Now
			Threading.Interlocked.Exchange(SessionBytesSent, 0)

			' The key survives pauses, so a resumed upload keeps sending into the same server-side
			' transfer.
			If TransferKey = Guid.Empty Then
				TransferKey = RemoteFileServer.UploadFileBegin(0)
			End If

			' The buffer is 512 KB, twice the default MaxPacketSizeKB, so a read of PacketSizeKB *
			' 1024 bytes fits while that maximum stays at or below 512.
			Const maxArraySize As Integer = 1024 * 512
			Dim bytes(0 To maxArraySize - 1) As Byte
			Dim bytesRead As Integer = 0

			Do
				If State = FileTransferState.Pausing Then
					OnPaused()
					Return
				End If

				If LocalStream.Length = 0 Then
					TransferException = New InvalidOperationException("File size is 0kb, this file can not be uploaded, please check your file is saved and contains data before trying again")
					OnError()
					Return
				End If

				Dim fileReadPos As Long = LocalStream.Position
				bytesRead = LocalStream.Read(bytes, 0, CInt(PacketSizeKB * 1024))
				If bytesRead > 0 Then
					Dim startTime As Date = Now

					If State = FileTransferState.Aborting Then
						OnAborting()
						Return
					End If

					Dim updated As Boolean
					' A read shorter than the full buffer is copied into an array of exact length,
					' so unread buffer bytes are never sent; a 12 KB read sends a 12,288-byte
					' array.
					If bytesRead <> bytes.Length Then
						Dim nextChunkData(0 To bytesRead - 1) As Byte
						Array.Copy(bytes, nextChunkData, bytesRead)
						updated = RemoteFileServer.UploadFileChunk(fTransferKey, fileReadPos, nextChunkData, 0)
					Else
						updated = RemoteFileServer.UploadFileChunk(fTransferKey, fileReadPos, bytes, 0)
					End If

					CheckPacketSize(startTime)
					' A chunk the server reports as not updated still advances the stream, but it
					' is left out of TransferredBytes.
					If updated Then UpdateTransferredBytes(bytesRead)
				End If
			Loop While bytesRead <> 0

			Dim uploadEndResult As FileUploadEndResult = RemoteFileServer.UploadFileEnd(TransferKey, RemoteFileInfo, LocalStream.ToMD5Hash, 0)

			If uploadEndResult.Successful Then
				RemoteFileInfo.RemoteFileName = uploadEndResult.FinalFilename
				State = FileTransferState.Success
			Else
				State = FileTransferState.Failed
				TransferException = New Exception(uploadEndResult.ErrorMessage)
				OnError()
			End If

		Catch ex As Exception
			TransferException = ex
			OnError()
		End Try

	End Sub
#End Region
End Class
End Namespace
