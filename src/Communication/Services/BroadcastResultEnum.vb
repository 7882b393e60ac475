' Result of BroadcastAnnouncementViaEmail: queued for email, already broadcast, or error.
Namespace Communication.Services
    Public Enum BroadcastResultEnum
        SubmittedToEmailQueue
        AlreadyBroadcast
        ErrorOccurred
    End Enum
End Namespace
