Imports System.Security.Cryptography.X509Certificates

Namespace Core.Setting
    ''' <summary>
    ''' A certificate with its private key: Data is the base64 of the PFX file and PlainPassword
    ''' opens it.
    ''' </summary>
    Public Class XmlCertificateSetting
        Public Property Data As String
        Public Property PlainPassword As String

        Public Function GetCertificate() As X509Certificate2
            Return New X509Certificate2(Convert.FromBase64String(Data), PlainPassword)
        End Function
    End Class
End Namespace
