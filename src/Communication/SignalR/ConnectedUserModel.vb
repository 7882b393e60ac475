Namespace Communication.SignalR
''' <summary>
''' What hub clients are told about a connected user (ConnectedUser.ToModel).
''' </summary>
Public Class ConnectedUserModel
    Public Property Username As String
    Public Property Dealer As String
    Public Property Initials As String
    Public Property Fullname As String
    Public Property Position As String
    Public Property Email As String
    Public Property Phone As String
    Public Property Mobile As String
End Class
End Namespace
