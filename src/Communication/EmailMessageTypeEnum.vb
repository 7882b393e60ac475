' Kinds of email message: standard, notification or announcement broadcast.
Namespace Communication
    Public Enum EmailMessageTypeEnum
        Standard
        Notification
        AnnouncementBroadcast
    End Enum
End Namespace
