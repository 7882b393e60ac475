Namespace Data.Objects
    ''' <summary>
    ''' Who an announcement goes to (Announcement.Recipients): Type "A" all users, "D" the users of the
    ''' dealer with key Id, "U" the user with key Id, "S" sales persons, "T" technicians, "C" accounts
    ''' officers, "O" sales coordinators, "P" dealer principals.
    ''' </summary>
    <Serializable>
    Public Class AnnouncementRecipient
        Public Property Type As String
        Public Property Id As Integer
    End Class
End Namespace
