Namespace Data.Objects
    ''' <summary>The site's settings (Setting) as a plain object, sent to clients with the user's main info.</summary>
    <Serializable>
    Public Class SettingInfo
        Public Property AnnouncementText As String
        Public Property AnnouncementImportantText As String
        Public Property AutoAuthoriseClientHardware As Boolean
        Public Property NoteNotificationTemplateId As Integer
        Public Property TBSVendor As Integer
        Public Property TBSAllowImportPartsPrices As Boolean
    End Class
End Namespace
