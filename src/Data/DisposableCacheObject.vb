Namespace Data
    ''' <summary>
    ''' Holds one object that several users read through leases. Disposing the holder disposes the
    ''' object (when it is IDisposable) once the last lease taken before is returned.
    ''' </summary>
    Public Class DisposableCacheObject(Of T)
        Implements IDisposable

        Private ReadOnly fItem As T
        Private ReadOnly fLock As New Object
        Private fLeaseCount As Integer
        Private fDisposed As Boolean
        Private fItemDisposed As Boolean

        Public Sub New(item As T)
            fItem = item
        End Sub

        Friend ReadOnly Property Item As T
            Get
                Return fItem
            End Get
        End Property

        ''' <summary>
        ''' A lease on the object; dispose it when done.
        ''' </summary>
        Public Function ObtainLease() As CachedObjectLease(Of T)
            SyncLock fLock
                fLeaseCount += 1
            End SyncLock
            Return New CachedObjectLease(Of T)(Me)
        End Function

        Friend Sub ReleaseLease()
            SyncLock fLock
                fLeaseCount -= 1
                If fDisposed AndAlso fLeaseCount <= 0 Then DisposeItem()
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock fLock
                fDisposed = True
                If fLeaseCount <= 0 Then DisposeItem()
            End SyncLock
        End Sub

        Private Sub DisposeItem()
            If fItemDisposed Then Return
            fItemDisposed = True
            Dim disposable = TryCast(CObj(fItem), IDisposable)
            If disposable IsNot Nothing Then disposable.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' One use of a DisposableCacheObject's item; disposing it returns the lease.
    ''' </summary>
    Public Class CachedObjectLease(Of T)
        Implements IDisposable

        Private fOwner As DisposableCacheObject(Of T)
        Private ReadOnly fItem As T

        Friend Sub New(owner As DisposableCacheObject(Of T))
            fOwner = owner
            fItem = owner.Item
        End Sub

        Public ReadOnly Property Item As T
            Get
                Return fItem
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim owner = fOwner
            fOwner = Nothing
            If owner IsNot Nothing Then owner.ReleaseLease()
        End Sub
    End Class
End Namespace
