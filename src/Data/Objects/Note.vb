Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' A note on a sale, job, project, client, dealer or user: its text, an optional reminder for a
    ''' user, and its place in a thread (ParentNote and Replies). Notification records are notes too
    ''' (SentTo holds the recipients).
    ''' </summary>
    <Persistent("tblNote")>
    Public Class Note
        Inherits BaseObject

        Public Enum NoteCategoryEnum
            General
            ''' <summary>A record of an email sent.</summary>
            Email
            ''' <summary>A record of a notification sent about a note or a service qualification.</summary>
            NoteNotification
        End Enum

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Category As NoteCategoryEnum
        ''' <summary>The text of the note.</summary>
        Public Property Notes As String
        ''' <summary>The recipients of a notification record, separated by "; ".</summary>
        Public Property SentTo As String

        ' what the note is about
        Public Property Sale As Sale
        Public Property Job As Job
        Public Property Project As Project
        Public Property Client As Client
        Public Property Dealer As Dealer
        Public Property User As User

        ' reminder
        Public Property ReminderFor As User
        Public Property ReminderDue As Date?
        Public Property ReminderAction As String
        Public Property ReminderDone As Boolean
        Public Property ReminderDoneBy As User
        Public Property ReminderDoneOn As Date?

        ''' <summary>The note this one replies to.</summary>
        Public Property ParentNote As Note

        <Association("ParentNote")>
        Public ReadOnly Property Replies As XPCollection(Of Note)
            Get
                Return GetCollection(Of Note)(NameOf(Replies))
            End Get
        End Property

        ''' <summary>What the note is about, e.g. "Sale 12 - Smith Pty Ltd"; a reply without a link of its own takes its thread's.</summary>
        Public ReadOnly Property NoteTitle As String
            Get
                If Sale IsNot Nothing Then Return Title("Sale", Sale.ID, Sale.Client?.DisplayName)
                If Job IsNot Nothing Then Return Title("Job", Job.ID, Job.DisplayName)
                If Project IsNot Nothing Then Return Title("Project", Project.ID, Project.DisplayName)
                If Client IsNot Nothing Then Return Title("Client", Client.ID, Client.DisplayName)
                If Dealer IsNot Nothing Then Return Title("Dealer", Dealer.ID, Dealer.TradingName)
                If User IsNot Nothing Then Return Title("User", User.ID, User.DisplayName)
                If ParentNote IsNot Nothing Then Return ParentNote.NoteTitle
                Return "Note"
            End Get
        End Property

        Private Shared Function Title(kind As String, id As Integer, name As String) As String
            If String.IsNullOrEmpty(name) Then Return $"{kind} {id}"
            Return $"{kind} {id} - {name}"
        End Function
    End Class
End Namespace
