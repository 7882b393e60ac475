Namespace Core.Setting
    ''' <summary>
    ''' Stored in the settings file as a site's HttpTransport and LiteHttpTransport entries.
    ''' </summary>
    Public Class XmlTransportSetting
        Implements ITransportSetting

        Public Property Address As String Implements ITransportSetting.Address
        Public Property Port As Integer Implements ITransportSetting.Port
    End Class
End Namespace
