' Tracks one transfer between a local stream and a remote file server and reports its progress,
' while a subclass runs the actual loop. Start, Pause, Resume and Abort only set State to a
' requested value; the subclass loop polls State and answers through OnPaused, OnAborting or a
' final Success, Failed or Aborted. Each chunk the loop moves passes through
' UpdateTransferredBytes and CheckPacketSize, which keep the byte counters and resize the next
' chunk. Every notification goes through PerformThreadSafeAction.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Threading
Imports System.Threading.Tasks
Imports Expand.Communication.Exceptions
Imports Expand.Communication.Extensions
Imports Expand.Communication.Services
Imports Expand.Core
Imports Expand.Extensions
Imports Expand.Logging

Namespace Communication
Public MustInherit Class FileTransferBase
	Implements INotifyPropertyChanged

#Region "Constructor, Properties & Fields"
	Public Sub New(ByVal RemoteFileServer As IBmsClientIo, ByVal LocalStream As System.IO.Stream, ByVal RemoteFile As IFileInfo)
		MyBase.New
		Me.RemoteFileServer = RemoteFileServer
		Me.fLocalStream = LocalStream
		Me.fRemoteFileInfo = RemoteFile
	End Sub

	Public ReadOnly Property LocalStream As System.IO.Stream
		Get
			Return Me.fLocalStream
		End Get
	End Property
	Private fLocalStream As System.IO.Stream

	Public Property TransferKey As Guid
		Get
			Return Me.fTransferKey
		End Get
		Protected Set(value As Guid)
			Me.fTransferKey = value
		End Set
	End Property
	Protected fTransferKey As Guid

	Protected RemoteFileServer As IBmsClientIo
	''' <summary>
	''' The field initializer captures the context of the thread that constructs the object, so a
	''' transfer built on a UI thread raises its events there; built elsewhere this may be Nothing.
	''' </summary>
	Protected Context As SynchronizationContext = SynchronizationContext.Current

	''' <summary>
	''' Every set raises PropertyChanged for State and then StateChanged, even when the value is
	''' unchanged.
	''' </summary>
	Public Property State As FileTransferBase.FileTransferState
		Get
			Return Me.fState
		End Get
		Protected Set(value As FileTransferBase.FileTransferState)
			Me.fState = value
			Me.OnStateChanged()
		End Set
	End Property
	Private fState As FileTransferBase.FileTransferState = FileTransferBase.FileTransferState.Ready

	Public Sub Abort()
		' A paused transfer has no loop left to see the request, so it is answered here.
		Dim wasPaused As Boolean = Me.State = FileTransferBase.FileTransferState.Paused
		Me.State = FileTransferBase.FileTransferState.Aborting
		If wasPaused Then Me.OnAborting()
	End Sub
#Region "Progress Properties"
	''' <summary>
	''' Returns a fraction, not a percentage: 524,288 of 2,097,152 bytes gives 0.25. It stays 0
	''' until both counts are positive.
	''' </summary>
	Public ReadOnly Property PercentComplete As Double
		Get
			If (Me.TransferredBytes > 0 And Me.TotalBytes > 0) Then
				Return Me.TransferredBytes / Me.TotalBytes
			End If
			Return 0
		End Get
	End Property
	Public ReadOnly Property TransferredBytes As Long
		Get
			Return Threading.Interlocked.Read(Me.fTransferredBytes)
		End Get
	End Property
	Private fTransferredBytes As Long
	''' <summary>
	''' Called once per moved chunk; both totals are added atomically to match the Interlocked
	''' reads. Only SessionBytesSent is reset per Download or Upload call, so TransferredBytes keeps
	''' counting across pauses and retries.
	''' </summary>
	Protected Sub UpdateTransferredBytes(ByVal sentAmount As Long)
		Threading.Interlocked.Add(Me.fTransferredBytes, sentAmount)
		Threading.Interlocked.Add(Me.SessionBytesSent, sentAmount)
		Me.OnChanged("TransferredBytes")
		Me.OnTransferProgressChanged()
	End Sub

	Public Property TotalBytes As Long
		Get
			Return Me.fTotalBytes
		End Get
		Set(value As Long)
			Me.fTotalBytes = value
			Me.OnChanged("TotalBytes")
			Me.OnTransferProgressChanged()
		End Set
	End Property
	Private fTotalBytes As Long

	Protected SessionStart As Date
	Protected SessionBytesSent As Long
	Public ReadOnly Property SpeedBytesPerSecond As Double
		Get
			' Divides the bytes transferred since SessionStart by the seconds since then; each Download
			' or Upload call resets both. For example, 1,048,576 bytes over 4 s gives 262,144 B/s.
			If (Threading.Interlocked.Read(Me.SessionBytesSent) > 0 And DateAndTime.Now.Subtract(Me.SessionStart).TotalSeconds > 0) Then Return Threading.Interlocked.Read(Me.SessionBytesSent) / DateAndTime.Now.Subtract(Me.SessionStart).TotalSeconds
			Return 0
		End Get
	End Property
	''' <summary>
	''' The ToFileSizeDisplay extension formats the rounded rate; a rate of zero or less gives the
	''' fixed text instead.
	''' </summary>
	Public ReadOnly Property SpeedKBPerSecondDisplay As String
		Get
			Dim bytesPerSecond As Double = Me.SpeedBytesPerSecond
			If (bytesPerSecond > 0) Then Return CLng(bytesPerSecond).ToFileSizeDisplay() & "/s"
			Return "0KB/s"
		End Get
	End Property

#End Region
#Region "File Info"
	Public ReadOnly Property RemoteFileInfo As IFileInfo
		Get
			Return Me.fRemoteFileInfo
		End Get
	End Property
	Private fRemoteFileInfo As IFileInfo
#End Region
#End Region
#Region "Packet/Chunk Size & Time"
	Public Property PacketSizeKB As Long
		Get
			Return Threading.Interlocked.Read(Me.fPacketSizeKB)
		End Get
		Private Set(ByVal value As Long)
			Threading.Interlocked.Exchange(Me.fPacketSizeKB, value)
		End Set
	End Property
	Private fPacketSizeKB As Long = 4

	Public ReadOnly Property PacketSizeBytes As Long
		Get
			Return Me.PacketSizeKB * 1024
		End Get
	End Property

	Public MaxPacketSizeKB As Integer = 256
	Public MinPacketSizeKB As Integer = 12
	Public TransferTargetPacketTime As TimeSpan = TimeSpan.FromMilliseconds(500)
	Public TransferTargetPacketThreshold As TimeSpan = TimeSpan.FromMilliseconds(100)
	Public ReadOnly Property TransferTargetPacketTimeMinimum As TimeSpan
		Get
			Return Me.TransferTargetPacketTime.Subtract(Me.TransferTargetPacketThreshold)
		End Get
	End Property
	Public ReadOnly Property TransferTargetPacketTimeMaximum As TimeSpan
		Get
			Return Me.TransferTargetPacketTime.Add(Me.TransferTargetPacketThreshold)
		End Get
	End Property
	''' <summary>
	''' Outside the window TransferTargetPacketTime ± TransferTargetPacketThreshold (400–600 ms by
	''' default), this scales the chunk size inversely to the time taken. A 64 KB chunk taking 1,000
	''' ms gives ratio 2.0 and 32 KB. One taking 100 ms gives 320 KB, clamped to 256. A ratio of 0
	''' jumps to the maximum, and every result is clamped to MinPacketSizeKB..MaxPacketSizeKB.
	''' </summary>
	Protected Sub CheckPacketSize(ByVal SendTime As Date)
		Dim timeTaken As TimeSpan = DateAndTime.Now.Subtract(SendTime)
		If Not (timeTaken.CompareTo(Me.TransferTargetPacketTimeMinimum) >= 0 And timeTaken.CompareTo(Me.TransferTargetPacketTimeMaximum) <= 0) Then
			Dim speedRatio As Double = timeTaken.TotalMilliseconds / Me.TransferTargetPacketTime.TotalMilliseconds
			Dim newPacketKB As Integer
			If speedRatio > 0 Then
				newPacketKB = Convert.ToInt32(Me.PacketSizeKB / speedRatio)
			Else
				newPacketKB = Me.MaxPacketSizeKB
			End If
			If newPacketKB > Me.MaxPacketSizeKB Then newPacketKB = Me.MaxPacketSizeKB
			If newPacketKB < Me.MinPacketSizeKB Then newPacketKB = Me.MinPacketSizeKB
			Me.PacketSizeKB = newPacketKB
		End If
	End Sub
#End Region
#Region "Enumeration"
	''' <summary>
	''' The -ing values are requests that the control methods set and the transfer loop waits for.
	''' Paused, Success, Aborted and Failed are the states the loop leaves behind.
	''' </summary>
	Public Enum FileTransferState
		Ready
		InProgress
		Paused
		Pausing
		Success
		Aborted
		Aborting
		Failed
	End Enum
#End Region
#Region "Task & Transfer/Processing"
	Public MustOverride Function GetTitle() As String
	Public MustOverride Function GetDescription() As String
	''' <summary>
	''' Runs when the loop sees Aborting, or from Abort for a paused transfer; both subclasses here
	''' finish it with OnAborted.
	''' </summary>
	Protected MustOverride Sub OnAborting()
	''' <summary>
	''' Resume chains onto this task, so a new loop never starts before the old one has returned.
	''' </summary>
	Protected TransferTask As Task

#End Region
#Region "Exceptions"
	Public Event FaultOccurred As EventHandler
	Public Property TransferException As Exception
		Get
			Return Me.fTransferException
		End Get
		Protected Set(value As Exception)
			Me.fTransferException = value
		End Set
	End Property

	Private fTransferException As Exception

#End Region
#Region "Events"
#Region "Status/State Change Events"
	Public Event StateChanged As EventHandler
	Private Sub OnStateChanged()
		Me.OnChanged("State")
		Me.PerformThreadSafeAction(AddressOf Me.RaiseStateChanged, Nothing)
	End Sub
	Private Sub RaiseStateChanged()
		RaiseEvent StateChanged(Me, New EventArgs())
	End Sub
	Protected Overridable Sub OnAborted()
		Me.State = FileTransferBase.FileTransferState.Aborted
	End Sub
	Protected Sub OnError()
		Me.State = FileTransferBase.FileTransferState.Failed
	End Sub
#End Region
#Region "Transfer Control Events"
	Public Overridable Sub Start()
		Me.State = FileTransferBase.FileTransferState.InProgress
	End Sub
	Public Overridable Sub Pause()
		Me.State = FileTransferBase.FileTransferState.Pausing
	End Sub
	Public Overridable Sub [Resume]()
		Me.State = FileTransferBase.FileTransferState.InProgress
	End Sub
	''' <summary>
	''' Moves to Paused only while the request is still pending, so a Resume or Abort that arrived
	''' before the loop stopped is not overwritten.
	''' </summary>
	Protected Sub OnPaused()
		If Me.State = FileTransferBase.FileTransferState.Pausing Then Me.State = FileTransferBase.FileTransferState.Paused
	End Sub
#End Region
#Region "Progress Events"
	Public Event TransferProgressed As EventHandler
	Private Sub OnTransferProgressChanged()
		Me.OnChanged("PercentComplete")
		Me.OnChanged("SpeedBytesPerSecond")
		Me.PerformThreadSafeAction(AddressOf Me.RaiseTransferProgressed, Nothing)
	End Sub
	Private Sub RaiseTransferProgressed()
		RaiseEvent TransferProgressed(Me, New EventArgs())
	End Sub
#End Region
#End Region
#Region "Update Properties"
	''' <summary>
	''' With a context, Post queues the callback to run later on that context's thread, so handlers
	''' may see newer values than existed when it was queued. Without a context, it runs
	''' synchronously on the caller's thread. Parameterless subs such as RaiseStateChanged are
	''' passed by relaxed delegate conversion and ignore the state.
	''' </summary>
	Protected Sub PerformThreadSafeAction(ByVal theAction As Threading.SendOrPostCallback, ByVal actionState As Object)
		If Me.Context IsNot Nothing Then
			Me.Context.Post(theAction, actionState)
			Return
		End If
		If actionState IsNot Nothing Then
			theAction.DynamicInvoke(New Object() {actionState})
			Return
		End If
		theAction.DynamicInvoke(New Object() {Nothing})
	End Sub
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Private Sub OnChanged(ByVal propertyName As String)
		Me.PerformThreadSafeAction(Sub(prop As Object)
									   RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(CStr(prop)))
								   End Sub, propertyName)
	End Sub
#End Region
End Class
End Namespace
