' Holds an outgoing email's addresses, content, attachments and priority, and turns it into either
' a MimeKit MimeMessage or a System.Net.Mail MailMessage. Both constructors call Init first, so
' the recipient and attachment lists exist before anything is added. Recipients reach To, Cc or
' Bcc through AddRecipients or through the lists directly. The Priority setter keeps the MimeKit
' priority values in step, so either conversion carries the same urgency. Template headers and
' custom fields reach only the MimeKit conversion.
Imports System.ServiceModel
Imports Expand.Communication.Services
Imports MimeKit
Imports Newtonsoft.Json.Linq
Namespace Communication
''' <summary>
''' An Email to be sent. To is always needed and depending on the mail component, cc and bcc are optional.
''' </summary>
<Serializable()>
Public Class EmailMessage
    ''' <summary>
    ''' Entry point if From, To, Subject and Body arent specified.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' This will set the From, To, Subject, Body, IsBodyHtml and UserId.
    ''' </summary>
    Public Sub New(FromEmailAddress As String, ToEmailAddress As String, ByVal Subject As String, ByVal Body As String, ByVal UserId As Integer)
        ' Init must run before the To list is used, otherwise Add would be called on Nothing.
        Init()
        Me.To.Add(New EmailAddress(ToEmailAddress))
        Me.From = New EmailAddress(FromEmailAddress)
        Me.Subject = Subject
        Me.Body = Body
        Me.IsBodyHtml = False
        Me.UserId = UserId
    End Sub
    ''' <summary>
    ''' Sorts each address by its recipient type: an EmailRecipient goes to the list for its own
    ''' Type, any other EmailAddress goes to To, and Nothing entries are skipped. The Recipients
    ''' list itself must not be Nothing, or For Each throws.
    ''' </summary>
    Public Sub AddRecipients(ByVal Recipients As List(Of EmailAddress))
        For Each addr In Recipients
            If addr IsNot Nothing Then

                Dim recipientType = EmailRecipient.RecipientTypes.To
                If TypeOf addr Is EmailRecipient Then
                    recipientType = CType(addr, EmailRecipient).Type
                End If

                Select Case recipientType
                    Case EmailRecipient.RecipientTypes.To
                        Me.To.Add(addr)
                    Case EmailRecipient.RecipientTypes.Cc
                        Me.Cc.Add(addr)
                    Case EmailRecipient.RecipientTypes.Bcc
                        Me.Bcc.Add(addr)
                End Select

            End If
        Next
    End Sub
    ''' <summary>
    ''' Replaces all four lists with empty ones, so calling it later drops any recipients and
    ''' attachments already added; CustomFields is left as it is.
    ''' </summary>
    Public Sub Init()
        Me.To = New List(Of EmailAddress)()
        Me.Cc = New List(Of EmailAddress)()
        Me.Bcc = New List(Of EmailAddress)()
        Me.Attachments = New List(Of EmailAttachment)()
    End Sub

    ''' <summary>
    ''' Neither conversion below reads MessageId, LinkId or UserId.
    ''' </summary>
    Public Property MessageId As Guid

    Public Property LinkId As Guid

    ''' <summary>
    ''' From must be set before calling. Priority comes from MimePriority and MimeXPriority, which
    ''' the Priority setter keeps in step.
    ''' </summary>
    Public Function ToMimeEmail() As MimeMessage
        Dim message As New MimeMessage()
        message.From.Add(Me.From.ToMimeEmailAddress())
        Me.To.ForEach(Sub(addr) message.To.Add(addr.ToMimeEmailAddress()))
        Me.Cc.ForEach(Sub(addr) message.Cc.Add(addr.ToMimeEmailAddress()))
        Me.Bcc.ForEach(Sub(addr) message.Bcc.Add(addr.ToMimeEmailAddress()))
        message.Priority = Me.MimePriority
        message.XPriority = Me.MimeXPriority
        message.Subject = Me.Subject

        ' A TemplateId of zero or less adds no template headers. Otherwise CustomFields are
        ' written as one compact JSON object, so the pairs (name, Ann) and (code, 7) become
        ' {"name":"Ann","code":"7"}; two fields with the same key make JObject.Add throw.
        If Me.TemplateId > 0 Then
            message.Headers.Add("X-MJ-TEMPLATEID", Me.TemplateId.ToString())
            message.Headers.Add("X-MJ-TEMPLATELANGUAGE", "1")
            message.Headers.Add("X-MAILJET-TRACKOPEN", "1")
            message.Headers.Add("X-MJ-TEMPLATEERRORREPORTING", "template-errors@mail.example")
            Dim vars As New JObject()
            For Each v In Me.CustomFields
                vars.Add(New JProperty(v.Key, v.Value))
            Next
            message.Headers.Add("X-MJ-VARS", vars.ToString(Newtonsoft.Json.Formatting.None))
        End If

        Dim builder As New BodyBuilder
        ' The body goes into exactly one part, HTML or plain text, never both.
        If Me.IsBodyHtml Then
            builder.HtmlBody = Me.Body
        Else
            builder.TextBody = Me.Body
        End If

        Me.Attachments.ForEach(Sub(att)
                                   ' Each attachment's MimeType must parse as a content type, or
                                   ' ContentType.Parse throws.
                                   builder.Attachments.Add(att.Name, att.GetAttachmentBytes(), ContentType.Parse(att.MimeType))
                               End Sub)
        message.Body = builder.ToMessageBody
        Return message
    End Function
    ''' <summary>
    ''' Template headers and CustomFields are not carried into this form; the caller owns the
    ''' returned MailMessage and should dispose it.
    ''' </summary>
    Public Function ToNetEmail() As System.Net.Mail.MailMessage
        Dim message As New System.Net.Mail.MailMessage()
        message.From = Me.From.ToNetEmailAddress()
        Me.To.ForEach(Sub(addr) message.To.Add(addr.ToNetEmailAddress))
        Me.Cc.ForEach(Sub(addr) message.CC.Add(addr.ToNetEmailAddress))
        Me.Bcc.ForEach(Sub(addr) message.Bcc.Add(addr.ToNetEmailAddress))
        message.Priority = Me.Priority
        message.Subject = Me.Subject
        message.Body = Me.Body
        message.IsBodyHtml = Me.IsBodyHtml
        ' Asks the server to report only failed deliveries.
        message.DeliveryNotificationOptions = Net.Mail.DeliveryNotificationOptions.OnFailure
        Me.Attachments.ForEach(Sub(Attachment)
                                   message.Attachments.Add(Attachment.ToNetAttachment())
                               End Sub)
        Return message
    End Function

    Public Property Attachments As List(Of EmailAttachment)

    Public Property Bcc As List(Of EmailAddress)

    Public Property Body As String

    Public Property Cc As List(Of EmailAddress)

    ''' <summary>
    ''' Created on first read, so the getter never returns Nothing, even after being set to Nothing.
    ''' </summary>
    Public Property CustomFields() As List(Of KeyValuePair(Of String, String))
        Get
            If fCustomFields Is Nothing Then
                fCustomFields = New List(Of KeyValuePair(Of String, String))
            End If
            Return fCustomFields
        End Get
        Set(value As List(Of KeyValuePair(Of String, String)))
            fCustomFields = value
        End Set
    End Property

    Private fCustomFields As List(Of KeyValuePair(Of String, String))

    Public Property From As EmailAddress

    Public Property IsBodyHtml As Boolean

    ''' <summary>
    ''' Setting this or MimeXPriority directly does not update Priority, so ToMimeEmail and
    ''' ToNetEmail can then disagree.
    ''' </summary>
    Public Property MimePriority As MessagePriority = MessagePriority.Normal

    Public Property MimeXPriority As XMessagePriority
        Get
            Return fMimeXPriority
        End Get
        Set(value As XMessagePriority)
            fMimeXPriority = value
        End Set
    End Property

    Private fMimeXPriority As XMessagePriority = XMessagePriority.Normal

    Public Property Priority As Net.Mail.MailPriority
        Get
            Return fPriority
        End Get
        Set(value As Net.Mail.MailPriority)
            fPriority = value
            ' Maps each case to a MimeKit pair, for example High to Urgent and Highest; a value
            ' outside these three cases leaves the MimeKit priorities unchanged.
            Select Case value
                Case Net.Mail.MailPriority.Normal
                    Me.MimePriority = MessagePriority.Normal
                    Me.MimeXPriority = XMessagePriority.Normal
                Case Net.Mail.MailPriority.Low
                    Me.MimePriority = MessagePriority.NonUrgent
                    Me.MimeXPriority = XMessagePriority.Low
                Case Net.Mail.MailPriority.High
                    Me.MimePriority = MessagePriority.Urgent
                    Me.MimeXPriority = XMessagePriority.Highest
            End Select
        End Set
    End Property
    Private fPriority As Net.Mail.MailPriority = Net.Mail.MailPriority.Normal

    Public Property Subject As String

    Public Property TemplateId As Integer

    Public Property [To] As List(Of EmailAddress)

    Public Property UserId As Integer
End Class
End Namespace
