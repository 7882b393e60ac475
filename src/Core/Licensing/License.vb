Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Core.Licensing
    ''' <summary>
    ''' What a site is licensed for, as read from the site's LicenseData by LicenseHelper. The
    ''' server only reads and reports it.
    ''' </summary>
    <DataContract>
    <XmlRoot("License")>
    Public Class License
        <DataMember> Public Property SiteCode As String
    End Class
End Namespace
