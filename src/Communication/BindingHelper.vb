Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Security
Imports System.ServiceModel.Security.Tokens
Imports System.Xml
Imports Expand.Core.Setting
Imports Noemax.WCFX.Channels

Namespace Communication
    ''' <summary>
    ''' Builds WCF client bindings for the HTTP services and builds named-pipe bindings and
    ''' addresses for local inter-process calls. Both HTTP bindings are built once per setting
    ''' object and reused on later calls.
    ''' </summary>
    Public Class BindingHelper
        ''' <summary>
        ''' Each cache is locked on itself while in use. Keys compare with the setting type's own
        ''' Equals and GetHashCode.
        ''' </summary>
        Private Shared LiteHttpBindingCache As New Dictionary(Of IServiceSetting, ClockSkewBinding)
        Private Shared NetHttpBindingCache As New Dictionary(Of IServiceSetting, CustomBinding)

        ''' <summary>
        ''' Read only when a setting has no cached binding yet, so changing it later leaves settings
        ''' that are already cached unchanged.
        ''' </summary>
        Public Shared UseJSON As Boolean = False
        ''' <summary>
        ''' Takes the element list of a NetHttpsBinding with message credentials over HTTPS; the
        ''' second constructor argument turns on reliable sessions. It then tunes the encoder,
        ''' reliable-session and transport elements it finds and wraps the result for the wider
        ''' clock skew.
        ''' </summary>
        Private Shared Function CreateHttpsBinding(Setting As IServiceSetting, Optional ProxySettings As IProxySetting = Nothing) As CustomBinding
            Dim result = New CustomBinding
            ' Raises the process-wide limit on concurrent HTTP connections per endpoint. The
            ' default for client apps is 2, which would queue parallel calls.
            System.Net.ServicePointManager.DefaultConnectionLimit = 200
            Dim transport As New NetHttpsBinding(BasicHttpsSecurityMode.TransportWithMessageCredential, True)
            With transport
                .WebSocketSettings.TransportUsage = WebSocketTransportUsage.Never
                .Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
                .HostNameComparisonMode = HostNameComparisonMode.WeakWildcard
            End With
            result.OpenTimeout = TimeSpan.FromSeconds(30)
            result.CloseTimeout = TimeSpan.FromSeconds(30)
            result.SendTimeout = TimeSpan.FromSeconds(30)
            result.ReceiveTimeout = TimeSpan.FromMinutes(5)
            ' The elements must be in the list before Find can locate them below. When a type is
            ' absent, Find returns Nothing and that tuning is skipped.
            result.Elements.AddRange(transport.CreateBindingElements().ToArray())

            Dim encoder As BinaryMessageEncodingBindingElement = result.Elements.Find(Of BinaryMessageEncodingBindingElement)()
            If encoder IsNot Nothing Then
                ' Lifts every reader quota to its maximum so large replies are not rejected by the
                ' encoder.
                XmlDictionaryReaderQuotas.Max.CopyTo(encoder.ReaderQuotas)
                encoder.CompressionFormat = CompressionFormat.Deflate
            End If

            Dim reliable As ReliableSessionBindingElement = result.Elements.Find(Of ReliableSessionBindingElement)()
            If reliable IsNot Nothing Then
                reliable.InactivityTimeout = TimeSpan.FromMinutes(5)
            End If

            Dim ssl As HttpsTransportBindingElement = result.Elements.Find(Of HttpsTransportBindingElement)()
            If (ssl IsNot Nothing) Then
                ' With buffered transfer, WCF requires MaxBufferSize to equal
                ' MaxReceivedMessageSize, so both take the same value below.
                ssl.TransferMode = TransferMode.Buffered
                If ProxySettings IsNot Nothing AndAlso ProxySettings.UseWebProxy Then
                    ssl.UseDefaultWebProxy = True
                Else
                    ssl.UseDefaultWebProxy = False
                End If

                ' ServiceMaxDataSize is treated as kilobytes: 4096 gives 4,194,304 bytes.
                ssl.MaxReceivedMessageSize = Setting.ServiceMaxDataSize * 1024
                ssl.MaxBufferSize = Setting.ServiceMaxDataSize * 1024
                ssl.MaxBufferPoolSize = 512L * 1024L
                ssl.KeepAliveEnabled = True
            End If
            ' The declared type is CustomBinding, but callers get a ClockSkewBinding.
            Return New ClockSkewBinding(result)
        End Function

        ''' <summary>
        ''' Has no security element: Basic authentication rides on the HTTPS transport, so there is
        ''' nothing for ClockSkewBinding to adjust and the result is returned unwrapped.
        ''' </summary>
        Private Shared Function CreateJSONBinding(Setting As IServiceSetting, Optional ProxySettings As IProxySetting = Nothing) As CustomBinding
            Dim result = New CustomBinding
            System.Net.ServicePointManager.DefaultConnectionLimit = 200

            Dim encoder = New JsonRpcMessageEncodingBindingElement()

            Dim lite = New LiteHttpsTransportBindingElement
            lite.AuthenticationScheme = AuthenticationSchemes.Basic
            lite.TransferMode = TransferMode.Buffered

            If ProxySettings IsNot Nothing AndAlso ProxySettings.UseWebProxy Then
                lite.UseDefaultWebProxy = True
            Else
                lite.UseDefaultWebProxy = False
            End If
            lite.MaxReceivedMessageSize = Setting.ServiceMaxDataSize * 1024
            lite.MaxBufferSize = Setting.ServiceMaxDataSize * 1024
            lite.MaxBufferPoolSize = 512L * 1024L
            lite.KeepAliveEnabled = True
            result.OpenTimeout = TimeSpan.FromSeconds(30)
            result.CloseTimeout = TimeSpan.FromSeconds(30)
            result.SendTimeout = TimeSpan.FromSeconds(30)
            ' Unlike the other HTTP bindings, receiving times out after thirty seconds.
            result.ReceiveTimeout = TimeSpan.FromSeconds(30)
            ' WCF needs the transport element last, so the encoder is added first.
            result.Elements.Add(encoder)
            result.Elements.Add(lite)
            Return result
        End Function


        ''' <summary>
        ''' Builds the binding on first use with the current UseJSON choice. ProxySettings passed in
        ''' later calls for the same setting have no effect, because the cached binding is returned.
        ''' </summary>
        Public Shared Function CreateNetHttpBinding(Setting As IServiceSetting, Optional ProxySettings As IProxySetting = Nothing) As CustomBinding
            ' The lock covers the check, the build and the read, so two threads cannot both add
            ' the same key, which would make Add throw.
            SyncLock NetHttpBindingCache
                If Not NetHttpBindingCache.ContainsKey(Setting) Then
                    If UseJSON Then
                        NetHttpBindingCache.Add(Setting, CreateJSONBinding(Setting, ProxySettings))
                    Else
                        NetHttpBindingCache.Add(Setting, CreateHttpsBinding(Setting, ProxySettings))
                    End If

                End If
                Return NetHttpBindingCache(Setting)
            End SyncLock
        End Function

        ''' <summary>
        ''' Builds a secure conversation session bootstrapped by a username credential against the
        ''' service certificate, with Fast Infoset encoding, GZip negotiation and plain HTTP. The
        ''' binding is cached per setting.
        ''' </summary>
        Public Shared Function CreateLiteHttpBinding(Setting As IServiceSetting, Optional ProxySettings As IProxySetting = Nothing) As ClockSkewBinding
            SyncLock LiteHttpBindingCache
                If Not LiteHttpBindingCache.ContainsKey(Setting) Then
                    Dim result = New CustomBinding
                    System.Net.ServicePointManager.DefaultConnectionLimit = 200

                    Dim security As SecurityBindingElement = SecurityBindingElement.CreateSecureConversationBindingElement(SecurityBindingElement.CreateUserNameForCertificateBindingElement())

                    Dim Encoder As New FiMessageEncodingBindingElement
                    Encoder.WriterProfile = FastInfosetWriterProfile.GZip
                    Encoder.MaxVocabularyStringLength = 16

                    XmlDictionaryReaderQuotas.Max.CopyTo(Encoder.ReaderQuotas)

                    Dim GZip As New ContentNegotiationBindingElement
                    GZip.CompressionMode = SmartCompressionMode.Enabled

                    GZip.CompressionLevel = 5

                    GZip.CompressionAlgorithms = CompressionAlgorithms.GZip
                    ' Gives 50,000, a decimal figure rather than 50 * 1024.
                    GZip.CompressionThreshold = 50 * 1000

                    Dim lite = New LiteHttpTransportBindingElement
                    lite.TransferMode = TransferMode.Buffered
                    If ProxySettings IsNot Nothing AndAlso ProxySettings.UseWebProxy Then
                        lite.UseDefaultWebProxy = True
                    Else
                        lite.UseDefaultWebProxy = False
                    End If
                    ' Fixed at 1,024,000,000 bytes; unlike the HTTPS binding, this limit does not
                    ' come from Setting.
                    lite.MaxReceivedMessageSize = 1024000000
                    lite.MaxBufferSize = 1024000000
                    lite.MaxBufferPoolSize = 512 * 1024
                    lite.KeepAliveEnabled = True
                    result.OpenTimeout = TimeSpan.FromSeconds(30)
                    result.CloseTimeout = TimeSpan.FromSeconds(30)
                    result.SendTimeout = TimeSpan.FromSeconds(30)
                    result.ReceiveTimeout = TimeSpan.FromMinutes(5)
                    ' The stack runs from security, through encoding and compression, down to the
                    ' transport, which must be last.
                    With result.Elements
                        .Add(security)
                        .Add(Encoder)
                        .Add(GZip)
                        .Add(lite)
                    End With

                    ' Wrapping gives the secure conversation element and its bootstrap element the
                    ' four-hour clock skew.
                    LiteHttpBindingCache.Add(Setting, New ClockSkewBinding(result))
                End If
                Return LiteHttpBindingCache(Setting)
            End SyncLock
        End Function


        ''' <summary>
        ''' Returns a new, uncached, unsecured binding on each call.
        ''' </summary>
        Public Shared Function CreateNamedPipeBinding(Optional Setting As IServiceSetting = Nothing) As NetNamedPipeBinding
            If Setting Is Nothing Then Setting = New Core.Setting.MemoryServerWindowsServiceSetting
            ' Streamed transfer avoids buffering whole messages, which allows limits of
            ' Int32.MaxValue (2,147,483,647).
            Dim Result = New NetNamedPipeBinding(NetNamedPipeSecurityMode.None) With {
                 .TransferMode = TransferMode.Streamed,
                 .ReaderQuotas = XmlDictionaryReaderQuotas.Max,
                 .MaxReceivedMessageSize = 2147483647L,
                 .MaxBufferPoolSize = 2147483647L,
                 .OpenTimeout = TimeSpan.FromSeconds(30),
                 .CloseTimeout = TimeSpan.FromSeconds(30),
                 .SendTimeout = TimeSpan.FromSeconds(30),
                 .ReceiveTimeout = TimeSpan.FromMinutes(5)
                }
            Result.Security.Mode = NetNamedPipeSecurityMode.None
            Return Result
        End Function

        Public Shared Function CreateNamedPipeUri(SiteCode As String, InstanceNo As Integer) As Uri
            Return New Uri(String.Format("net.pipe://localhost/expand/{0}/{1}/IPC", SiteCode, InstanceNo))
        End Function

        Public Shared Function CreateNamedPipeUri(SiteGuid As Guid) As Uri
            Return New Uri(String.Format("net.pipe://localhost/expand/{0}/Datastore", SiteGuid))
        End Function

        Public Shared Function CreateNamedPipeUri(SiteSetting As IServerSiteSetting, ContractType As Type) As Uri
            Return New Uri(String.Format("net.pipe://localhost/expand/{0}/{1}", SiteSetting.SiteCode, ContractType.Name))
        End Function
    End Class
End Namespace
