' Pairs email settings with the message they apply to, both fixed at construction and read-only
' afterwards.
Imports Expand.Core.Setting

Namespace Communication
Public Class SmtpEmailTask

    Public ReadOnly Property Settings As IEmailSetting
    Public ReadOnly Property Message As EmailMessage
    Public Sub New(ByVal Settings As IEmailSetting, ByVal Message As EmailMessage)
        Me.Settings = Settings
        Me.Message = Message
    End Sub
End Class
End Namespace
