' Stand-in for Noemax WCF-Xtensions (Noemax.WCFX.Channels), a commercial WCF extension library that no
' package registry serves. This is a plain stand-in, not the product: it declares only the binding
' elements and members that src/Communication/BindingHelper.vb sets, each built on the nearest WCF
' binding element so that the bindings BindingHelper puts together are valid WCF bindings:
'   LiteHttp(s)TransportBindingElement -> WCF's Http(s)TransportBindingElement;
'   JsonRpcMessageEncodingBindingElement -> WCF's text encoding (no JSON-RPC);
'   FiMessageEncodingBindingElement -> WCF's binary encoding (no Fast Infoset);
'   ContentNegotiationBindingElement -> passes everything through to the element below it.
' Writer profile, vocabulary and compression settings are kept, not acted on.
Imports System.ServiceModel.Channels
Imports System.Xml

Namespace Noemax.WCFX.Channels

    Public Enum FastInfosetWriterProfile
        GZip
    End Enum

    Public Enum SmartCompressionMode
        Enabled
    End Enum

    <Flags>
    Public Enum CompressionAlgorithms
        GZip = 1
    End Enum

    ''' <summary>A message encoding that hands all work to a WCF encoding element it wraps.</summary>
    Public MustInherit Class WrappedMessageEncodingBindingElement
        Inherits MessageEncodingBindingElement

        Protected ReadOnly Inner As MessageEncodingBindingElement

        Protected Sub New(inner As MessageEncodingBindingElement)
            Me.Inner = inner
        End Sub

        Public Overrides Property MessageVersion As MessageVersion
            Get
                Return Inner.MessageVersion
            End Get
            Set(value As MessageVersion)
                Inner.MessageVersion = value
            End Set
        End Property

        Public Overrides Function CreateMessageEncoderFactory() As MessageEncoderFactory
            Return Inner.CreateMessageEncoderFactory()
        End Function

        Public Overrides Function BuildChannelFactory(Of TChannel)(context As BindingContext) As IChannelFactory(Of TChannel)
            context.BindingParameters.Add(Me)
            Return context.BuildInnerChannelFactory(Of TChannel)()
        End Function

        Public Overrides Function CanBuildChannelFactory(Of TChannel)(context As BindingContext) As Boolean
            context.BindingParameters.Add(Me)
            Return context.CanBuildInnerChannelFactory(Of TChannel)()
        End Function

        Public Overrides Function BuildChannelListener(Of TChannel As {Class, IChannel})(context As BindingContext) As IChannelListener(Of TChannel)
            context.BindingParameters.Add(Me)
            Return context.BuildInnerChannelListener(Of TChannel)()
        End Function

        Public Overrides Function CanBuildChannelListener(Of TChannel As {Class, IChannel})(context As BindingContext) As Boolean
            context.BindingParameters.Add(Me)
            Return context.CanBuildInnerChannelListener(Of TChannel)()
        End Function

        Public Overrides Function GetProperty(Of T As Class)(context As BindingContext) As T
            If GetType(T) Is GetType(XmlDictionaryReaderQuotas) Then Return Inner.GetProperty(Of T)(context)
            Return MyBase.GetProperty(Of T)(context)
        End Function
    End Class

    Public Class JsonRpcMessageEncodingBindingElement
        Inherits WrappedMessageEncodingBindingElement

        Public Sub New()
            MyBase.New(New TextMessageEncodingBindingElement())
        End Sub

        Protected Sub New(elementToBeCloned As JsonRpcMessageEncodingBindingElement)
            MyBase.New(CType(elementToBeCloned.Inner.Clone(), MessageEncodingBindingElement))
        End Sub

        Public Overrides Function Clone() As BindingElement
            Return New JsonRpcMessageEncodingBindingElement(Me)
        End Function
    End Class

    Public Class FiMessageEncodingBindingElement
        Inherits WrappedMessageEncodingBindingElement

        Public Sub New()
            MyBase.New(New BinaryMessageEncodingBindingElement())
        End Sub

        Protected Sub New(elementToBeCloned As FiMessageEncodingBindingElement)
            MyBase.New(CType(elementToBeCloned.Inner.Clone(), MessageEncodingBindingElement))
            WriterProfile = elementToBeCloned.WriterProfile
            MaxVocabularyStringLength = elementToBeCloned.MaxVocabularyStringLength
        End Sub

        Public Property WriterProfile As FastInfosetWriterProfile

        Public Property MaxVocabularyStringLength As Integer

        Public ReadOnly Property ReaderQuotas As XmlDictionaryReaderQuotas
            Get
                Return DirectCast(Inner, BinaryMessageEncodingBindingElement).ReaderQuotas
            End Get
        End Property

        Public Overrides Function Clone() As BindingElement
            Return New FiMessageEncodingBindingElement(Me)
        End Function
    End Class

    Public Class ContentNegotiationBindingElement
        Inherits BindingElement

        Public Sub New()
        End Sub

        Protected Sub New(elementToBeCloned As ContentNegotiationBindingElement)
            CompressionMode = elementToBeCloned.CompressionMode
            CompressionLevel = elementToBeCloned.CompressionLevel
            CompressionAlgorithms = elementToBeCloned.CompressionAlgorithms
            CompressionThreshold = elementToBeCloned.CompressionThreshold
        End Sub

        Public Property CompressionMode As SmartCompressionMode
        Public Property CompressionLevel As Integer
        Public Property CompressionAlgorithms As CompressionAlgorithms
        Public Property CompressionThreshold As Integer

        Public Overrides Function Clone() As BindingElement
            Return New ContentNegotiationBindingElement(Me)
        End Function

        Public Overrides Function GetProperty(Of T As Class)(context As BindingContext) As T
            Return context.GetInnerProperty(Of T)()
        End Function
    End Class

    Public Class LiteHttpTransportBindingElement
        Inherits HttpTransportBindingElement

        Public Sub New()
        End Sub

        Protected Sub New(elementToBeCloned As LiteHttpTransportBindingElement)
            MyBase.New(elementToBeCloned)
        End Sub

        Public Overrides Function Clone() As BindingElement
            Return New LiteHttpTransportBindingElement(Me)
        End Function
    End Class

    Public Class LiteHttpsTransportBindingElement
        Inherits HttpsTransportBindingElement

        Public Sub New()
        End Sub

        Protected Sub New(elementToBeCloned As LiteHttpsTransportBindingElement)
            MyBase.New(elementToBeCloned)
        End Sub

        Public Overrides Function Clone() As BindingElement
            Return New LiteHttpsTransportBindingElement(Me)
        End Function
    End Class

End Namespace
