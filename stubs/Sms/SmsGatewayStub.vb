' Stand-in for the SMS gateway the server sends text messages to (Expand.Communication.SMS.SMSClient
' posts to the site setting SmsGatewayUrl). No real gateway can be reached from here, so this small
' HTTP server on 127.0.0.1 plays its part: it takes the form fields "to" and "message" and answers
' from the number it is given: ACCEPTED for a well-formed number (10 digits, or + and 11 digits;
' spaces, brackets and dashes ignored), INVALID_NUMBER otherwise. It keeps and prints what arrives.
Imports System.Net
Imports System.Text
Imports System.Threading

Namespace Stubs.Sms

    Public Class SmsGatewayStub

        Private fListener As HttpListener
        Private fThread As Thread

        ''' <summary>Each message that arrived: the number and the text.</summary>
        Public ReadOnly Property Received As New List(Of KeyValuePair(Of String, String))

        ''' <summary>Prefix as HttpListener takes it, e.g. "http://127.0.0.1:9090/sms/".</summary>
        Public Sub Start(ByVal Prefix As String)
            fListener = New HttpListener()
            fListener.Prefixes.Add(Prefix)
            fListener.Start()
            fThread = New Thread(AddressOf Listen) With {.IsBackground = True}
            fThread.Start()
        End Sub

        Public Sub [Stop]()
            fListener.Stop()
            fListener.Close()
            fThread.Join()
        End Sub

        Private Sub Listen()
            While fListener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = fListener.GetContext()
                Catch ex As HttpListenerException
                    Return
                Catch ex As ObjectDisposedException
                    Return
                End Try
                Answer(context)
            End While
        End Sub

        Private Sub Answer(ByVal Context As HttpListenerContext)
            Dim body As String
            Using reader As New IO.StreamReader(Context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim fields = ParseForm(body)
            Dim mobile = If(fields.ContainsKey("to"), fields("to"), "")
            Dim message = If(fields.ContainsKey("message"), fields("message"), "")
            SyncLock Received
                Received.Add(New KeyValuePair(Of String, String)(mobile, message))
            End SyncLock
            Dim result = If(IsWellFormed(mobile), "ACCEPTED", "INVALID_NUMBER")
            Console.WriteLine($"SMS gateway stub: to {mobile}: {message} -> {result}")

            Dim bytes = Encoding.UTF8.GetBytes(result)
            Context.Response.ContentType = "text/plain"
            Context.Response.ContentLength64 = bytes.Length
            Context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Context.Response.Close()
        End Sub

        Private Shared Function ParseForm(ByVal Body As String) As Dictionary(Of String, String)
            Dim fields As New Dictionary(Of String, String)
            For Each pair In Body.Split("&"c)
                Dim parts = pair.Split({"="c}, 2)
                If parts.Length = 2 Then fields(Decode(parts(0))) = Decode(parts(1))
            Next
            Return fields
        End Function

        Private Shared Function Decode(ByVal Value As String) As String
            Return Uri.UnescapeDataString(Value.Replace("+", " "))
        End Function

        Public Shared Function IsWellFormed(ByVal Mobile As String) As Boolean
            Dim number = Mobile.Replace(" ", "").Replace("(", "").Replace(")", "").Replace("-", "")
            Dim digits = If(number.StartsWith("+"), number.Substring(1), number)
            If digits = "" OrElse Not digits.All(AddressOf Char.IsDigit) Then Return False
            Return If(number.StartsWith("+"), digits.Length = 11, digits.Length = 10)
        End Function
    End Class

End Namespace
