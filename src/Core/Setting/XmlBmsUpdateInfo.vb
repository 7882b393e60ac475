Namespace Core.Setting
    ''' <summary>
    ''' Version numbers (CommonModule.GetVersionNumber form) of server and client, and where clients
    ''' download updates. A ProposedClientVersion above 0 becomes ClientCurrentVersion at the next
    ''' start (ServerSettingHelper.GetSettingsStore).
    ''' </summary>
    Public Class XmlBmsUpdateInfo
        Public Property ServerCurrentVersion As Long
        Public Property ClientCurrentVersion As Long
        Public Property ProposedClientVersion As Long
        Public Property BaseDownloadUrl As String
    End Class
End Namespace
