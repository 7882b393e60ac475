Imports DevExpress.Xpo
Imports Expand.Communication
Imports Expand.Data.Objects
Imports Expand.Extensions
Namespace Extensions
Public Module UserNotificationExtension

    <System.Runtime.CompilerServices.Extension>
    Public Sub SendUserNotification(user As User, PlainPassword As String, Optional AdditionalText As String = Nothing, Optional mailer As IMailer = Nothing)

        ' A missing user is ignored silently. A user without a valid email address throws on the
        ' next line, before any message is built or sent.
        If user Is Nothing Then Return

        If Not user.ToExpandEmailAddress.IsValidEmail() Then Throw New InvalidOperationException($"User does not have a valid email address {user.EmailAddress}")

        Dim fEmailMessage As New EmailMessage
        fEmailMessage.To.Add(user.ToExpandEmailAddress)
        fEmailMessage.From = New EmailAddress("bms@harbourline.example")
        fEmailMessage.Bcc.Add(New EmailAddress("admin@harbourline.example"))
        fEmailMessage.Subject = "Harbourline BMS User Detail Information"

        Dim fMessage As New System.Text.StringBuilder

        fMessage.AppendLine($"Hi {user.Fullname},")

        If Not String.IsNullOrEmpty(AdditionalText) Then
            fMessage.AppendLine()
            fMessage.AppendLine(AdditionalText)
        End If

        fMessage.AppendLine()
        fMessage.AppendLine($"This email has been sent to provide details about your login to BMS.")

        fMessage.AppendLine()
        fMessage.AppendLine($"    Username: {user.Username}")
        ' A blank or whitespace-only password prints a placeholder instead of the value.
        fMessage.AppendLine($"    Password: {If(String.IsNullOrEmpty(PlainPassword.Trim()), "<as entered>", PlainPassword)}")

        fMessage.AppendLine()
        fMessage.AppendLine($"You can review your company details by logging into https://mybms.harbourline.example/dealer/view.")
        fMessage.AppendLine($"You can review your user details by logging into https://mybms.harbourline.example/user/view.")

        fMessage.AppendLine()
        fMessage.AppendLine($"BMS is the portal into all services provided by Harbourline and Harbourline Services, currently the main functionality is through our Windows client (compatible with Windows 7 and up).")

        fMessage.AppendLine()
        fMessage.AppendLine($"If you haven't already installed BMS, you can download the latest version from https://harbourline.example/downloads/bms.")

        fMessage.AppendLine()
        fMessage.AppendLine($"If you require support please email support@harbourline.example to log a support ticket.")

        fMessage.AppendLine()
        fMessage.AppendLine($"Regards,")

        fMessage.AppendLine()
        fMessage.AppendLine($"BMS System Administrator")

        fEmailMessage.Body = fMessage.ToString
        fEmailMessage.IsBodyHtml = False

        Try

            ' When no mailer is passed, the current client sends the message.
            If mailer Is Nothing Then mailer = CommunicationModule.CurrentBmsClient
            Dim fSent As Boolean = mailer.SendEmail(fEmailMessage, 0)

            If fSent Then

                ' A user with ISession set gets a separate unit of work, which is disposed at the
                ' end of this branch. Otherwise the user's own session is used and not disposed.
                Dim fSession As UnitOfWork
                If user.ISession IsNot Nothing Then
                    fSession = user.ISession.CreateSession().This
                Else
                    fSession = user.Session
                End If
                Dim fNote As New Note(user.Session)
                fNote.Category = Note.NoteCategoryEnum.Email

                Dim fNoteText As String = ""

                fNoteText = $"User details sent to user at email: {user.EmailAddress}"
                If Not String.IsNullOrEmpty(AdditionalText) Then
                    fNoteText = fNoteText & AdditionalText & Environment.NewLine
                    fNoteText = fNoteText & Environment.NewLine
                    fNoteText = fNoteText & Environment.NewLine
                End If

                ' The mask replaces the exact password line built above. The line's format and
                ' this Replace text must change together, or the plain password stays in the note.
                fNote.Notes = fNoteText & If(String.IsNullOrEmpty(PlainPassword.Trim()), fMessage.ToString, fMessage.ToString.Replace($"    Password: {PlainPassword}", "    Password: ********"))
                user.Notes.Add(fNote)
                If user.ISession IsNot Nothing Then fSession.Dispose()

            Else

                ' This throw is caught by the Catch below, like any other failure in the block. It
                ' is rethrown with the "Server error when trying to send email," prefix, and the
                ' original exception kept as the inner exception.
                Throw New System.Exception("Server was unable to send email")

            End If

        Catch ex As Exception
            Throw New System.Exception("Server error when trying to send email, " & ex.Message, ex)
        End Try

    End Sub

End Module
End Namespace
