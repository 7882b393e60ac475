' Describes one attachment file for the IFileInfo contract. It keeps the attachment type, link id
' and stored remote file name, plus a local name split into a base name and an extension. The
' attachment constructor takes the remote name from the storage location, makes the display name
' safe for local use and copies the attachment's extension. The other constructor derives both
' local parts from the remote name. Both path methods place files under attachments, then the
' numeric type value, then the link id.
Imports System.IO
Imports Expand.Data
Imports Expand.Extensions

Namespace Communication
Public Class AttachmentFileInfo
    Implements Expand.Core.IFileInfo
    Private fExtension As String
    Private fFileName As String
    Private fAttachmentType As AttachmentType
    Private fLinkId As Integer
    Private fRemoteFileName As String

    Sub New(attachment As Objects.Attachment)
        fAttachmentType = attachment.LinkType
        fLinkId = attachment.LinkID
        fRemoteFileName = Path.GetFileName(attachment.FileLocation)
        fFileName = attachment.Name.ToSafeFileName
        fExtension = attachment.FileExtension
    End Sub

    Sub New(AttachmentType As AttachmentType, LinkId As Integer, RemoteFileName As String)
        fAttachmentType = AttachmentType
        fLinkId = LinkId
        fRemoteFileName = RemoteFileName
        ' Path.GetExtension keeps the dot, so "report.pdf" gives FileName "report" and Extension
        ' ".pdf", and joining them restores the remote name.
        fFileName = Path.GetFileNameWithoutExtension(RemoteFileName)
        fExtension = Path.GetExtension(RemoteFileName)
    End Sub

    Public ReadOnly Property AttachmentType As AttachmentType
        Get
            Return fAttachmentType
        End Get
    End Property

    Public ReadOnly Property LinkId As Integer
        Get
            Return fLinkId
        End Get
    End Property

    Public Property RemoteFileName As String Implements Expand.Core.IFileInfo.RemoteFileName
        Get
            Return fRemoteFileName
        End Get

        Set(value As String)
            fRemoteFileName = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return fFileName
        End Get
        Set(value As String)
            fFileName = value
        End Set
    End Property

    Public Property Extension As String
        Get
            Return fExtension
        End Get
        Set(value As String)
            fExtension = value
        End Set
    End Property

    Public Function GetRelativePath() As String Implements Expand.Core.IFileInfo.GetRelativePath
        ' RemoteFileName is used unchanged, so this path matches the name the file is stored under
        ' even when the local FileName differs.
        Return Path.Combine("attachments", CInt(AttachmentType), LinkId, RemoteFileName)
    End Function

    Public Function GetLocalRelativePath() As String Implements Expand.Core.IFileInfo.GetLocalRelativePath
        ' Extension is appended after Combine so it joins the last segment rather than becoming a
        ' segment of its own; type value 3, link 42, "report" and ".pdf" give
        ' attachments\3\42\report.pdf on Windows.
        Return Path.Combine("attachments", CInt(AttachmentType), LinkId, FileName) & Extension
    End Function

    Public Function GetTitle() As String Implements Expand.Core.IFileInfo.GetTitle
        Return String.Concat(AttachmentType.ToString, " # ", LinkId)
    End Function
End Class
End Namespace
