Imports System.Runtime.Serialization

Namespace Data
    ''' <summary>
    ''' The outcome of signing a client in or out (AuthHelper).
    ''' </summary>
    <DataContract>
    Public Class AuthenticateUserResult

        ''' <summary>
        ''' 0 is success. The number travels in the sub-code of an authentication fault.
        ''' </summary>
        Public Enum AuthenticateUserStatusEnum
            ''' <summary>
            ''' Renumbering a member changes the meaning of a number already sent in a fault
            ''' sub-code.
            ''' </summary>
            Success = 0
            InvalidToken = 1
            ExpandIdentityNotValid = 2
            ''' <summary>
            ''' AuthHelper gives this both for an unknown username and for a wrong password, so the
            ''' two cannot be told apart.
            ''' </summary>
            AuthFailure = 3
            UserInactive = 4
            ''' <summary>
            ''' AuthHelper checks the computer in this order: NotRegistered, then HardwareDenied,
            ''' then HardwareNotAuthorised. A computer that is denied and not authorised therefore
            ''' reports HardwareDenied.
            ''' </summary>
            NotRegistered = 5
            HardwareNotAuthorised = 6
            HardwareDenied = 7
        End Enum

        ''' <summary>
        ''' With this constructor Result stays 0, which is Success.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(result As AuthenticateUserStatusEnum)
            Me.Result = result
        End Sub

        ''' <summary>
        ''' Only the status is a data member; the message text is not sent but comes from
        ''' GetMessage.
        ''' </summary>
        <DataMember>
        Public Property Result As AuthenticateUserStatusEnum

        Public Shared Function GetMessage(status As AuthenticateUserStatusEnum) As String
            Select Case status
                Case AuthenticateUserStatusEnum.Success
                    Return "Authenticated"
                Case AuthenticateUserStatusEnum.InvalidToken
                    Return "The connection identity is not valid"
                Case AuthenticateUserStatusEnum.ExpandIdentityNotValid
                    Return "The Expand identity is not valid"
                Case AuthenticateUserStatusEnum.AuthFailure
                    Return "Invalid username or password"
                Case AuthenticateUserStatusEnum.UserInactive
                    Return "The user account is inactive"
                Case AuthenticateUserStatusEnum.NotRegistered
                    Return "This computer is not registered"
                Case AuthenticateUserStatusEnum.HardwareNotAuthorised
                    Return "This computer is registered but not yet authorised"
                Case AuthenticateUserStatusEnum.HardwareDenied
                    Return "This computer has been denied access"
                ' A number outside the enum gives its value in the text; for example, 9 cast to
                ' the enum gives "Authentication failed (9)".
                Case Else
                    Return "Authentication failed (" & CInt(status).ToString() & ")"
            End Select
        End Function

    End Class
End Namespace
