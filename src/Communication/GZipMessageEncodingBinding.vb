Imports System.IO
Imports System.IO.Compression
Imports System.ServiceModel.Channels
Imports System.Xml

Namespace Communication
''' <summary>
''' Message encoding that gzips what an inner encoding (text by default) writes, and unzips before
''' the inner encoding reads. GZipMessageEncodingBindingElementImporter adds it for the gzip policy
''' assertion.
''' </summary>
Public Class GZipMessageEncodingBinding
    Inherits MessageEncodingBindingElement

    ''' <summary>
    ''' The wrapped encoding does the real reading and writing; the message version and reader
    ''' quotas are always taken from it, and this class only adds gzip around its bytes.
    ''' </summary>
    Private fInner As MessageEncodingBindingElement

    Public Sub New()
        Me.New(New TextMessageEncodingBindingElement())
    End Sub

    Public Sub New(ByVal InnerEncoding As MessageEncodingBindingElement)
        fInner = InnerEncoding
    End Sub

    Public Overrides Property MessageVersion As MessageVersion
        Get
            Return fInner.MessageVersion
        End Get
        Set(value As MessageVersion)
            fInner.MessageVersion = value
        End Set
    End Property

    Public Overrides Function CreateMessageEncoderFactory() As MessageEncoderFactory
        Return New GZipMessageEncoderFactory(fInner.CreateMessageEncoderFactory())
    End Function

    Public Overrides Function Clone() As BindingElement
        ' The inner element is cloned too, so a cloned binding never shares or changes the
        ' original's inner settings.
        Return New GZipMessageEncodingBinding(CType(fInner.Clone(), MessageEncodingBindingElement))
    End Function

    Public Overrides Function GetProperty(Of T As Class)(context As BindingContext) As T
        ' Reader quotas belong to the inner element because it parses the unzipped XML; any other
        ' property is answered by the base class.
        If GetType(T) Is GetType(XmlDictionaryReaderQuotas) Then Return fInner.GetProperty(Of T)(context)
        Return MyBase.GetProperty(Of T)(context)
    End Function

    ' The transport finds the encoder among the binding parameters.
    Public Overrides Function BuildChannelFactory(Of TChannel)(context As BindingContext) As IChannelFactory(Of TChannel)
        context.BindingParameters.Add(Me)
        Return context.BuildInnerChannelFactory(Of TChannel)()
    End Function

    Public Overrides Function BuildChannelListener(Of TChannel As {Class, IChannel})(context As BindingContext) As IChannelListener(Of TChannel)
        context.BindingParameters.Add(Me)
        Return context.BuildInnerChannelListener(Of TChannel)()
    End Function

    Public Overrides Function CanBuildChannelListener(Of TChannel As {Class, IChannel})(context As BindingContext) As Boolean
        context.BindingParameters.Add(Me)
        Return context.CanBuildInnerChannelListener(Of TChannel)()
    End Function
End Class

''' <summary>
''' Builds one GZipMessageEncoder around the inner factory's encoder when the factory is created,
''' and hands out that same instance every time Encoder is read.
''' </summary>
Friend Class GZipMessageEncoderFactory
    Inherits MessageEncoderFactory

    Private fEncoder As MessageEncoder

    Public Sub New(ByVal InnerFactory As MessageEncoderFactory)
        fEncoder = New GZipMessageEncoder(InnerFactory.Encoder)
    End Sub

    Public Overrides ReadOnly Property Encoder As MessageEncoder
        Get
            Return fEncoder
        End Get
    End Property

    Public Overrides ReadOnly Property MessageVersion As MessageVersion
        Get
            Return fEncoder.MessageVersion
        End Get
    End Property
End Class

Friend Class GZipMessageEncoder
    Inherits MessageEncoder

    ''' <summary>
    ''' ContentType and MediaType both report this value; the contentType passed to ReadMessage is
    ''' never checked against it.
    ''' </summary>
    Private Const GZipContentType As String = "application/x-gzip"
    Private fInner As MessageEncoder

    Public Sub New(ByVal Inner As MessageEncoder)
        fInner = Inner
    End Sub

    Public Overrides ReadOnly Property ContentType As String
        Get
            Return GZipContentType
        End Get
    End Property

    Public Overrides ReadOnly Property MediaType As String
        Get
            Return GZipContentType
        End Get
    End Property

    Public Overrides ReadOnly Property MessageVersion As MessageVersion
        Get
            Return fInner.MessageVersion
        End Get
    End Property

    ''' <summary>
    ''' Buffered read: the whole buffer is unzipped into memory, the incoming pooled array is handed
    ''' back to the pool, and the plain bytes are copied into a new pooled array for the inner
    ''' encoder.
    ''' </summary>
    Public Overrides Function ReadMessage(buffer As ArraySegment(Of Byte), bufferManager As BufferManager, contentType As String) As Message
        Dim data As Byte()
        Using zipped As New MemoryStream(buffer.Array, buffer.Offset, buffer.Count),
              gz As New GZipStream(zipped, CompressionMode.Decompress),
              plain As New MemoryStream()
            gz.CopyTo(plain)
            data = plain.ToArray()
        End Using
        bufferManager.ReturnBuffer(buffer.Array)

        ' TakeBuffer may return a larger array than asked for. For example, 1,000 zipped bytes
        ' that unzip to 4,000 bytes may land in an 8,192-byte array, so the segment gives the
        ' length 4,000 explicitly.
        Dim pooled = bufferManager.TakeBuffer(data.Length)
        Array.Copy(data, pooled, data.Length)
        Dim msg = fInner.ReadMessage(New ArraySegment(Of Byte)(pooled, 0, data.Length), bufferManager)
        ' Marks the message as read by this gzip encoder rather than by the inner one it was
        ' passed to.
        msg.Properties.Encoder = Me
        Return msg
    End Function

    Public Overrides Function ReadMessage(stream As Stream, maxSizeOfHeaders As Integer, contentType As String) As Message
        ' leaveOpen is True so that disposing the gzip stream never closes the transport's stream;
        ' the inner encoder reads and unzips from it as it goes.
        Dim gz As New GZipStream(stream, CompressionMode.Decompress, True)
        Return fInner.ReadMessage(gz, maxSizeOfHeaders)
    End Function

    Public Overrides Function WriteMessage(message As Message, maxMessageSize As Integer, bufferManager As BufferManager, messageOffset As Integer) As ArraySegment(Of Byte)
        ' The inner encoder writes at offset 0 because the caller's offset applies only to the
        ' compressed bytes placed in the final buffer.
        Dim plain = fInner.WriteMessage(message, maxMessageSize, bufferManager, 0)
        Dim data As Byte()
        Using zipped As New MemoryStream()
            Using gz As New GZipStream(zipped, CompressionMode.Compress, True)
                gz.Write(plain.Array, plain.Offset, plain.Count)
            End Using
            data = zipped.ToArray()
        End Using
        ' The plain pooled buffer is returned only after its bytes have been compressed into the
        ' memory stream.
        bufferManager.ReturnBuffer(plain.Array)

        ' The caller's offset is reserved in front of the data. For example, offset 32 and 500
        ' compressed bytes take a buffer of at least 532 bytes, copy the data to index 32, and
        ' return the segment (32, 500).
        Dim pooled = bufferManager.TakeBuffer(messageOffset + data.Length)
        Array.Copy(data, 0, pooled, messageOffset, data.Length)
        Return New ArraySegment(Of Byte)(pooled, messageOffset, data.Length)
    End Function

    Public Overrides Sub WriteMessage(message As Message, stream As Stream)
        ' Disposing the gzip stream writes its trailer; leaveOpen keeps the transport stream open,
        ' and Flush then pushes the finished bytes out.
        Using gz As New GZipStream(stream, CompressionMode.Compress, True)
            fInner.WriteMessage(message, gz)
        End Using
        stream.Flush()
    End Sub
End Class
End Namespace
