Namespace Core.Setting
    ''' <summary>
    ''' The server program itself. ServiceName names its status API:
    ''' net.pipe://localhost/expand/{ServiceName}/status (Server.GetLocalServerAPIUri).
    ''' </summary>
    Public Class XmlServerWindowsServiceSetting
        Implements IServiceSetting

        Public Property ServiceName As String = "ExpandBmsService"
        ''' <summary>KB</summary>
        Public Property ServiceMaxDataSize As Integer = 102400 Implements IServiceSetting.ServiceMaxDataSize
    End Class
End Namespace
