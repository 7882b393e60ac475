' Accepts a certificate only if the built-in chain-trust check passes; that check throws when the
' chain is not trusted.
Imports System.IdentityModel.Selectors
Imports System.Net.Security

Public Class CustomCertificateValidator
    Inherits X509CertificateValidator

    Public Overrides Sub Validate(certificate As System.Security.Cryptography.X509Certificates.X509Certificate2)
        X509CertificateValidator.ChainTrust.Validate(certificate)
    End Sub
End Class
