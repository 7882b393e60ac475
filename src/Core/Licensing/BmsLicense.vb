Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Core.Licensing
    ''' <summary>
    ''' A site's licence as the server's status API (IServerAPI.GetLicense) reports it; read from the
    ''' same document as License: LicenseHelper.GetLicenseObject(Of BmsLicense)(data).
    ''' </summary>
    <DataContract>
    <XmlRoot("License")>
    Public Class BmsLicense
        Inherits License
    End Class
End Namespace
