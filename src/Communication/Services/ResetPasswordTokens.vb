Imports Expand.Core.Setting
Imports Expand.Data
Imports Expand.Security.Authentication

Namespace Communication.Services

    ''' <summary>
    ''' Result of a password reset; PasswordStrengthResult is set only by the two-argument
    ''' constructor and otherwise keeps its enum default.
    ''' </summary>
    Public Class ResetPasswordResultInfo
        Public Property Result() As ResetPasswordResultEnum
        Public Property PasswordStrengthResult() As PasswordStrengthResultEnum

        ''' <summary>
        ''' Leaves both enum properties at their zero default values.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(Result As ResetPasswordResultEnum)
            Me.Result = Result
        End Sub

        Public Sub New(Result As ResetPasswordResultEnum, PasswordStrengthResult As PasswordStrengthResultEnum)
            Me.Result = Result
            Me.PasswordStrengthResult = PasswordStrengthResult
        End Sub
    End Class

    ''' <summary>
    ''' Result of sending an authentication token to a user; the one-argument constructor leaves
    ''' Message as Nothing.
    ''' </summary>
    Public Class SendUserAuthTokenResultInfo
        Public Property Result() As SendUserAuthTokenResultEnum
        Public Property Message() As String

        Public Sub New()

        End Sub

        Public Sub New(Result As SendUserAuthTokenResultEnum, Message As String)
            Me.Result = Result
            Me.Message = Message
        End Sub

        Public Sub New(Result As SendUserAuthTokenResultEnum)
            Me.Result = Result
        End Sub
    End Class
End Namespace
