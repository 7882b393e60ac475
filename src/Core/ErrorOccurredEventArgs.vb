Namespace Core
    ''' <summary>
    ''' An error with the method, file and line it was raised from (see Server.RaiseLogError).
    ''' </summary>
    Public Class ErrorOccurredEventArgs
        Inherits EventArgs

        Public Sub New(Message As String, Exception As Exception, MethodName As String, File As String, LineNumber As Integer)
            Me.Message = Message
            Me.Exception = Exception
            Me.MethodName = MethodName
            Me.File = File
            Me.LineNumber = LineNumber
        End Sub

        Public ReadOnly Property Message As String
        Public ReadOnly Property Exception As Exception
        Public ReadOnly Property MethodName As String
        Public ReadOnly Property File As String
        Public ReadOnly Property LineNumber As Integer
    End Class
End Namespace
