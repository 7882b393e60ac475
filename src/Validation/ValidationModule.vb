Imports System.Net.Mail

Namespace Validation
    Public Module ValidationModule

        ''' <summary>
        ''' True when the text is one plain e-mail address ("name@host"), without a display name
        ''' or other text around it.
        ''' </summary>
        Public Function IsValidEmail(Value As String) As Boolean
            If String.IsNullOrWhiteSpace(Value) Then Return False
            Try
                Dim fAddress As New MailAddress(Value.Trim)
                Return fAddress.Address = Value.Trim
            Catch ex As FormatException
                Return False
            End Try
        End Function

    End Module
End Namespace
