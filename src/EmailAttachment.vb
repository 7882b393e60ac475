' Keeps an attachment's content as a base64 string so the object can be serialized. The
' constructors read a whole stream and encode it. The two methods decode it back, either to raw
' bytes or to a System.Net.Mail attachment.
Imports System.IO
Imports MimeKit

<Serializable>
Public Class EmailAttachment
    Public Property Name As String
    Public Property MimeType As String
    Public Property EncodedAttachment As String = Nothing

    Public Function GetAttachmentBytes() As Byte()
        ' Throws ArgumentNullException while EncodedAttachment is still Nothing, which is its
        ' state after the parameterless constructor.
        Return Convert.FromBase64String(Me.EncodedAttachment)
    End Function

    Public Function ToNetAttachment() As Net.Mail.Attachment
        ' Decodes again on every call and hands the MemoryStream to the Attachment as its content
        ' stream rather than disposing it here.
        Dim ms As New MemoryStream(Convert.FromBase64String(Me.EncodedAttachment))
        Return New System.Net.Mail.Attachment(ms, Me.Name, Me.MimeType)
    End Function

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads the whole stream from its start, until all of it has come; CInt throws
    ''' OverflowException when the length exceeds Integer.MaxValue.
    ''' </summary>
    Public Sub New(AttachmentStream As Stream, FileName As String, MimeType As String)
        AttachmentStream.Position = 0
        Dim ByteArray = New BinaryReader(AttachmentStream).ReadBytes(CInt(AttachmentStream.Length))
        Me.EncodedAttachment = Convert.ToBase64String(ByteArray)
        Me.Name = FileName
        Me.MimeType = MimeType
    End Sub

    Public Sub New(AttachmentStream As Stream, FileName As String)
        AttachmentStream.Position = 0
        Dim ByteArray = New BinaryReader(AttachmentStream).ReadBytes(CInt(AttachmentStream.Length))
        Me.EncodedAttachment = Convert.ToBase64String(ByteArray)
        Me.Name = FileName
        ' The MIME type comes from MimeKit's lookup on the file name's extension, not from the
        ' caller.
        Me.MimeType = MimeTypes.GetMimeType(FileName)
    End Sub

End Class
