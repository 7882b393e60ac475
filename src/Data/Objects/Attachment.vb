Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' A file attached to an object (LinkType and LinkID name it). The file is stored under
    ''' attachments\{type}\{link id}\ with the file name of FileLocation; Name and FileExtension give
    ''' the name it is shown and saved locally under.
    ''' </summary>
    <Persistent("tblAttachment")>
    Public Class Attachment
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property LinkType As AttachmentType
        Public Property LinkID As Integer
        Public Property FileLocation As String
        Public Property Name As String
        ''' <summary>The extension with its leading dot, e.g. ".pdf".</summary>
        Public Property FileExtension As String
    End Class
End Namespace
