Namespace Core.Setting
    ''' <summary>
    ''' Host name or IP address and port of an endpoint.
    ''' </summary>
    Public Interface ITransportSetting
        ReadOnly Property Address As String
        ReadOnly Property Port As Integer
    End Interface
End Namespace
