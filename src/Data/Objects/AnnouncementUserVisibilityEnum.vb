Namespace Data.Objects
    ''' <summary>The roles of users an announcement is broadcast to (Announcement.UserVisibility); none means every role.</summary>
    <Flags>
    Public Enum AnnouncementUserVisibilityEnum
        None = 0
        SalesPerson = 1
        SalesCoordinator = 2
        AccountsOfficer = 4
        DealerPrincipal = 8
    End Enum
End Namespace
