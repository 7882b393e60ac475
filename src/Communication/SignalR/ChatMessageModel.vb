Namespace Communication.SignalR
''' <summary>
''' A chat message sent through the hub: to one user (ToUser) or to a group chat (ToGroup other
''' than Guid.Empty).
''' </summary>
Public Class ChatMessageModel
    Public Property From As String
    Public Property ToUser As String
    Public Property ToGroup As Guid
    Public Property Message As String
    Public Property Sent As Date
End Class
End Namespace
