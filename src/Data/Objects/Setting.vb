Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>The site's settings: the single row of tblSettings.</summary>
    <Persistent("tblSettings")>
    Public Class Setting
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>The text of every broadcast announcement mail.</summary>
        Public Property AnnouncementText As String
        ''' <summary>The text added to the mail of an important announcement.</summary>
        Public Property AnnouncementImportantText As String
        ''' <summary>Registered client machines are authorised at once (by the bms.system user).</summary>
        Public Property AutoAuthoriseClientHardware As Boolean
        ''' <summary>The mail template of note notifications; 0 for none.</summary>
        Public Property NoteNotificationTemplateId As Integer
        ''' <summary>The key of the Vendor that materials imported from PRITETRO are filed under.</summary>
        Public Property TBSVendor As Integer
        ''' <summary>Parts created by the PRITETRO import take the cost and sell prices of the site's parts.</summary>
        Public Property TBSAllowImportPartsPrices As Boolean

        ''' <summary>The settings as a plain object to send to a client.</summary>
        Public Function ToSettingInfo() As SettingInfo
            Return New SettingInfo With {
                .AnnouncementText = AnnouncementText,
                .AnnouncementImportantText = AnnouncementImportantText,
                .AutoAuthoriseClientHardware = AutoAuthoriseClientHardware,
                .NoteNotificationTemplateId = NoteNotificationTemplateId,
                .TBSVendor = TBSVendor,
                .TBSAllowImportPartsPrices = TBSAllowImportPartsPrices}
        End Function
    End Class
End Namespace
