' Sends an EmailMessage, taking an optional RetryCount defaulting to 0 and returning a Boolean.
Imports Expand.Data
Imports Expand.Data.Objects
Imports System.Net.Mail

Namespace Communication
    Public Interface IMailer
        Function SendEmail(Email As EmailMessage, Optional RetryCount As Integer = 0) As Boolean

    End Interface
End Namespace
