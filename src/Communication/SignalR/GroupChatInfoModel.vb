Namespace Communication.SignalR
''' <summary>
''' Group chat information handed to client-side group chat events.
''' </summary>
Public Class GroupChatInfoModel
End Class
End Namespace
