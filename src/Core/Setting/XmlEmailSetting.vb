Namespace Core.Setting
    ''' <summary>
    ''' The SMTP settings of one site, stored in the settings file as XmlServerSiteSetting.Email;
    ''' MemoryServerSiteSetting shares this same instance with its source.
    ''' </summary>
    Public Class XmlEmailSetting
        Implements IEmailSetting

        Public Property SmtpServerAddress As String Implements IEmailSetting.SmtpServerAddress
        Public Property SmtpPort As Integer Implements IEmailSetting.SmtpPort
        Public Property UseTLS As Boolean Implements IEmailSetting.UseTLS
        Public Property SmtpUsername As String Implements IEmailSetting.SmtpUsername
        Public Property SmtpPlainPassword As String Implements IEmailSetting.SmtpPlainPassword
        Public Property DefaultSenderEmailAddress As String Implements IEmailSetting.DefaultSenderEmailAddress
        Public Property UseDefaultSenderAlways As Boolean Implements IEmailSetting.UseDefaultSenderAlways

        ''' <summary>
        ''' SmtpHelper connects to SmtpServerAddress:SmtpPort and always authenticates, and with
        ''' UseDefaultSenderAlways it sends from DefaultSenderEmailAddress.
        ''' </summary>
        Public Function IsValid() As Boolean Implements IEmailSetting.IsValid
            ' SmtpPlainPassword and UseTLS are not checked, and DefaultSenderEmailAddress is
            ' needed only when UseDefaultSenderAlways is set. Example: server set, port 25,
            ' username set, UseDefaultSenderAlways False and no sender gives True.
            Return Not String.IsNullOrWhiteSpace(SmtpServerAddress) AndAlso SmtpPort > 0 AndAlso
                Not String.IsNullOrEmpty(SmtpUsername) AndAlso
                (Not UseDefaultSenderAlways OrElse Not String.IsNullOrWhiteSpace(DefaultSenderEmailAddress))
        End Function

        ''' <summary>
        ''' For error reports; the password is left out.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' A property that is Nothing shows as an empty part of the text.
            Return $"SMTP server: {SmtpServerAddress}:{SmtpPort}, TLS: {UseTLS}, user: {SmtpUsername}, default sender: {DefaultSenderEmailAddress}, always default sender: {UseDefaultSenderAlways}"
        End Function
    End Class
End Namespace
