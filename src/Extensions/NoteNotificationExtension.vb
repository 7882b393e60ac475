' Builds plain-text and templated HTML notification emails about notes and service qualifications,
' sends them through an IMailer, and records each send as a new note. Each SendNotification
' overload checks the recipients, then sets the sender, subject and priority, and takes the plain
' body from the matching GetNotificationText. It then fills template custom fields, whose user
' text goes through HtmlText before newlines become <BR>. The mailer defaults to
' CommunicationModule.CurrentBmsClient. Only after a successful send is a NoteNotification note
' added to the linked records' Notes collections. Failures come back as exceptions with a prefixed
' message, so True is the only value returned.
Imports DevExpress.Xpo
Imports Expand.Communication
Imports Expand.Data.Objects
Imports Expand.Helpers
Imports System.Net.Mail
Imports System.Text

Namespace Extensions
    Public Module NoteNotificationExtension
        ''' <summary>
        ''' Builds the plain-text body for a note in this order: an optional header naming the
        ''' current user, the caller's extra text, the title and any sale summary, the note text,
        ''' any reminder, and finally the thread when the note is a reply.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetNotificationText(Note As Note, Optional AdditionalText As String = "") As String
            Dim sb As New Text.StringBuilder


            ' The header needs the current user, which is reachable only through ISession, so the
            ' header is left out when ISession is Nothing.
            If Note.ISession IsNot Nothing Then
                sb.AppendLine(String.Format("{0} of {1} is notifying you about a note within BMS", Note.ISession.GetCurrentUser.Fullname, Note.ISession.GetCurrentUser.Dealer?.TradingName))
                sb.AppendLine()
            End If

            If Not String.IsNullOrEmpty(AdditionalText) Then
                sb.AppendLine(AdditionalText)
                sb.AppendLine()
            End If

            sb.AppendLine("The Note is linked to: ")

            sb.AppendLine(Note.NoteTitle)
            If Note.Sale IsNot Nothing Then
                ' Dealer is dereferenced directly, while a missing primary assignment or sales
                ' person prints as nil.
                sb.AppendLine(String.Format("Sale Dealer: {0} (Sales Person: {1}", Note.Sale.Dealer.TradingName, If(Note.Sale.PrimaryDealerAssignment?.SalePerson?.Fullname, "nil")))
                sb.AppendLine(String.Format("Sale Date:  {0} - Sale Type: {1} - Current Status: {2}", Note.Sale.SaleDate.ToString("dd-MMM-yy"), Note.Sale.Category?.Title, Note.Sale.Status?.Title))
            End If

            sb.AppendLine()
            sb.AppendLine(Note.Notes)
            sb.AppendLine()

            ' A reminder line appears only when both a recipient and a due date are set.
            If Note.ReminderFor IsNot Nothing And Note.ReminderDue.HasValue Then
                sb.AppendLine(String.Format("A reminder as been set for {0} for the {1:d MMMM yyyy} with the reminder note of: ", Note.ReminderFor.DisplayName, Note.ReminderDue.Value))
                sb.AppendLine(Note.ReminderAction)
            End If

            If Note.ParentNote IsNot Nothing Then
                sb.AppendLine("The note is a reply to a thread")
                sb.AppendLine("-".PadRight(50, "-"))
                ' Replies are listed newest first and the note being notified is skipped, so the
                ' rest of the thread reads from latest back to the parent note, which is printed
                ' last.
                Dim Replies = (From n As Note In Note.ParentNote.Replies Order By n.CreatedOn Descending).ToList
                For Each NoteReply As Note In Replies
                    If NoteReply IsNot Note Then
                        sb.AppendLine(String.Format("Created {0:ddd dd-MMM-yy HH:mm} by {1}", NoteReply.CreatedOn, NoteReply.CreatedBy?.DisplayName))
                        sb.AppendLine(NoteReply.Notes)
                        sb.AppendLine("-".PadRight(50, "-"))
                    End If
                Next

                sb.AppendLine(String.Format("Created {0:ddd dd-MMM-yy HH:mm} by {1}", Note.ParentNote.CreatedOn, Note.ParentNote.CreatedBy?.DisplayName))
                sb.AppendLine(Note.ParentNote.Notes)
                sb.AppendLine()
            End If

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Plain-text body for a service qualification. It returns an empty string when the
        ''' qualification or its sale is missing, since the sale is dereferenced for the header and
        ''' the sale summary.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetNotificationText(VSQ As VendorServiceQualification, Optional AdditionalText As String = "") As String
            Dim sb As New Text.StringBuilder

            If VSQ Is Nothing OrElse VSQ.Sale Is Nothing Then
                Return ""
            End If


            If VSQ.ISession IsNot Nothing Then
                sb.AppendLine(String.Format("{0} of {1} is notifying you about a Service Qualification for Sale {2} within BMS", VSQ.ISession.GetCurrentUser.Fullname, VSQ.ISession.GetCurrentUser.Dealer?.TradingName, VSQ.Sale.ID))
                sb.AppendLine()
            End If

            If Not String.IsNullOrEmpty(AdditionalText) Then
                sb.AppendLine("Notification Comment: ")
                sb.AppendLine(AdditionalText)
                sb.AppendLine()
                sb.AppendLine()
            End If

            If VSQ.Site IsNot Nothing Then
                sb.AppendLine(String.Format("Site: {0}", VSQ.Site.DisplayName))
            End If
            If Not String.IsNullOrEmpty(VSQ.Category) Then
                sb.AppendLine(String.Format("VSQ Category: {0}", VSQ.Category))
            End If

            sb.AppendLine()
            ' Status and cost approval print through ToString here, whereas the template's Note
            ' field uses EnumHelper descriptions.
            sb.AppendLine(String.Format("Status: {0}", VSQ.Status.ToString))
            sb.AppendLine(String.Format("Status Changed: {0:ddd dd-MMM-yy}", VSQ.StatusLastChanged))
            ' c0 formats as currency in the current culture with no decimals, so 1234.4 shows as
            ' $1,234 under en-US; here costs print even when zero.
            sb.AppendLine(String.Format("Upfront Costs: {0:c0}", VSQ.UpfrontCosts))
            sb.AppendLine(String.Format("EP Costs: {0:c0}", VSQ.EPCosts))
            sb.AppendLine(String.Format("Costs Approval: {0}", VSQ.CostApproval.ToString))
            sb.AppendLine()
            If Not String.IsNullOrEmpty(VSQ.Comments) Then
                sb.AppendLine("Comments: ")
                sb.AppendLine(VSQ.Comments)
                sb.AppendLine()
            End If

            If Not String.IsNullOrEmpty(VSQ.ConnectionDetail) Then
                sb.AppendLine("Connection Detail:")
                sb.AppendLine(VSQ.ConnectionDetail)
                sb.AppendLine()
            End If

            sb.AppendLine("Result Details: ")
            ' A fixed placeholder keeps the Result Details heading from standing alone when
            ' nothing is recorded.
            If String.IsNullOrEmpty(VSQ.ResultDetails) Then
                sb.AppendLine("No result details")
            Else
                sb.AppendLine(VSQ.ResultDetails)
            End If
            sb.AppendLine()
            sb.AppendLine()
            sb.AppendLine(String.Format("Sale {0}", VSQ.Sale.ID))
            sb.AppendLine(String.Format("Sale Dealer: {0} (Sales Person: {1}", VSQ.Sale.Dealer.TradingName, If(VSQ.Sale.PrimaryDealerAssignment?.SalePerson?.Fullname, "nil")))
            sb.AppendLine(String.Format("Sale Date:  {0} - Sale Type: {1} - Current Status: {2}", VSQ.Sale.SaleDate.ToString("dd-MMM-yy"), VSQ.Sale.Category?.Title, VSQ.Sale.Status?.Title))

            If Not String.IsNullOrEmpty(VSQ.Sale.Comments) Then
                sb.AppendLine("Sale Description: ")
                sb.AppendLine(VSQ.Sale.Comments)
                sb.AppendLine()
            End If

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Sends the reminder-completed notice through the note overload with fixed extra text and
        ''' subject. The recipient check happens there, so leaving SendTo as Nothing throws.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function SendReminderCompleteNotification(Note As Note, Optional SendTo As List(Of EmailAddress) = Nothing) As Boolean
            Return SendNotification(Note, SendTo, "Reminder has been completed", String.Concat("BMS Note Reminder Completion for: ", Note.NoteTitle))
        End Function

        ''' <summary>
        ''' Sends a service-qualification email with template fields and, once it is sent, adds a
        ''' notification note to the sale. Every failure, including a refused send, leaves through
        ''' the single catch below.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function SendNotification(VSQ As VendorServiceQualification, SendTo As List(Of EmailAddress), Optional AdditionalText As String = "", Optional Subject As String = "", Optional CreateNote As Boolean = False, Optional Urgent As Boolean = False, Optional mailer As IMailer = Nothing) As Boolean
            ' Precondition: at least one recipient; nothing is built or sent otherwise.
            If SendTo Is Nothing OrElse SendTo.Count = 0 Then Throw New Exception("No recipients, unable to send")

            Dim Mail As New EmailMessage
            Const HtmlBreak As String = "<BR>"

            Mail.AddRecipients(SendTo)
            ' The sender comes from the current user; with no ISession there is none, so the fixed
            ' server sender of the note overload is used.
            If VSQ.ISession Is Nothing Then
                Mail.From = New EmailAddress("BMS Server", "support@vendor.example")
            Else
                Mail.From = New EmailAddress(VSQ.ISession.GetCurrentUser.Fullname, VSQ.ISession.GetCurrentUser.EmailAddress)
            End If

            ' Prepare email
            If Not String.IsNullOrEmpty(Subject) Then
                Mail.Subject = Subject
            Else
                ' Without a caller subject, the site name is used, falling back to the client's
                ' name. For example, an urgent mail for sale 42 with no site and client North Yard
                ' gets a subject starting URGENT and ending Sale 42 - North Yard.
                Mail.Subject = String.Format("{0}BMS SQ Notification for: Sale {1} - {2}", If(Urgent, "URGENT ", ""), VSQ.Sale.ID, If(VSQ.Site?.DisplayName, VSQ.Sale.Client.DisplayName))
            End If

            If Urgent Then
                Mail.Priority = MailPriority.High
            End If

            Mail.Body = VSQ.GetNotificationText(AdditionalText)
            ' The template is fixed for this overload, so the custom fields below are always sent,
            ' unlike the note overload, which reads its template from settings.
            Mail.TemplateId = 963200
            If VSQ.ISession IsNot Nothing Then
                Mail.CustomFields.Add(New KeyValuePair(Of String, String)("NotificationFrom", HtmlText(VSQ.ISession.GetCurrentUser.DisplayName)))
            End If

            ' BuildFields
            Dim LinkDetail As String = ""
            Dim SiteDescription As String = String.Empty

            ' eg - Sale: x  SiteName
            SiteDescription = String.Concat("Sale: ", VSQ.Sale.ID)

            If VSQ.Site IsNot Nothing Then

                ' With a site present, the client's name is appended, giving for example Sale: 42
                ' North Yard; without a site the description is just Sale: 42.
                SiteDescription = String.Concat(SiteDescription, " ", VSQ.Sale.Client.DisplayName)
            End If

            LinkDetail = String.Format("<b>{0}</b>", HtmlText(SiteDescription))

            ' Compared by reference: the Site line is added unless the site is the very object
            ' that is the sale's client. With no site, HtmlText turns the missing name into an
            ' empty Site: line.
            If VSQ.Site IsNot VSQ.Sale.Client Then
                LinkDetail = LinkDetail & String.Format("<div><b>Site: {0}</b></div>", HtmlText(VSQ.Site?.DisplayName))
            End If
            LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Type: {0}</div>", HtmlText(VSQ.Sale.Category?.Title))
            LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Status: {0}</div>", HtmlText(VSQ.Sale.Status?.Title))
            LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Dealer: {0}</div>", HtmlText(VSQ.Sale.Dealer.TradingName))
            LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Sale Person: {0}</div>", HtmlText(If(VSQ.Sale.PrimaryDealerAssignment?.SalePerson?.Fullname, "nil")))
            LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Sale Date:  {0}</div>", VSQ.Sale.SaleDate.ToString("ddd dd-MMM-yy"))

            ' Build SQDetail
            Dim sb As New StringBuilder
            If VSQ.Site IsNot Nothing Then
                sb.AppendLine(String.Format("Site: {0}", VSQ.Site.DisplayName))
            End If
            If Not String.IsNullOrEmpty(VSQ.Category) Then
                sb.AppendLine(String.Format("SQ Category: {0}", VSQ.Category))
            End If
            sb.AppendLine()
            sb.AppendLine(String.Format("SQ Status: {0}", EnumHelper.GetEnumDescription(VSQ.Status)))
            sb.AppendLine(String.Format("SQ Status Changed: {0:ddd dd-MMM-yy}", VSQ.StatusLastChanged))
            ' Costs appear only when positive and statuses use their enum descriptions, so this
            ' detail differs from the plain-text body.
            If VSQ.UpfrontCosts > 0 Then sb.AppendLine(String.Format("Upfront Costs: {0:c0}", VSQ.UpfrontCosts))
            If VSQ.EPCosts > 0 Then sb.AppendLine(String.Format("EP Costs: {0:c0}", VSQ.EPCosts))
            sb.AppendLine(String.Format("Costs Approval Status: {0}", EnumHelper.GetEnumDescription(VSQ.CostApproval)))

            sb.AppendLine()
            If Not String.IsNullOrEmpty(VSQ.ConnectionDetail) Then
                sb.AppendLine("Connection Detail:")
                sb.AppendLine(VSQ.ConnectionDetail)
                sb.AppendLine()
            End If

            sb.AppendLine("Result Details:")
            If String.IsNullOrEmpty(VSQ.ResultDetails) Then
                sb.AppendLine("No result details")
            Else
                sb.AppendLine(VSQ.ResultDetails)
            End If
            sb.AppendLine()

            If Not String.IsNullOrEmpty(VSQ.Comments) Then
                sb.AppendLine("Comments: ")
                sb.AppendLine(VSQ.Comments)
                sb.AppendLine()
            End If

            ' Add Fields
            Mail.CustomFields.Add(New KeyValuePair(Of String, String)("SaleId", VSQ.Sale.ID.ToString))
            Mail.CustomFields.Add(New KeyValuePair(Of String, String)("LinkDetail", If(LinkDetail, "")))
            ' Encoding runs before newline replacement, so the inserted <BR> tags stay markup
            ' while any < or & in the text is escaped; for example, a<b followed by a line break
            ' becomes a&lt;b<BR>.
            Mail.CustomFields.Add(New KeyValuePair(Of String, String)("Note", HtmlText(sb.ToString).Replace(Environment.NewLine, HtmlBreak)))
            Mail.CustomFields.Add(New KeyValuePair(Of String, String)("AdditionalText", HtmlText(AdditionalText).Replace(Environment.NewLine, HtmlBreak)))
            Try
                If mailer Is Nothing Then
                    ' Falls back to the module's current client when no mailer is passed in.
                    mailer = CommunicationModule.CurrentBmsClient
                End If

                If mailer.SendEmail(Mail, 0) Then

                    Dim loadsession As Session

                    ' A session created through ISession is disposed at the end of this block; the
                    ' qualification's own session is left open.
                    If VSQ.ISession IsNot Nothing Then
                        loadsession = VSQ.ISession.CreateSession.This
                    Else
                        loadsession = VSQ.Session
                    End If

                    ' The note is created in the qualification's session and attached through the
                    ' sale's Notes collection. Its text is the caller's extra text and two blank
                    ' lines, followed by the same detail sent in the Note field.
                    Dim SQNote As Note = New Note(VSQ.Session)
                    SQNote.Category = Note.NoteCategoryEnum.NoteNotification

                    Dim HeadText As String = ""
                    If Not String.IsNullOrEmpty(AdditionalText) Then
                        HeadText = HeadText & AdditionalText & Environment.NewLine
                        HeadText = HeadText & Environment.NewLine
                        HeadText = HeadText & Environment.NewLine
                    End If
                    SQNote.Notes = HeadText & sb.ToString
                    ' Get session attached object
                    VSQ.Sale.Notes.Add(SQNote)
                    If VSQ.ISession IsNot Nothing Then loadsession.Dispose()
                Else

                    Throw New Exception("Server was unable to send email")
                End If
            Catch ex As Exception
                ' The not-sent exception thrown above is caught here too, so the caller sees
                ' Server error when trying to send email, Server was unable to send email, with no
                ' inner exception attached.
                Throw New Exception(String.Concat("Server error when trying to send email, ", ex.Message))
            End Try

            Return True
        End Function


        ''' <summary>
        ''' Sends a note notification. Template fields are added only when a setting supplies a
        ''' positive template id; otherwise the mail carries just the plain-text body.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function SendNotification(Note As Note, SendTo As List(Of EmailAddress), Optional AdditionalText As String = "", Optional Subject As String = "", Optional CreateNote As Boolean = False, Optional Urgent As Boolean = False, Optional mailer As IMailer = Nothing) As Boolean
            If SendTo Is Nothing OrElse SendTo.Count = 0 Then Throw New Exception("No recipients, unable to send")

            Dim Mail As New EmailMessage
            Const HtmlBreak As String = "<BR>"

            Mail.AddRecipients(SendTo)
            If Note.ISession Is Nothing Then
                Mail.From = New EmailAddress("BMS Server", "support@vendor.example")
            Else
                Mail.From = New EmailAddress(Note.ISession.GetCurrentUser.Fullname, Note.ISession.GetCurrentUser.EmailAddress)
            End If

            ' Prepare email
            If Not String.IsNullOrEmpty(Subject) Then
                Mail.Subject = Subject
            Else
                Mail.Subject = String.Format("{0}BMS Note Notification for: {1}", If(Urgent, "URGENT ", ""), Note.NoteTitle)
            End If
            If Urgent Then
                Mail.Priority = MailPriority.High
            End If

            Mail.Body = Note.GetNotificationText(AdditionalText)
            ' Reads NoteNotificationTemplateId from the first Setting found. With no Setting row,
            ' FirstOrDefault yields 0, which skips the whole template block.
            Dim TemplateId As Integer = (From s As Setting In Note.Session.Query(Of Setting) Select s.NoteNotificationTemplateId).FirstOrDefault
            If TemplateId > 0 Then
                Mail.TemplateId = TemplateId
                If Note.ISession IsNot Nothing Then
                    Mail.CustomFields.Add(New KeyValuePair(Of String, String)("NotificationFrom", HtmlText(Note.ISession.GetCurrentUser.DisplayName)))
                End If

                ' BuildFields
                Dim LinkDetail As String = ""
                ' LinkDetail always starts with the encoded title in bold; the indented sale lines
                ' follow only when the note belongs to a sale.
                LinkDetail = String.Format("<b>{0}</b>", HtmlText(Note.NoteTitle))
                If Note.Sale IsNot Nothing Then
                    LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Type: {0}</div>", HtmlText(Note.Sale.Category?.Title))
                    LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Status: {0}</div>", HtmlText(Note.Sale.Status?.Title))
                    LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Dealer: {0}</div>", HtmlText(Note.Sale.Dealer.TradingName))
                    LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Sale Person: {0}</div>", HtmlText(If(Note.Sale.PrimaryDealerAssignment?.SalePerson?.Fullname, "nil")))
                    LinkDetail = LinkDetail & String.Format("<div style=""text-indent: 15px"">Sale Date:  {0}</div>", Note.Sale.SaleDate.ToString("ddd dd-MMM-yy"))
                End If

                Dim NotificationDetail As New StringBuilder
                ' This detail is built as HTML, with each piece of user text encoded on its own so
                ' the <b> and <hr/> tags added here survive. That is why the whole string is not
                ' passed through HtmlText again when it becomes the Note field.
                NotificationDetail.AppendLine(String.Format("<b>Note created {0:ddd dd-MMM-yy HH:mm} by {1}</b>", Note.CreatedOn, HtmlText(Note.CreatedBy?.DisplayName)))
                NotificationDetail.AppendLine()
                NotificationDetail.AppendLine(HtmlText(Note.Notes))
                NotificationDetail.AppendLine()
                NotificationDetail.AppendLine()
                NotificationDetail.AppendLine()

                If Note.ParentNote IsNot Nothing Then
                    NotificationDetail.AppendLine("<b>The note is a reply to a thread, showing historic discussion below</b>")
                    NotificationDetail.AppendLine("<hr/>")
                    Dim Replies = (From n As Note In Note.ParentNote.Replies Order By n.CreatedOn Descending).ToList
                    For Each NoteReply As Note In Replies
                        If NoteReply IsNot Note Then
                            NotificationDetail.AppendLine(String.Format("<b>Reply created {0:ddd dd-MMM-yy HH:mm} by {1}</b>", NoteReply.CreatedOn, HtmlText(NoteReply.CreatedBy?.DisplayName)))
                            ' Uses Append rather than AppendLine, so the <hr/> follows straight
                            ' after the reply text.
                            NotificationDetail.Append(HtmlText(NoteReply.Notes))
                            NotificationDetail.AppendLine("<hr/>")
                        End If
                    Next

                    NotificationDetail.AppendLine(String.Format("<b>Original note created {0:ddd dd-MMM-yy HH:mm} by {1}</b>", Note.ParentNote.CreatedOn, HtmlText(Note.ParentNote.CreatedBy?.DisplayName)))
                    NotificationDetail.AppendLine(HtmlText(Note.ParentNote.Notes))
                    NotificationDetail.AppendLine()
                End If

                Mail.CustomFields.Add(New KeyValuePair(Of String, String)("LinkDetail", If(LinkDetail, "")))
                Mail.CustomFields.Add(New KeyValuePair(Of String, String)("Note", NotificationDetail.ToString.Replace(Environment.NewLine, HtmlBreak)))
                Mail.CustomFields.Add(New KeyValuePair(Of String, String)("AdditionalText", HtmlText(AdditionalText).Replace(Environment.NewLine, HtmlBreak)))

                Dim ReminderText As String = ""
                If Note.ReminderFor IsNot Nothing AndAlso Note.ReminderDue.HasValue Then
                    ReminderText = String.Format("A reminder {0} set for {1}", If(Note.ReminderDone, "was", "has been"), HtmlText(Note.ReminderFor?.Fullname))
                    Dim Overdue As String = ""
                    If Note.ReminderDue < Date.Now Then
                        ' Days truncates to whole days, so a reminder due 36 hours ago reads 1
                        ' days ago and one due in 10 hours reads 0 days time.
                        Overdue = String.Format("{0} days ago", Date.Now.Subtract(Note.ReminderDue.Value).Days)
                    Else
                        Overdue = String.Format("{0} days time", Note.ReminderDue.Value.Subtract(Date.Now).Days)
                    End If

                    ReminderText = String.Concat(ReminderText, String.Format("<br/>Reminder Due: {0} ({1})", Note.ReminderDue.Value.ToString("dddd d MMMM yyyy"), Overdue))
                    ReminderText = String.Concat(ReminderText, String.Format("<br/>Reminder Note: {0}", HtmlText(Note.ReminderAction)))
                    If Note.ReminderDone Then
                        ' Completion details are added only for a done reminder, taking who
                        ' completed it and when from ReminderDoneBy and ReminderDoneOn.
                        ReminderText = String.Concat(ReminderText, String.Format("<br/>Reminder was marked completed by {0} on {1}", HtmlText(Note.ReminderDoneBy.DisplayName), Note.ReminderDoneOn.Value.ToString("ddd dd-MMM-yy")))
                    End If

                End If
                ' Stays an empty string when no reminder is set (a recipient and a due date, as in
                ' the plain-text body), so the field is always present whenever a template is used.
                Mail.CustomFields.Add(New KeyValuePair(Of String, String)("ReminderText", ReminderText))
            End If

            Dim success As Boolean = False

            If mailer Is Nothing Then
                mailer = CommunicationModule.CurrentBmsClient
            End If

            Try
                ' Only the mailer call is wrapped here, so its exception is rethrown with the
                ' prefixed message and kept as the inner exception; a false result is handled
                ' further down without the prefix.
                success = mailer.SendEmail(Mail, 0)
            Catch ex As Exception
                Throw New Exception(String.Concat("Server error when trying to send email, ", ex.Message), ex)
            End Try

            If success Then
                Try
                    Dim loadsession As Session
                    ' A session created through ISession is disposed after the record is attached;
                    ' the note's own session is left open.
                    If Note.ISession IsNot Nothing Then
                        loadsession = Note.ISession.CreateSession.This
                    Else
                        loadsession = Note.Session
                    End If

                    Dim SentNote As Note = New Note(Note.Session)
                    SentNote.Category = Note.NoteCategoryEnum.NoteNotification
                    ' Recipients are joined with a semicolon and space in list order, so two
                    ' addresses a and b give a; b.
                    For Each recip As EmailAddress In SendTo
                        If SentNote.SentTo <> "" Then
                            SentNote.SentTo = SentNote.SentTo & "; "
                        End If
                        SentNote.SentTo = SentNote.SentTo & recip.ToString
                    Next

                    ' The new record points to the notified note as its parent, and its text
                    ' repeats the recipients followed by any extra text on a new line.
                    SentNote.ParentNote = Note
                    SentNote.Notes = String.Format("Notification sent to: {0} {1}", SentNote.SentTo, If(String.IsNullOrEmpty(AdditionalText), "", Environment.NewLine & AdditionalText))

                    ' Get session attached object
                    If Note.Sale IsNot Nothing Then Note.Sale.Notes.Add(SentNote)
                    ' Along with the sale above, the record is added to the Notes of each linked
                    ' job, project, client and dealer.
                    If Note.Job IsNot Nothing Then Note.Job.Notes.Add(SentNote)
                    If Note.Project IsNot Nothing Then Note.Project.Notes.Add(SentNote)
                    If Note.Client IsNot Nothing Then Note.Client.Notes.Add(SentNote)
                    If Note.Dealer IsNot Nothing Then Note.Dealer.Notes.Add(SentNote)
                    If Note.ISession IsNot Nothing Then loadsession.Dispose()

                Catch ex As Exception
                    ' A distinct message tells the caller the email already went out, so this
                    ' failure is not mistaken for a failed send.
                    Throw New Exception(("Email sent, however error occurred creating notification record, " & ex.Message), ex)
                End Try
            Else
                ' A false result from the mailer is thrown here, outside the try, so it carries no
                ' server-error prefix.
                Throw New Exception("Server was unable to send email")
            End If

            ' Reached only after both the send and the record creation succeed.
            Return True
        End Function

        ''' <summary>
        ''' Treats Nothing as an empty string before encoding, so every formatted field gets text
        ''' rather than a null.
        ''' </summary>
        Private Function HtmlText(value As String) As String
            Return System.Net.WebUtility.HtmlEncode(If(value, ""))
        End Function

    End Module
End Namespace
