' Defines the exceptions raised for communication failures, and each passes its message, and the
' inner exception where one is given, straight to Exception. AuthFailureException instead builds
' its message from an authentication status through AuthenticateUserResult.GetMessage. It keeps
' that status in Reason, so a handler can branch on the status without parsing the text.
Namespace Communication.Exceptions
Public Class RemoteFileMissingException
    Inherits Exception
    Sub New(Message As String)
        MyBase.New(Message)

    End Sub

    Public Sub New(Message As String, InnerException As Exception)
        MyBase.New(Message, InnerException)

    End Sub
End Class

Public Class AuthErrorException
    Inherits Exception

    Sub New(Message As String, ex As Exception)
        MyBase.New(Message, ex)
    End Sub
End Class

Public Class AuthFailureException
    Inherits Exception

    Public Property Reason As Data.AuthenticateUserResult.AuthenticateUserStatusEnum

    Sub New(Reason As Data.AuthenticateUserResult.AuthenticateUserStatusEnum)
        MyBase.New(Expand.Data.AuthenticateUserResult.GetMessage(Reason))
        Me.Reason = Reason
    End Sub
End Class

Public Class ServerErrorException
    Inherits Exception

    Sub New(Message As String)
        MyBase.New(Message)
    End Sub
End Class
End Namespace
