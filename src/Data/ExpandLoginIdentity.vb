Namespace Data
    ''' <summary>
    ''' The WCF user name a client sends (RemoteObjectBase.ConfigureFactory):
    ''' "version|hardwareKey|windowsSessionId|userId|username|", and
    ''' "version|hardwareKey|windowsSessionId|userId|username||true" when the client disconnects.
    ''' </summary>
    Public Class ExpandLoginIdentity

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The identity without the disconnect flag, so a client's normal and disconnecting names
        ''' give the same value.
        ''' </summary>
        Public Property RawIdentificationId As String
        Public Property HardwareKey As String
        ''' <summary>
        ''' The Windows session id of the client process.
        ''' </summary>
        Public Property SessionId As Integer
        ''' <summary>
        ''' The database user id the client knows; 0 before it has resolved it, -1 when the name
        ''' is not an Expand identity.
        ''' </summary>
        Public Property UserId As Integer = -1
        Public Property Username As String
        ''' <summary>
        ''' True when the name carries the trailing "true" flag of a disconnecting client.
        ''' </summary>
        Public Property Disconnect As Boolean
        Public Property LastAuthCheckDate As Date

        Public Shared Function IsValid(raw As String) As Boolean
            If raw Is Nothing Then Return False
            Dim parts = raw.Split("|"c)
            If parts.Length = 6 Then
                If parts(5) <> String.Empty Then Return False
            ElseIf parts.Length = 7 Then
                If parts(5) <> String.Empty OrElse Not String.Equals(parts(6), "true", StringComparison.OrdinalIgnoreCase) Then Return False
            Else
                Return False
            End If
            Dim number As Long
            Dim value As Integer
            Return Long.TryParse(parts(0), number) AndAlso
                Integer.TryParse(parts(2), value) AndAlso
                Integer.TryParse(parts(3), value) AndAlso
                parts(4) <> String.Empty
        End Function

        ''' <summary>
        ''' Reads a user name; a name that is not an Expand identity gives UserId -1 and the whole
        ''' name as Username.
        ''' </summary>
        Public Shared Function Decode(raw As String) As ExpandLoginIdentity
            Dim identity As New ExpandLoginIdentity
            If Not IsValid(raw) Then
                identity.RawIdentificationId = raw
                identity.Username = raw
                Return identity
            End If
            Dim parts = raw.Split("|"c)
            identity.RawIdentificationId = String.Join("|", parts, 0, 5)
            identity.HardwareKey = parts(1)
            identity.SessionId = Integer.Parse(parts(2))
            identity.UserId = Integer.Parse(parts(3))
            identity.Username = parts(4)
            identity.Disconnect = parts.Length = 7
            Return identity
        End Function

    End Class
End Namespace
