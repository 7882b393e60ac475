Namespace Communication
    ''' <summary>
    ''' Holds the local name, XML namespace and prefix of a GZip encoding policy element; the
    ''' private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class GZipMessageEncodingPolicyConstants
        Private Sub New()
        End Sub
        Public Const GZipEncodingName As String = "GZipEncoding"
        Public Const GZipEncodingNamespace As String = "http://schemas.microsoft.com/ws/06/2004/mspolicy/netgzip1"
        Public Const GZipEncodingPrefix As String = "gzip"

    End Class
End Namespace
