Namespace Core.Setting
    ''' <summary>
    ''' The settings of the server program: version information, the Windows service and its sites.
    ''' </summary>
    Public Interface IServerSettingStore
        ReadOnly Property UpdateInfo As XmlBmsUpdateInfo
        ReadOnly Property Service As XmlServerWindowsServiceSetting
        ReadOnly Property Sites As List(Of XmlServerSiteSetting)
        ''' <summary>Reads the settings again from where they came from.</summary>
        Function Reload() As IServerSettingStore
    End Interface
End Namespace
