Namespace Data.Objects
    ''' <summary>
    ''' A filter of an announcement's broadcast (Announcement.Filter): Type "U" the user with key ID,
    ''' "D" the dealer, "DG" the dealer group, "DC" the dealer category, "DV" the manufacturer dealers
    ''' sell for. Filters of one type add up; filters of different types all apply.
    ''' </summary>
    <Serializable>
    Public Class AnnouncementFilter
        Public Property Type As String
        Public Property ID As Integer
    End Class
End Namespace
