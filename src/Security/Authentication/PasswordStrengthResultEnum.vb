Namespace Security.Authentication
    ''' <summary>
    ''' Outcome of AuthenticationModule.ValidatePasswordStrength. Ok is 0, so a result that was
    ''' never set (e.g. in a successful ResetPasswordResultInfo) reads as Ok.
    ''' </summary>
    Public Enum PasswordStrengthResultEnum
        Ok
        TooShort
        SameAsUsername
    End Enum
End Namespace
