Namespace Communication.SignalR
''' <summary>
''' A system message the hub passes to clients as it is.
''' </summary>
Public Class SystemMessageModel
    Public Property Message As String
End Class
End Namespace
