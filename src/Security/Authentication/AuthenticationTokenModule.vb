Imports Expand.Data.Objects
Imports Expand.Data
Imports Expand.Communication
Imports Expand.Extensions
Imports DevExpress.Xpo
Namespace Security.Authentication
Public Module AuthenticationTokenModule

    <System.Runtime.CompilerServices.Extension>
    Public Function SendUserAuthToken(User As User) As Services.SendUserAuthTokenResultInfo
        If User Is Nothing Then Return New Services.SendUserAuthTokenResultInfo(Services.SendUserAuthTokenResultEnum.FailedUsernameInvalid)

        Dim fSession As UnitOfWork = Nothing
        ' A user with ISession set is reloaded into a separate unit of work for saving the token,
        ' and that unit of work is disposed right after the save.
        If User.ISession IsNot Nothing Then
            fSession = User.ISession.CreateSession().This
        Else
            fSession = User.Session
        End If
        Dim fUser As User = User.FromSession(fSession)

        Dim fNewToken As String
        Using fRng As New System.Security.Cryptography.RNGCryptoServiceProvider
            Dim fBytes(3) As Byte
            fRng.GetBytes(fBytes)
            ' A random 32-bit value modulo 88888888 lies between 0 and 88888887, so the token runs
            ' from 11111111 to 99999998 and always has eight digits. For example, 100000000 gives
            ' 11111112, and the token is 22222223.
            fNewToken = (11111111 + CInt(BitConverter.ToUInt32(fBytes, 0) Mod 88888888UI)).ToString
        End Using
        ' Only a hash salted with the user's GUID is stored. ValidateToken hashes the entered
        ' token the same way to compare.
        fUser.TokenHash = HashPassword(fUser.GUID, fNewToken)
        fUser.TokenCreatedOn = Now
        fUser.Save(True, False, False)
        If User.ISession IsNot Nothing Then fSession.Dispose()

        If Not String.IsNullOrWhiteSpace(User.Mobile) Then

            ' Accepts a number that is 10 characters long once spaces are removed. It also accepts
            ' a number starting with "+" that is 12 characters once spaces and brackets are
            ' removed; for example, "+61 (4) 1234 5678" becomes "+61412345678".
            If User.Mobile.Replace(" ", "").Length = 10 OrElse (User.Mobile.StartsWith("+") AndAlso User.Mobile.Replace(" ", "").Replace("(", "").Replace(")", "").Length = 12) Then

                Dim fMessage = $"BMS Auth Token is {fNewToken}, this is valid for 15 minutes"
                ' The display copy shows only the last four of the eight digits.
                Dim fDisplayMessage = $"BMS Auth token is ****{fNewToken.Substring(4, 4)}, this is valid for 15 minutes"

                Dim fStatus = SMS.SMSClient.SendSMS(User.Session, User.Mobile, fMessage, fDisplayMessage)
                Select Case fStatus
                    ' Failed, undelivered and invalid-number results fall through to the email
                    ' attempt below, as does any status not listed here.
                    Case SMS.SMSStatusEnum.Failed, SMS.SMSStatusEnum.UnDelivered, SMS.SMSStatusEnum.InvalidMobileNumber
                    Case SMS.SMSStatusEnum.Accepted
                        Return New Services.SendUserAuthTokenResultInfo(Services.SendUserAuthTokenResultEnum.SuccessViaSMS, User.Mobile)
                End Select
            End If
        End If

        ' Email needs both an address and site settings. Without them, the failure result below is
        ' returned, even though the new token has already been saved.
        If Not String.IsNullOrWhiteSpace(User.EmailAddress) AndAlso
            DataModule.GetSiteSetting IsNot Nothing Then

            Dim fEmailMessage As New EmailMessage
            fEmailMessage.From = New EmailAddress(DataModule.GetSiteSetting.Email.DefaultSenderEmailAddress)
            fEmailMessage.To.Add(New EmailAddress(User.Fullname, User.EmailAddress))
            fEmailMessage.Subject = $"BMS Auth Token is {fNewToken}, this is valid for 15 minutes"
            fEmailMessage.Body = "This Auth Token is only valid for 15 minutes and is used for 2 factor authentication with BMS."
            fEmailMessage.Priority = Net.Mail.MailPriority.High
            fEmailMessage.UserId = fUser.ID
            SmtpHelper.SendEmail(DataModule.GetSiteSetting.Email, fEmailMessage, False)
            Return New Services.SendUserAuthTokenResultInfo(Services.SendUserAuthTokenResultEnum.SuccessViaEmail, User.EmailAddress)
        End If

        Return New Services.SendUserAuthTokenResultInfo(Services.SendUserAuthTokenResultEnum.FailedNoMobileEmailNotSupported)

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ValidateToken(User As User, Token As String) As ValidateTokenResultEnum
        Dim fSession As UnitOfWork = Nothing
        If User.ISession IsNot Nothing Then
            fSession = User.ISession.CreateSession().This
        Else
            fSession = User.Session
        End If
        Dim fUser As User = User.FromSession(fSession)
        If User.ISession IsNot Nothing Then fSession.Dispose()

        If Now.Subtract(fUser.TokenCreatedOn).TotalMinutes > 15 Then Return ValidateTokenResultEnum.ExpiredToken

        If fUser.TokenHash = HashPassword(fUser.GUID, Token) Then
            Return ValidateTokenResultEnum.Success
        Else
            Return ValidateTokenResultEnum.InvalidToken
        End If

    End Function

    Public Enum ValidateTokenResultEnum
        InvalidToken
        ExpiredToken
        Success
    End Enum

End Module
End Namespace
