Namespace Communication.SignalR
''' <summary>
''' A system message the hub passes to clients as it is.
''' </summary>
Public Class SystemMessageModel
End Class
End Namespace
