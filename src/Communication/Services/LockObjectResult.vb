Namespace Communication.Services
    ''' <summary>
    ''' Outcome of a lock request; LockedOn is nullable, so a result can carry no lock time.
    ''' </summary>
    Public Class LockObjectResult

        Public Property ObjectNotFound As Boolean
        Public Property ErrorOccurred As Boolean
        Public Property IsLocked As Boolean
        Public Property LockedByUserId As Integer
        Public Property LockedOn As Date?
    End Class
End Namespace
