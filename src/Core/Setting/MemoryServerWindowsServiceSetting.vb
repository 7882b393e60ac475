Namespace Core.Setting
    ''' <summary>
    ''' Service settings held in memory only, with the defaults of the XML class (BindingHelper
    ''' uses one when it gets no setting).
    ''' </summary>
    Public Class MemoryServerWindowsServiceSetting
        Inherits XmlServerWindowsServiceSetting
    End Class
End Namespace
