Namespace Core.Setting
    ''' <summary>
    ''' The SMTP server SmtpHelper sends a site's mail through.
    ''' </summary>
    Public Interface IEmailSetting
        ReadOnly Property SmtpServerAddress As String
        ReadOnly Property SmtpPort As Integer
        ReadOnly Property UseTLS As Boolean
        ReadOnly Property SmtpUsername As String
        ReadOnly Property SmtpPlainPassword As String
        ReadOnly Property DefaultSenderEmailAddress As String
        ReadOnly Property UseDefaultSenderAlways As Boolean
        Function IsValid() As Boolean
    End Interface
End Namespace
