Imports System.Security.Cryptography
Imports System.Text
Imports Expand.Data.Objects

Namespace Security.Authentication
    ''' <summary>
    ''' Password hashing and checks. Passwords and auth tokens are stored as HashPassword(user's
    ''' GUID, secret), never as plain text.
    ''' </summary>
    Public Module AuthenticationModule

        ''' <summary>
        ''' Shortest password ValidatePasswordStrength accepts.
        ''' </summary>
        Public Const MinimumPasswordLength As Integer = 8

        ''' <summary>
        ''' Salted SHA-256 of the secret: the hash of the salt's 16 bytes followed by the secret's
        ''' UTF-8 bytes, as base64 (44 characters).
        ''' </summary>
        Public Function HashPassword(Salt As Guid, Secret As String) As String
            Dim fData = Salt.ToByteArray.Concat(Encoding.UTF8.GetBytes(If(Secret, String.Empty))).ToArray
            Using fSha = SHA256.Create()
                Return Convert.ToBase64String(fSha.ComputeHash(fData))
            End Using
        End Function

        ''' <summary>
        ''' True when the password hashes (with the user's GUID) to the user's stored PasswordHash.
        ''' A user without a stored hash has no valid password.
        ''' </summary>
        Public Function ValidateUserPassword(User As User, Password As String) As Boolean
            Return User.PasswordHash = HashPassword(User.GUID, Password)
        End Function

        ''' <summary>
        ''' Ok for a password of at least MinimumPasswordLength characters that is not the username
        ''' (compared without regard to case).
        ''' </summary>
        Public Function ValidatePasswordStrength(Username As String, Password As String) As PasswordStrengthResultEnum
            If Password Is Nothing OrElse Password.Length < MinimumPasswordLength Then Return PasswordStrengthResultEnum.TooShort
            If Username IsNot Nothing AndAlso String.Equals(Password.Trim, Username.Trim, StringComparison.OrdinalIgnoreCase) Then Return PasswordStrengthResultEnum.SameAsUsername
            Return PasswordStrengthResultEnum.Ok
        End Function

    End Module
End Namespace
