' Pools WCF client channels so that service calls reuse open connections instead of creating one
' per call. ClientPool keeps idle channels in a FIFO queue guarded by one lock. Take hands out a
' queued channel or creates and opens a new one, retrying and reconfiguring the factory when that
' fails. Return queues the channel again or closes it. Lease wraps one Take/Return pair in
' IDisposable for use in a Using block, and ClientHolder stamps each queued channel with its
' return time so that a timer can ping channels that sit idle.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports Expand.Extensions.CommunicationExtensionModule
Imports Expand.Extensions.ExceptionExtensionModule
Imports System.ServiceModel.Security
Imports eXpand.ExpandObjects
Imports Expand.Communication.Exceptions
Imports Expand.Data
Imports System.Timers

Namespace Communication.Services
''' <summary>
''' Holds one pooled channel for the length of a Using block. The channel is taken in the
''' constructor and given back in Dispose.
''' </summary>
Public Class Lease(Of T As {Class, IBaseService, IDisposable})
    Implements IDisposable

    Dim _Id As Guid
    ReadOnly Property Id As Guid
        Get
            Return _Id
        End Get
    End Property
    Sub New(ByVal Pool As ClientPool(Of T))
        Me._Id = Guid.NewGuid
        Call xInfo(String.Format("{0} Channel Lease created", Me.Id.ToString), ".ctor")
        Me.fPool = Pool
        ' The factory is captured now so that Dispose can tell whether the pool's factory object
        ' has been replaced since this channel was taken.
        Me.fChannelFactory = Pool.ChannelFactory
        Me.Item = Me.fPool.Take
    End Sub
    Public Item As T
    Dim fPool As ClientPool(Of T)
    Dim fChannelFactory As ICommunicationObject
    Public ReadOnly Property ItemCommObj As ICommunicationObject
        Get
            Return Me.Item.ToCommObj
        End Get
    End Property
    Dim scope As OperationContextScope


    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    ' The channel goes back to the pool only if the pool still uses the same
                    ' factory object and the channel passes IsValidItem. Otherwise it is closed or
                    ' aborted, so channels from a replaced factory or in a bad state are kept out
                    ' of the queue.
                    If Me.fChannelFactory Is fPool?.ChannelFactory AndAlso Me.ItemCommObj.IsValidItem Then
                        fPool.Return(Me.Item)
                    Else
                        Me.ItemCommObj.CloseOrAbort()
                    End If
                    If scope IsNot Nothing Then scope.Dispose()
                    Me.Item = Nothing
                    Me.fPool = Nothing
                    Me.scope = Nothing
                    Me.fChannelFactory = Nothing
                Catch ex As Exception


                End Try

            End If
        End If
        ' Set even when cleanup threw, so a second Dispose does not try to hand back the same
        ' channel again.
        Me.disposedValue = True
        Call xInfo(String.Format("{0} Channel Lease disposed", Me.Id.ToString), "Dispose")
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
''' <summary>
''' Queue entry that pairs a channel with the time it entered the queue. Return makes a new holder
''' each time, so IdleSeconds counts from the last return.
''' </summary>
Public Class ClientHolder(Of T As {Class, IBaseService})
    Implements IDisposable

    Sub New(ByVal item As T)
        Me.fItem = item
        Me.fLastActivity = DateTime.Now
    End Sub

    Dim fLastActivity As DateTime
    ReadOnly Property LastActivity As DateTime
        Get
            Return fLastActivity
        End Get
    End Property

    ReadOnly Property IdleMinutes As Double
        Get
            Return DateTime.Now.Subtract(Me.LastActivity).TotalMinutes
        End Get
    End Property
    ReadOnly Property IdleSeconds As Double
        Get
            Return DateTime.Now.Subtract(Me.LastActivity).TotalSeconds
        End Get
    End Property

    Dim fItem As T
    ReadOnly Property Item As T
        Get
            Return Me.fItem
        End Get
    End Property
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only drops the reference; the channel itself is not closed here.
                Me.fItem = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
''' <summary>
''' MaxItems limits how many idle channels stay queued, not how many can be out at once, because
''' Take creates a new channel whenever the queue is empty.
''' </summary>
Public Class ClientPool(Of T As {Class, IBaseService, IDisposable})
    Dim AvailableItems As New Queue(Of ClientHolder(Of T))
    ReadOnly ItemLock As New Object()
    Private fRemoteServer As RemoteObjectBase(Of T)
    Private MaxItems As Integer
    Dim tmrPinger As Timers.Timer
    Public OpenedCount As Integer
    Public ClosedCount As Integer
    Public FaultedCount As Integer
    Public ChannelIds As Hashtable
    Dim ItemCreation As DateTime
    Sub New(ByVal maxCount As Integer, ByVal RemoteServer As RemoteObjectBase(Of T))
        Me.MaxItems = maxCount
        Me.fRemoteServer = RemoteServer
        Me.ChannelIds = New Hashtable()
        ' Every two minutes the pinger keeps long-idle queued channels in use.
        tmrPinger = New Timers.Timer(TimeSpan.FromMinutes(2).TotalMilliseconds)
        AddHandler tmrPinger.Elapsed, AddressOf tmrPinger_Elapsed
        tmrPinger.Start()

    End Sub

    ''' <summary>
    ''' Works from the head of the queue, where the oldest returned channel sits. Each channel idle
    ''' for 90 seconds or more is taken, pinged and returned, which moves it to the tail with a
    ''' fresh time. The loop stops at the first channel idle under 90 seconds or when the queue
    ''' empties. A channel whose Ping throws is not returned.
    ''' </summary>
    Private Sub tmrPinger_Elapsed(sender As Object, e As EventArgs)
        Do While Me.AvailableItems.Count <> 0
            SyncLock Me.ItemLock
                ' The count and the head are checked together under the lock because another
                ' thread may dequeue between the outer test and here. The lock is released before
                ' Take, which takes it again.
                If Me.AvailableItems.Count = 0 OrElse Me.AvailableItems.Peek.IdleSeconds < 90 Then Exit Do
            End SyncLock
            Try
                Dim channel As T = Me.Take
                channel.Ping()
                Me.Return(channel)
            Catch ex As Exception

            End Try
        Loop
    End Sub

    Public ReadOnly Property ChannelFactory As ChannelFactory(Of T)
        Get
            Return fRemoteServer.ChannelFactory
        End Get
    End Property

    Public Function Id(ByVal item As T) As String
        Return Me.Id(item.ToCommObj)
    End Function

    ''' <summary>
    ''' Gives a display id for log lines, or placeholder text when the object is Nothing or has no
    ''' entry in ChannelIds.
    ''' </summary>
    Public Function Id(ByVal item As ICommunicationObject) As String
        If item Is Nothing Then
            Return "{item null}"
        ElseIf Me.ChannelIds.Contains(item) Then
            Return Me.ChannelIds.Item(item).ToString
        Else
            Return "{not found}"
        End If
    End Function

    Public Function Take() As T

        ' Retry budget: the first time CurrentRetry exceeds MaxRetries, the factory is
        ' reconfigured and the counter reset. The second time, the method throws with the last
        ' recorded exception as the inner exception.
        Dim MaxRetries As Integer = 1
        Dim CurrentRetry As Integer = 0
        Dim TriedConfig As Boolean = False

        Dim ex As Exception = Nothing
        Dim item As T
        Do
            'We haven't got a valid item. Let's grab one.
            Call xInfo(String.Format("Obtaining a valid channel current available {0}", Me.AvailableItems.Count), "Take")
            ' Timeouts add 1 per failure, so the counter goes 1, 2, reconfigure, 1, 2, throw, for
            ' four attempts in all. An endpoint failure adds 10, so the first one reconfigures and
            ' a second one throws.
            If CurrentRetry > MaxRetries Then
                If Not TriedConfig Then
                    TriedConfig = True
                    CurrentRetry = 0
                    Me.fRemoteServer.ConfigureFactory()
                Else
                    'We have retried enough times and reconfigured. Let's throw the exception.
                    Throw New System.Exception("Could not obtain a valid channel to communicate with: " & ex.Message, ex)
                End If
            End If

            Try
                'Make sure that we aren't going to have an invalid factory
                If Not Me.ChannelFactory.IsValidItem Then
                    Call xInfo(String.Format("Factory is not ready, current state: {0}", Me.ChannelFactory?.State.ToString), "Take")
                    Me.fRemoteServer.ConfigureFactory()
                End If

                Call xInfo("Locking Available Items", "Take")
                Dim lockRequested As Date = DateTime.Now
                SyncLock Me.ItemLock
                    Call xInfo(String.Format("Locking Available Items Succeeded - {0}ms", DateTime.Now.Subtract(lockRequested).TotalMilliseconds), "Take")

                    ' An empty queue means a new channel from the factory, with no upper bound on
                    ' how many are created this way.
                    If Me.AvailableItems.Count = 0 Then
                        Call xInfo("No Channels", "Take")
                        item = Me.ChannelFactory.CreateChannel
                        Call xInfo(String.Format("{0} Channel Created", Me.Id(item)), "Take")
                    Else
                        'We have a channel available
                        Try
                            item = Me.AvailableItems.Dequeue?.Item

                        Catch ex2 As Exception


                        End Try
                        'Verify that it is valid for use.
                        If Not item.ToCommObj.IsValidItem Then
                            item.ToCommObj.CloseOrAbort()
                            item = Nothing
                        End If
                        'It's not valid anymore, loop again.
                        If item Is Nothing Then Continue Do
                        Call xInfo(String.Format("{0} Channel taken from pool", Me.Id(item)), "Take")
                    End If
                End SyncLock

                ' Opening happens outside the lock, so a slow Open does not block other threads
                ' that are taking or returning channels.
                If item IsNot Nothing AndAlso item.ToCommObj.State = CommunicationState.Created Then
                    Call xInfo(String.Format("{0} Channel in created state", Me.Id(item)), "Take")
                    Call xInfo(String.Format("{0} Opening Channel", Me.Id(item)), "Take")
                    item.ToCommObj.Open()
                    Call xInfo(String.Format("{0} Channel Opened", Me.Id(item)), "Take")
                End If
            Catch protoEx As ProtocolException
                'Found an active firewall.
                Call xError(String.Format("{0} Channel protocol exception {1}", Me.Id(item), protoEx.Message), "Take")
                ' Protocol errors are not retried; the exception goes straight to the caller.
                ex = protoEx
                Throw protoEx
            Catch epEx As EndpointNotFoundException
                'This is usually thrown with a tcp error because the port isn't open to the service.
                Call xError(String.Format("{0} Channel endpoint not found {1}", Me.Id(item), epEx.Message), "Take")
                ' An unreachable endpoint adds 10, so the next pass goes straight to reconfiguring
                ' or throwing instead of retrying the same address.
                ex = New System.Exception(String.Format("Could not find BMS server listening at {0}", ChannelFactory.Endpoint.ListenUri.GetLeftPart(UriPartial.Authority)), epEx)
                CurrentRetry += 10
            Catch secEx As MessageSecurityException
                ' specific handling for security authentication failure; 
                Call xError(String.Format("Channel security exception {0}", secEx.Message), "Take")
                ' Authentication faults from the server become specific exceptions and leave at
                ' once, with the fault's SubCode name carrying the detail. Other security failures
                ' count as one retry.
                If secEx.InnerException IsNot Nothing AndAlso TypeOf secEx.InnerException Is FaultException Then
                    Dim fex As FaultException = DirectCast(secEx.InnerException, FaultException)
                    If fex.Code.Name = "AuthFailure" Then
                        Throw New AuthFailureException(CType(fex.Code.SubCode.Name, AuthenticateUserResult.AuthenticateUserStatusEnum))
                    ElseIf fex.Code.Name = "AuthError" Then
                        Throw New AuthErrorException(fex.Message, New ServerErrorException(fex.Code.SubCode.Name))
                    End If
                End If
                ex = secEx
                CurrentRetry += 1
            Catch soex As Net.Sockets.SocketException
                Call xError(String.Format("Socket exception {0}", soex.Message), "Take")
                ' specific handling for socket exception 
                CurrentRetry += 1
                ' Socket errors get one quiet retry. The second one pushes the counter past the
                ' limit and records the exception, so the sequence is two failures, reconfigure,
                ' two more failures, then throw.
                If CurrentRetry = 2 Then
                    CurrentRetry += 10
                    ex = soex
                End If

            Catch tmout As TimeoutException
                Call xError(String.Format("Channel timeout exception {0}", tmout.Message), "Take")
                ' specific handling for timeout exception;                 
                ex = tmout
                CurrentRetry += 1
            Catch otherEx As Exception
                Call xError(String.Format("Channel exception {0}", otherEx.Message), "Take")
                ex = otherEx
                CurrentRetry += 1
            End Try
        Loop Until item.ToCommObj IsNot Nothing AndAlso item.ToCommObj.State = CommunicationState.Opened
        Call xInfo("Returning valid channel", "Take")
        Return item
    End Function

    ''' <summary>
    ''' Queues the channel only while UsePool is on, the channel passes IsValidItem and fewer than
    ''' MaxItems channels are queued. Otherwise the channel is closed or aborted and disposed.
    ''' Returns True when the channel was queued. For example, with MaxItems 3 and three channels
    ''' queued, a fourth return closes that channel.
    ''' </summary>
    Public Function [Return](ByVal item As T) As Boolean
        Dim commObj As ICommunicationObject = item.ToCommObj
        SyncLock Me.ItemLock
            If Me.UsePool AndAlso commObj.IsValidItem AndAlso Me.AvailableItems.Count < Me.MaxItems Then
                Me.AvailableItems.Enqueue(New ClientHolder(Of T)(item))
                Call xInfo(String.Format("{0} Channel Returned", Me.Id(commObj)), "Return")
                Return True
            Else
                Call xInfo(String.Format("{0} Channel Disposed", Me.Id(commObj)), "Return")
                Try
                    commObj.CloseOrAbort
                    DirectCast(commObj, IDisposable).Dispose()
                Catch ex As Exception

                End Try
                Return False
            End If
        End SyncLock
    End Function


    ''' <summary>
    ''' Closes every queued channel under the lock. Channels currently leased out are untouched and
    ''' may still be queued by a later Return.
    ''' </summary>
    Public Sub Clear()

        Call xInfo("Channels to be cleared", "Clear")
        SyncLock Me.ItemLock
            Do While Me.AvailableItems.Count <> 0
                Using AvailItem As ClientHolder(Of T) = Me.AvailableItems.Dequeue
                    Try
                        AvailItem.Item.ToCommObj.CloseOrAbort(True)
                    Catch ex As Exception

                    End Try
                End Using
            Loop
        End SyncLock
        Call xInfo("Channels cleared", "Clear")
    End Sub

    ''' <summary>
    ''' When False, Return closes every channel instead of queueing it, so each Take creates a new
    ''' channel.
    ''' </summary>
    Public UsePool As Boolean = True

End Class
End Namespace
