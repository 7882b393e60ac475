Namespace Core.Setting
    ''' <summary>
    ''' Inherited by IRemoteSiteSetting; tells whether a web proxy is used.
    ''' </summary>
    Public Interface IProxySetting
        ReadOnly Property UseWebProxy As Boolean
    End Interface
End Namespace
