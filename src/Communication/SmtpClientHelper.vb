' Sends email through MailKit SMTP, either on the caller's path or through a queue of stored
' message rows. A queued send stores an unflagged row and starts ProcessEmailQueue, which claims
' one row at a time under a semaphore, sends it and calls itself again until no row is left.
' Direct and async sends store a row already flagged as dequeued and send it at once.
' ProcessEmailTask rewrites the sender as the settings require and calls Send, which talks to the
' server and returns a filtered protocol log. The outcome, including log, size, server queue id
' and success or error, is then written back to the row. Any path without explicit settings needs
' OnGetSettings to be assigned first.
Imports System.IO
Imports System.Net.Mail
Imports System.Threading
Imports Expand.Data
Imports Expand.Data.Objects
Imports Expand.Logging
Imports Expand.Extensions
Imports Expand.Core.Setting
Imports MimeKit
Imports MailKit
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports MailKit.Net.Smtp
Imports MailKit.Security

Namespace Communication
Public Class SmtpHelper
    Implements IMailer


    ''' <summary>
    ''' A queued send returns the row's id as soon as the row is stored, while the actual sending
    ''' runs on in the background. A direct send blocks on Wait until sending ends, and failures
    ''' caught inside ProcessEmailTask's Try are recorded on the row rather than thrown here.
    ''' </summary>
    Public Shared Function SendEmail(Settings As IEmailSetting, Email As EmailMessage, Optional Direct As Boolean = False) As Guid
        If Not Direct Then
            Return EnqueueMessage(Settings, Email)
        Else
            ProcessEmailTask(CreateEmailMessageItem(Email), Settings).Wait()
            Return Email.MessageId
        End If
    End Function

    ''' <summary>
    ''' Like the direct send, but the caller gets the task instead of blocking, and the given
    ''' settings are used.
    ''' </summary>
    Public Shared Function SendEmailAsync(Settings As IEmailSetting, Email As EmailMessage) As Task
        Return ProcessEmailTask(CreateEmailMessageItem(Email), Settings)
    End Function

    ''' <summary>
    ''' Stores the message as an unprocessed queue row and commits it. It returns Nothing when no
    ''' session can be created. With Dispose, the session is closed and Nothing is returned, leaving
    ''' only the row for the queue reader. Without it the caller sends the row itself, so the row is
    ''' stored as dequeued and no draining chain takes it.
    ''' </summary>
    Private Shared Function CreateEmailMessageItem(message As EmailMessage, Optional Dispose As Boolean = False) As Objects.EmailMessageItem
        Dim Session = DataModule.CreateSession(-1)
        If Session Is Nothing Then
            Return Nothing
        End If
        ' Queued rows start with IsDequeued False so DequeueMessage can find them; direct rows
        ' start True so a running queue chain never claims and sends them a second time.
        Dim emailItem = New EmailMessageItem(Session) With {.LinkId = message.LinkId, .IsDequeued = Not Dispose}

        ' The new row's ID is copied to the message before SetMessageData, so the stored data and
        ' the Guid returned to callers both name this row.
        message.MessageId = emailItem.ID

        emailItem.SetMessageData(message)
        Session.CommitChanges()

        If Dispose Then
            Session.Dispose()
            Return Nothing
        End If
        Return emailItem

    End Function

    ''' <summary>
    ''' Invokes the registered delegate; if OnGetSettings was never assigned, this throws a
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Function GetSettings() As IEmailSetting
        Return OnGetSettings()
    End Function

    ''' <summary>
    ''' With a count of 1, only one DequeueMessage at a time can find and flag a row, so overlapping
    ''' chains never claim the same row.
    ''' </summary>
    Private Shared fEmailMessageQueueLock As SemaphoreSlim = New SemaphoreSlim(1)

    Private Shared ReadOnly Property EmailMessageQueueLock As SemaphoreSlim
        Get
            If fEmailMessageQueueLock Is Nothing Then
                fEmailMessageQueueLock = New SemaphoreSlim(1)
            End If
            Return fEmailMessageQueueLock
        End Get
    End Property

    ''' <summary>
    ''' Each call starts a new chain even if one is running. Queued rows are sent with whatever
    ''' GetSettings returns when each row is processed.
    ''' </summary>
    Private Shared Function EnqueueMessage(Settings As IEmailSetting, email As EmailMessage) As Guid
        CreateEmailMessageItem(email, True)
        ProcessEmailQueue()

        Return email.MessageId
    End Function

    Public Class SendResult
        Public Property AllLogs As String
        Public Property BytesSent As Long
    End Class

    ''' <summary>
    ''' Must be assigned before a queued send or an IMailer send, since both get their settings only
    ''' through this delegate.
    ''' </summary>
    Public Shared OnGetSettings As Func(Of IEmailSetting)

    ''' <summary>
    ''' EmailModule then creates a new SmtpHelper per request; the instance holds no state and
    ''' forwards to the shared direct send.
    ''' </summary>
    Public Shared Sub RegisterIMailer()
        EmailModule.OnGetMailer = Function() New SmtpHelper
    End Sub

    ''' <summary>
    ''' Finds one row that is neither processed nor dequeued, flags it and saves it while the lock
    ''' is held. The session stays open and travels with the returned item, and ProcessEmailTask
    ''' later disposes it through emailItem.ISession.
    ''' </summary>
    Private Shared Function DequeueMessage() As EmailMessageItem

        EmailMessageQueueLock.Wait()
        Dim Session As ExpandSession = Nothing
        Try
            Session = DataModule.CreateSession(-1)
            Dim fetch As EmailMessageItem = Session.FindObject(Of EmailMessageItem)(
                    (EmailMessageItem.Fields.IsProcessed = False.ToOperandValue) And
                    (EmailMessageItem.Fields.IsDequeued = False.ToOperandValue))
            ' The session is closed here because no item will carry it onward.
            If fetch Is Nothing Then
                Session.Dispose()
                Return Nothing
            End If
            fetch.IsDequeued = True
            fetch.Save(True, False, False)
            Return fetch
        Catch ex As Exception
            ' Any failure is reported and reads as an empty queue, which ends the draining chain.
            BmsErrorReport.ReportWithObjects(ex)
            Session?.Dispose()
            Return Nothing
        Finally
            ' Runs on every return path, including the early empty-queue return, so the lock is
            ' never left held.
            EmailMessageQueueLock.Release()
        End Try
    End Function

    ''' <summary>
    ''' Always sends directly and blocks until done. True is returned once that finishes, and a send
    ''' failure caught in ProcessEmailTask shows up on the stored row, not in this result.
    ''' </summary>
    Public Function SendEmail(Email As EmailMessage, Optional RetryCount As Integer = 0) As Boolean Implements IMailer.SendEmail
        SendEmail(GetSettings(), Email, True)
        Return True
    End Function


    ''' <summary>
    ''' As an Async Sub it cannot be awaited: each call sends one row, then calls itself for the
    ''' next. With three rows A, B and C waiting, calls send A, B and C in turn and a fourth call
    ''' finds nothing and stops. An exception escaping ProcessEmailTask stops the chain, leaving
    ''' later rows for the next enqueue.
    ''' </summary>
    Private Shared Async Sub ProcessEmailQueue()
        Dim emailItem = DequeueMessage()
        If emailItem Is Nothing Then Exit Sub
        Try
            Await ProcessEmailTask(emailItem)
            ProcessEmailQueue()
        Catch ex As Exception
            BmsErrorReport.ReportWithObjects(ex, New KeyValuePair(Of String, Object)("Settings", GetSettings))

        End Try
    End Sub

    ''' <summary>
    ''' Outcomes are written through the item's own session, which is disposed on both the success
    ''' and the error path, so that session cannot be reused afterwards.
    ''' </summary>
    Private Shared Async Function ProcessEmailTask(emailItem As EmailMessageItem, Optional settings As IEmailSetting = Nothing) As Task
        If settings Is Nothing Then settings = GetSettings()
        Dim email = emailItem.GetEmailMessage()
        Dim session = emailItem.ISession
        Try
            Dim mimeEmail = email.ToMimeEmail
            Dim mbAddress = TryCast(mimeEmail.From(0), MimeKit.MailboxAddress)
            ' The message goes out from the configured default address while the original From
            ' mailbox becomes the Reply-To. The display name becomes a fixed name, or the original
            ' name with a fixed suffix when one exists.
            If settings.UseDefaultSenderAlways Then
                'Save Sender Email Address as Reply-to
                mimeEmail.ReplyTo.Add(mbAddress)
                ' When the original address contains one of these substrings, it is also kept as
                ' the Sender header.
                If (mbAddress.Address.Contains("tbsd") Or mbAddress.Address.Contains("tbsms") Or mbAddress.Address.Contains("tbsps")) Then
                    mimeEmail.Sender = mbAddress
                End If
                mimeEmail.From.Clear()
                If String.IsNullOrEmpty(mbAddress.Name) Then
                    mimeEmail.From.Add(New MailboxAddress("BMS Server", settings.DefaultSenderEmailAddress))
                Else
                    mimeEmail.From.Add(New MailboxAddress(String.Format("{0} via BMS Server", mbAddress.Name), settings.DefaultSenderEmailAddress))
                End If
            End If

            ' mbAddress still holds the original From mailbox, so a message with no recipients
            ' goes back to its own author.
            If mimeEmail.To.Count = 0 Then
                mimeEmail.To.Add(mbAddress)
            End If
            Dim result = Await Send(email.UserId, settings, mimeEmail)
            If session IsNot Nothing Then


                ' The user lookup only runs for a positive UserId, and any failure is ignored,
                ' leaving user as Nothing for the created-by fields.
                Dim user As User = Nothing
                Try
                    If email.UserId > 0 Then
                        user = session.GetObjectByKey(Of User)(email.UserId)
                    End If
                Catch ex As Exception

                End Try

                emailItem.SmtpLog = result.AllLogs
                emailItem.SetImportedCreatedBy(user)
                emailItem.OverrideCreatedBy(user, emailItem.CreatedOn)
                emailItem.EmailSize = result.BytesSent
                ' Splitting on the NewLine characters one by one leaves empty entries between CR
                ' and LF, and these fail the prefix test. "S: 250 OK queued as ABC123" gives
                ' SmtpServerId "ABC123", and if several lines match, the last one wins.
                For Each lg In result.AllLogs.Split(Environment.NewLine.ToCharArray())
                    If lg.StartsWith("S: 250 OK queued as ") Then
                        emailItem.SmtpServerId = lg.Replace("S: 250 OK queued as ", "")
                    End If
                Next
                emailItem.SetProcessed()
                emailItem.IsSuccess = True
                session.CommitChanges()
            End If
            If session IsNot Nothing Then session.Dispose()
        Catch ex As Exception
            BmsErrorReport.ReportWithObjects(ex, New KeyValuePair(Of String, Object)("Email", email), New KeyValuePair(Of String, Object)("Settings", settings))
            ' The row is marked as an error and processed. It was already flagged dequeued, so the
            ' queue never picks it up to retry.
            If emailItem IsNot Nothing Then
                emailItem.IsError = True
                emailItem.ErrorMessage = ex.ToFullMessage
                emailItem.SetProcessed()
                session.This.CommitChanges()
                session.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Missing or invalid settings throw before any connection is made. Inside ProcessEmailTask
    ''' these reach its Catch and are recorded on the row.
    ''' </summary>
    Private Shared Async Function Send(UserId As Integer, Settings As IEmailSetting, message As MimeMessage) As Task(Of SendResult)
        Dim logStream As MemoryStream
        Dim lastCommand As String
        Dim allLogs As String

        Dim bytesSent As Long
        Dim smtp As MailKit.Net.Smtp.SmtpClient

        If Settings Is Nothing Then
            Throw New SmtpException("No Email settings are provided")
        ElseIf Not Settings.IsValid() Then
            Throw New SmtpException("Invalid or Missing Email Settings provided" & Environment.NewLine & Settings.ToString)
        End If
        logStream = New MemoryStream()
        lastCommand = ""
        allLogs = ""
        bytesSent = 0

        ' The whole SMTP conversation is logged into the memory stream, which is read back inside
        ' the Try, before the client is disposed in Finally.
        smtp = New MailKit.Net.Smtp.SmtpClient(New MailKit.ProtocolLogger(logStream, False))

        Try
            Dim totalSize As Long
            ' A server certificate is accepted only when the TLS handshake reports no policy
            ' errors.
            smtp.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(Function(s As Object, c As X509Certificate, h As X509Chain, e As SslPolicyErrors) e = SslPolicyErrors.None)
            ' UseTLS upgrades the connection with STARTTLS; otherwise the session stays
            ' unencrypted. Authentication is always attempted.
            smtp.Connect(Settings.SmtpServerAddress, Settings.SmtpPort, If(Settings.UseTLS, SecureSocketOptions.StartTls, SecureSocketOptions.None))
            smtp.Authenticate(Settings.SmtpUsername, Settings.SmtpPlainPassword)

            AddHandler smtp.MessageSent, Sub(o As Object, e As MailKit.MessageSentEventArgs) lastCommand = e.Response

            totalSize = 0
            ' MailKit reports the bytes sent so far (with the total when it knows it), so the last
            ' report is the size of the message.
            Await smtp.SendAsync(message, cancellationToken:=Nothing, progress:=New SmtpProgressHandler(
                Sub(sent As Long) bytesSent = sent,
                Sub(sent As Long, total As Long)
                    bytesSent = sent
                    totalSize = total
                End Sub))

            ' Disconnecting with quit set ends the session before the log is read, so the log also
            ' holds the closing exchange.
            smtp.Disconnect(True)
            ' The logger left the position at the end, so it is rewound before reading.
            logStream.Seek(0, SeekOrigin.Begin)
            Using reader = New StreamReader(logStream)
                Dim Truncating = False
                Dim Authenticating = False
                ' Client lines from "C: AUTH" on are masked while the server answers 334
                ' challenges, and any other server line ends masking. So "C: AUTH LOGIN", the
                ' credential lines and the following 334 replies become "C: <redacted>" up to "S:
                ' 235". After a base64 transfer-encoding header, the header and a marker are kept
                ' and the data lines are dropped until the next "C: --" boundary line, which is
                ' kept.
                While Not reader.EndOfStream
                    Dim line = reader.ReadLine()
                    If line.StartsWith("C: AUTH") Then Authenticating = True
                    If line.StartsWith("S: ") AndAlso Not line.StartsWith("S: 334") Then Authenticating = False
                    If Authenticating AndAlso line.StartsWith("C: ") Then line = "C: <redacted>"
                    If line.Contains("Content-Transfer-Encoding: base64") Then
                        Truncating = True
                        allLogs &= line & Environment.NewLine
                        allLogs &= $"<truncated Base64 data>{Environment.NewLine}"
                    End If
                    If line.StartsWith("C: --") Then Truncating = False
                    If Not Truncating Then
                        allLogs &= line & Environment.NewLine
                    End If
                End While
            End Using
        Finally
            If smtp IsNot Nothing Then
                smtp.Dispose()
            End If
        End Try

        ' bytesSent holds the last progress report, which is the size of the message.
        Return New SendResult With {.AllLogs = allLogs, .BytesSent = bytesSent}
    End Function


End Class


''' <summary>
''' Adapts MailKit's ITransferProgress to two delegates. Each report goes to the matching delegate
''' and is dropped when that delegate is Nothing. The parameterless constructor leaves both unset,
''' so reports are ignored until the properties are assigned.
''' </summary>
Public Class SmtpProgressHandler
    Implements ITransferProgress
    Public Property OnReportTransferred As Action(Of Long)
    Public Property OnReportTransferredTotal As Action(Of Long, Long)

    Public Sub Report(bytesTransferred As Long, totalSize As Long) Implements ITransferProgress.Report
        OnReportTransferredTotal?.Invoke(bytesTransferred, totalSize)
    End Sub

    Public Sub Report(bytesTransferred As Long) Implements ITransferProgress.Report
        OnReportTransferred?.Invoke(bytesTransferred)
    End Sub

    Public Sub New()

    End Sub

    Public Sub New(ReportTransferred As Action(Of Long), ReportTransferredTotal As Action(Of Long, Long))
        Me.OnReportTransferred = ReportTransferred
        Me.OnReportTransferredTotal = ReportTransferredTotal
    End Sub

End Class

End Namespace
