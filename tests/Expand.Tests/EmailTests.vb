Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Expand.Communication
Imports Expand.Core.Setting
Imports Expand.Data.Objects
Imports Expand.Extensions
Imports MimeKit
Imports Dumbster = netDumbster.smtp
Imports Xunit

''' <summary>
''' Mail through SmtpHelper (direct and queued), its queue rows, the message data kept on a row,
''' and a note notification, against netDumbster on the site's SMTP port. SmtpHelper reaches the
''' database and settings through the site statics (DataModule, OnGetSettings), so they run with the
''' SiteStart tests.
''' </summary>
<Collection("SiteStart")>
Public Class EmailTests

    ''' <summary>
    ''' The server listens only on loopback at the site's SMTP port. Disposing it at the end of the
    ''' Using stops it for the next test.
    ''' </summary>
    Private Shared Function StartSmtp(port As Integer) As Dumbster.SimpleSmtpServer
        Return Dumbster.Configuration.Configure().WithAddress(IPAddress.Loopback).WithPort(port).Build()
    End Function

    ''' <summary>
    ''' These settings point at the test server with username and password "bms". The log tests
    ''' check that these credentials are hidden. defaultSenderAlways switches on
    ''' UseDefaultSenderAlways.
    ''' </summary>
    Private Shared Function Settings(t As TestSite, Optional defaultSenderAlways As Boolean = False) As XmlEmailSetting
        Return New XmlEmailSetting With {.SmtpServerAddress = "127.0.0.1", .SmtpPort = t.SmtpPort, .SmtpUsername = "bms",
            .SmtpPlainPassword = "bms", .DefaultSenderEmailAddress = "bms@example.com", .UseDefaultSenderAlways = defaultSenderAlways}
    End Function

    ''' <summary>
    ''' netDumbster keeps the raw message text. MimeKit parses it so that headers and body can be
    ''' compared as values. index counts messages in the order they were received.
    ''' </summary>
    Private Shared Function Received(server As Dumbster.SimpleSmtpServer, index As Integer) As MimeMessage
        Using stream As New MemoryStream(Encoding.UTF8.GetBytes(server.ReceivedEmail(index).Data))
            Return MimeMessage.Load(stream)
        End Using
    End Function

    ''' <summary>
    ''' The row is read in a session of its own, so the test sees what was committed. The assert
    ''' fails if no row exists.
    ''' </summary>
    Private Shared Function Row(t As TestSite, id As Guid) As EmailMessageItem
        Using session = t.NewSession()
            Dim item = session.GetObjectByKey(Of EmailMessageItem)(id)
            Assert.NotNull(item)
            Return item
        End Using
    End Function

    <Fact>
    Public Sub DirectSendDeliversAndRecordsTheRow()
        Using t As New TestSite, smtp = StartSmtp(t.SmtpPort)
            Dim db = t.Service.DbLayer
            Dim mail As New EmailMessage("ann@example.com", "to@example.com", "Quote 7", "Body text", 0)
            mail.From.DisplayName = "Ann"
            ' Cc and Bcc recipients sit beside To so the test can check where each one goes.
            mail.AddRecipients(New List(Of EmailAddress) From {
                New EmailRecipient("cc@example.com", EmailRecipient.RecipientTypes.Cc),
                New EmailRecipient("bcc@example.com", EmailRecipient.RecipientTypes.Bcc)})

            ' The returned id is the key of the queue row. With Direct:=True the message has
            ' already reached the server when this returns, because the next line reads it at
            ' once.
            Dim id = SmtpHelper.SendEmail(Settings(t), mail, Direct:=True)

            Dim sent = Received(smtp, 0)
            ' From keeps the display name set on the message.
            Assert.Equal("""Ann"" <ann@example.com>", sent.From.ToString)
            Assert.Equal("to@example.com", sent.To.ToString)
            Assert.Equal("cc@example.com", sent.Cc.ToString)
            ' No Bcc header goes out, yet the log below shows the Bcc address still got a RCPT TO.
            Assert.Empty(sent.Bcc)
            Assert.Empty(sent.ReplyTo)
            Assert.Equal("Quote 7", sent.Subject)
            Assert.Equal("Body text", sent.TextBody.Trim)

            Dim item = Row(t, id)
            Assert.True(item.IsProcessed And item.IsSuccess)
            Assert.False(item.IsError)
            Assert.True(item.EmailSize > 0)
            ' Three RCPT TO commands, one each for the To, Cc and Bcc addresses.
            Assert.Equal(3, Regex.Matches(item.SmtpLog, "C: RCPT TO:").Count)
            Assert.Contains("C: RCPT TO:<bcc@example.com>", item.SmtpLog)
            ' GetEmailMessage rebuilds the message from the data stored on the row.
            Assert.Equal("to@example.com", item.GetEmailMessage().To.Single.Address)
        End Using
    End Sub

    ''' <summary>
    ''' An attachment goes out as its own part, and the row's SMTP log keeps neither the credentials
    ''' nor base64 data. (netDumbster's store cannot read attachments under Mono, where
    ''' AttachmentBase.ContentId is Nothing, so this server keeps no messages and the log is checked.)
    ''' </summary>
    <Fact>
    Public Sub AttachmentGoesOutAndTheLogHidesCredentialsAndData()
        Using t As New TestSite,
              smtp = Dumbster.Configuration.Configure().WithAddress(IPAddress.Loopback).WithPort(t.SmtpPort).EnableMessageStore(False).Build()
            Dim db = t.Service.DbLayer
            Dim mail As New EmailMessage("ann@example.com", "to@example.com", "s", "b", 0)
            ' 300 bytes: every byte value 0 to 255, then 0 to 43 again.
            Dim data = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray
            mail.Attachments.Add(New EmailAttachment(New MemoryStream(data), "photo.bin"))

            Dim item = Row(t, SmtpHelper.SendEmail(Settings(t), mail, Direct:=True))

            Assert.True(item.IsSuccess, item.ErrorMessage)
            Dim log = item.SmtpLog
            Assert.Contains("C: Content-Type: application/octet-stream; name=photo.bin", log)
            ' The header line stays in the log, but the base64 body after it is replaced by a
            ' marker.
            Assert.Contains("C: Content-Transfer-Encoding: base64" & Environment.NewLine & "<truncated Base64 data>", log)
            ' Even the first 40 characters of the real base64 must not be in the log.
            Assert.DoesNotContain(Convert.ToBase64String(data).Substring(0, 40), log)
            ' The authentication step is logged only as a redacted line.
            Assert.Contains("C: <redacted>", log)
            ' This is the AUTH PLAIN form of the settings' credentials: base64 of NUL, username,
            ' NUL, password. It must not appear in the log.
            Assert.DoesNotContain(Convert.ToBase64String(Encoding.ASCII.GetBytes(vbNullChar & "bms" & vbNullChar & "bms")), log)
            ' The closing MIME boundary, which ends in --, is still logged, so the truncation
            ' stops at the end of the part.
            Assert.Matches("C: --=-[^\r\n]*--", log)
            ' EmailSize counts the whole message. Base64 alone turns the 300 attachment bytes into
            ' 400 characters, so the size must be larger.
            Assert.True(item.EmailSize > data.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Attachments made from a stream just written (as the announcement broadcast makes its PDF)
    ''' keep the whole content on the row.
    ''' </summary>
    <Fact>
    Public Sub AttachmentOfAStreamJustWrittenKeepsItsContent()
        Using t As New TestSite
            Dim db = t.Service.DbLayer
            Dim data = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray
            Dim mail As New EmailMessage("ann@example.com", "to@example.com", "s", "b", 0)
            ' After Write the stream sits at its end, and it is disposed before sending. The row
            ' must still get all 300 bytes, so the attachments must not depend on the stream's
            ' position or lifetime.
            Using stream As New MemoryStream
                stream.Write(data, 0, data.Length)
                mail.Attachments.Add(New EmailAttachment(stream, "a.bin"))
                ' The same stream backs a second attachment, this one with an explicit MIME type.
                mail.Attachments.Add(New EmailAttachment(stream, "b.pdf", "application/pdf"))
            End Using

            Dim id = SmtpHelper.SendEmail(Settings(t), mail, Direct:=True)

            ' Every attachment rebuilt from the row gives back the full 300 bytes.
            Assert.All(Row(t, id).GetEmailMessage().Attachments, Sub(a) Assert.Equal(data, a.GetAttachmentBytes()))
        End Using
    End Sub

    ''' <summary>
    ''' UseDefaultSenderAlways: From becomes the default address (keeping the author's name), the
    ''' author moves to Reply-To (and to Sender for the marked addresses), and a message without To
    ''' goes back to its author.
    ''' </summary>
    <Theory>
    <InlineData("Ann", "ann@example.com", "Ann via BMS Server", False)>
    <InlineData("", "ann@example.com", "BMS Server", False)>
    <InlineData("Tom", "tom@tbsd.example", "Tom via BMS Server", True)>
    Public Sub DefaultSenderAlwaysMovesTheAuthorToReplyTo(name As String, address As String, fromName As String, keptAsSender As Boolean)
        Using t As New TestSite, smtp = StartSmtp(t.SmtpPort)
            Dim db = t.Service.DbLayer
            ' The initialiser sets no To, which exercises the rule that such a message goes back
            ' to its author.
            Dim mail As New EmailMessage With {.From = New EmailAddress(name, address), .Subject = "s", .Body = "b"}

            ' The True switches on UseDefaultSenderAlways.
            SmtpHelper.SendEmail(Settings(t, True), mail, Direct:=True)

            Dim sent = Received(smtp, 0)
            Dim from = sent.From.Mailboxes.Single
            ' A given name becomes "<name> via BMS Server". An empty name gives just "BMS Server".
            Assert.Equal(fromName, from.Name)
            Assert.Equal("bms@example.com", from.Address)
            Assert.Equal(address, sent.ReplyTo.Mailboxes.Single.Address)
            Assert.Equal(address, sent.To.Mailboxes.Single.Address)
            ' Sender is set only in the third case. In the other cases ?. yields Nothing.
            Assert.Equal(If(keptAsSender, address, Nothing), sent.Sender?.Address)
        End Using
    End Sub

    <Fact>
    Public Sub QueuedSendIsDrainedWithTheSiteSettings()
        Using t As New TestSite, smtp = StartSmtp(t.SmtpPort)
            Dim db = t.Service.DbLayer
            Dim mail As New EmailMessage("ann@example.com", "to@example.com", "Queued", "b", 0)
            ' Settings that lead nowhere: the queue reads the site's own (SmtpHelper.OnGetSettings).
            Dim id = SmtpHelper.SendEmail(New XmlEmailSetting With {.SmtpServerAddress = "127.0.0.1", .SmtpPort = TestSite.FreePort()}, mail)

            ' WaitFor polls until the row is processed, and returns False if it runs out of time.
            Assert.True(TestSite.WaitFor(Function() Row(t, id).IsProcessed))
            Dim item = Row(t, id)
            ' IsDequeued shows the message went through the queue rather than being sent directly.
            Assert.True(item.IsDequeued And item.IsSuccess)
            Assert.Equal(1, smtp.ReceivedEmailCount)
            Assert.Equal("Queued", Received(smtp, 0).Subject)
        End Using
    End Sub

    ''' <summary>
    ''' A direct send still in progress (its server has not greeted yet) while a queued send starts
    ''' a draining chain: the chain sends only the queued row, not the direct one.
    ''' </summary>
    <Fact>
    Public Sub QueueChainLeavesARowThatADirectSendIsSending()
        Using t As New TestSite, smtp = StartSmtp(t.SmtpPort)
            Dim db = t.Service.DbLayer
            ' This listener accepts a connection but never sends the SMTP greeting, so a direct
            ' send to it stalls partway through with its row in progress.
            Dim silent As New Sockets.TcpListener(IPAddress.Loopback, 0)
            silent.Start()
            Dim direct = Settings(t)
            ' Port 0 lets the system choose a free port, and the port actually bound is read back.
            direct.SmtpPort = CType(silent.LocalEndpoint, IPEndPoint).Port
            ' The direct send runs on a task because it blocks while it waits for the greeting.
            Dim sending = Task.Run(Function() SmtpHelper.SendEmail(direct, New EmailMessage("ann@example.com", "to@example.com", "Direct", "b", 0), Direct:=True))
            ' AcceptTcpClient returns only once the direct send has connected, so its row exists
            ' before the queued send starts its chain.
            Using connection = silent.AcceptTcpClient()
                Dim id = SmtpHelper.SendEmail(Settings(t), New EmailMessage("ann@example.com", "to@example.com", "Queued", "b", 0))
                ' The queued row being processed shows the chain ran while the direct row was
                ' still pending.
                Assert.True(TestSite.WaitFor(Function() Row(t, id).IsProcessed))
                ' False means the server got no second message within the shorter wait, so the
                ' chain left the direct send's row alone.
                Assert.False(TestSite.WaitFor(Function() smtp.ReceivedEmailCount > 1, 2))
            End Using
            ' Disposing the connection and stopping the listener end the stalled send, which
            ' records an error on its row.
            silent.Stop()
            ' Result waits for the direct send and gives its row id.
            Assert.True(Row(t, sending.Result).IsError)
        End Using
    End Sub

    ''' <summary>
    ''' A send that fails (nothing listening, or settings that are not valid) is stored on the row
    ''' as processed with an error; nothing is thrown.
    ''' </summary>
    <Theory>
    <InlineData("bms", "SocketException")>
    <InlineData("", "Invalid or Missing Email Settings")>
    Public Sub FailedSendIsRecordedOnTheRow(username As String, message As String)
        Using t As New TestSite
            Dim db = t.Service.DbLayer
            Dim setting = Settings(t)
            ' An empty username makes the settings invalid. With "bms" the settings are valid, but
            ' no server listens on the port, so the failure is a SocketException.
            setting.SmtpUsername = username
            Dim mail As New EmailMessage("ann@example.com", "to@example.com", "s", "b", 0)

            ' No SMTP server is started in this test. The send still returns a row id instead of
            ' throwing.
            Dim id = SmtpHelper.SendEmail(setting, mail, Direct:=True)

            Dim item = Row(t, id)
            Assert.True(item.IsProcessed And item.IsError)
            Assert.False(item.IsSuccess)
            Assert.Contains(message, item.ErrorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub MessageDataOfARowKeepsTheMessage()
        Using t As New TestSite, session = t.NewSession()
            ' The quotes and the non-ASCII letter in the subject test escaping. UserId 7, the
            ' priority and the template id must all come back from the row.
            Dim mail As New EmailMessage("ann@example.com", "to@example.com", "Subject ""q"" ü", "Body", 7) With {
                .LinkId = Guid.NewGuid, .MessageId = Guid.NewGuid, .IsBodyHtml = True, .Priority = Net.Mail.MailPriority.High, .TemplateId = 5}
            mail.AddRecipients(New List(Of EmailAddress) From {
                New EmailRecipient("Carl", "cc@example.com", EmailRecipient.RecipientTypes.Cc),
                New EmailRecipient("bcc@example.com", EmailRecipient.RecipientTypes.Bcc)})
            ' The attachment is given already base64-encoded and must be stored as it is.
            mail.Attachments.Add(New EmailAttachment With {.Name = "a.txt", .MimeType = "text/plain", .EncodedAttachment = "YQ=="})
            mail.CustomFields.Add(New KeyValuePair(Of String, String)("Note", "n"))
            ' The row is never committed. SetMessageData and GetEmailMessage work on the object in
            ' memory.
            Dim item As New EmailMessageItem(session)

            item.SetMessageData(mail)
            Dim back = item.GetEmailMessage()

            Assert.Equal(mail.MessageId, back.MessageId)
            Assert.Equal(mail.LinkId, back.LinkId)
            Assert.Equal("ann@example.com", back.From.Address)
            Assert.Equal("to@example.com", back.To.Single.Address)
            ' Cc keeps its display name.
            Assert.Equal("Carl <cc@example.com>", back.Cc.Single.ToString)
            Assert.Equal("bcc@example.com", back.Bcc.Single.Address)
            Assert.Equal(mail.Subject, back.Subject)
            Assert.True(back.IsBodyHtml)
            Assert.Equal(7, back.UserId)
            ' MailPriority.High comes back as MimeKit's MessagePriority.Urgent.
            Assert.Equal(MessagePriority.Urgent, back.MimePriority)
            Assert.Equal("YQ==", back.Attachments.Single.EncodedAttachment)
            ' The custom fields become a JSON object in the X-MJ-VARS header.
            Assert.Equal("{""Note"":""n""}", back.ToMimeEmail().Headers("X-MJ-VARS"))
        End Using
    End Sub

    <Fact>
    Public Sub NoteNotificationReachesTheSmtpServer()
        Using t As New TestSite, smtp = StartSmtp(t.SmtpPort)
            ' This user's email address is expected as the From of the notification.
            Dim userId = t.AddUser("ann", "pw", email:="ann@example.com")
            ' Each notification test calls RegisterIMailer before asking EmailModule.GetMailer for
            ' the mailer it passes in.
            SmtpHelper.RegisterIMailer()
            ' A session created for the user links the note to its author, whose address becomes
            ' From.
            Using session = t.Service.DbLayer.CreateSession(userId)
                Dim dealer As New Dealer(session) With {.TradingName = "Acme"}
                Dim note As New Note(session) With {.Dealer = dealer, .Notes = "Call the client back"}
                ' The dealer is committed first so it has the ID that the subject line shows.
                session.CommitChanges()

                Assert.True(note.SendNotification(New List(Of EmailAddress) From {New EmailAddress("Bob", "bob@example.com")},
                                                  "Please look", mailer:=EmailModule.GetMailer()))
                ' A second commit saves the record note that SendNotification created.
                session.CommitChanges()

                Dim sent = Received(smtp, 0)
                Assert.Equal("bob@example.com", sent.To.Mailboxes.Single.Address)
                Assert.Equal("ann@example.com", sent.From.Mailboxes.Single.Address)
                Assert.Equal($"BMS Note Notification for: Dealer {dealer.ID} - Acme", sent.Subject)
                Assert.Contains("Call the client back", sent.TextBody)
                Assert.Contains("Please look", sent.TextBody)
                ' SendNotification adds a child note to the dealer, linked through ParentNote,
                ' that records who the mail went to.
                Dim record = dealer.Notes.Single(Function(n) n.ParentNote Is note)
                Assert.Equal("Bob <bob@example.com>", record.SentTo)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' With a note notification template set, a note of a session without a user (sent by the
    ''' server sender, with no creator) and a note with a reminder but no due date still go out.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TemplatedNoteNotificationGoesOut(withUser As Boolean)
        Using t As New TestSite, smtp = StartSmtp(t.SmtpPort)
            Dim userId = t.AddUser("ann", "pw", email:="ann@example.com")
            SmtpHelper.RegisterIMailer()
            Using session = t.NewSession()
                ' Template id 5 is saved in the site setting before any note is made. It must come
                ' out in the X-MJ-TEMPLATEID header.
                Dim setting As New Setting(session) With {.NoteNotificationTemplateId = 5}
                session.CommitChanges()
            End Using
            ' With withUser False this is a plain UnitOfWork with no user behind it, so the server
            ' sender is used and there is no creator.
            Using session = If(withUser, t.Service.DbLayer.CreateSession(userId), New DevExpress.Xpo.UnitOfWork(t.Service.DbLayer.DataLayer))
                Dim note As New Note(session) With {.Dealer = New Dealer(session) With {.TradingName = "Acme"}, .Notes = "Call"}
                ' A reminder is set without a due date, which is the other case that must still
                ' send.
                If withUser Then note.ReminderFor = session.GetObjectByKey(Of User)(userId)
                session.CommitChanges()

                Assert.True(note.SendNotification(New List(Of EmailAddress) From {New EmailAddress("bob@example.com")}, mailer:=EmailModule.GetMailer()))
                Assert.Equal("5", Received(smtp, 0).Headers("X-MJ-TEMPLATEID"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UserDetailsReachTheUserAndTheNoteHidesThePassword()
        Using t As New TestSite, smtp = StartSmtp(t.SmtpPort)
            Dim userId = t.AddUser("bob", "pw", email:="bob@example.com")
            SmtpHelper.RegisterIMailer()
            Using session = t.NewSession()
                Dim user = session.GetObjectByKey(Of User)(userId)

                ' The plain password goes into the mail. The note that records the mail must show
                ' it masked.
                user.SendUserNotification("S3cret!", mailer:=EmailModule.GetMailer())

                Dim sent = Received(smtp, 0)
                Assert.Equal("bob@example.com", sent.To.Mailboxes.Single.Address)
                Assert.Contains("    Username: bob", sent.TextBody)
                Assert.Contains("    Password: S3cret!", sent.TextBody)
                Dim note = user.Notes.Single
                Assert.Equal(Note.NoteCategoryEnum.Email, note.Category)
                Assert.Contains("    Password: ********", note.Notes)
                Assert.DoesNotContain("S3cret!", note.Notes)
            End Using
        End Using
    End Sub

End Class
