Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Serialization

Namespace Core.Licensing
    Public Class LicenseHelper

        ''' <summary>
        ''' Reads a licence document: the UTF-8 XML that XmlSerializer writes for License, e.g.
        ''' &lt;License&gt;&lt;SiteCode&gt;...&lt;/SiteCode&gt;&lt;/License&gt;.
        ''' No data or data that cannot be read gives Nothing.
        ''' </summary>
        Public Shared Function GetLicenseObject(Data As Byte()) As License
            Return GetLicenseObject(Of License)(Data)
        End Function

        Public Shared Function GetLicenseObject(Of T As License)(Data As Byte()) As T
            If Data Is Nothing Then Return Nothing
            Try
                Using Stream As New MemoryStream(Data)
                    Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(Stream), T)
                End Using
            Catch ex As InvalidOperationException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A key for this machine: the SHA-256 (hex) of the machine name and the MAC addresses of
        ''' its network interfaces other than loopback and tunnels, in sorted order.
        ''' </summary>
        Public Shared Function GetHardwareKey() As String
            Dim Macs As New List(Of String)
            For Each Nic In NetworkInterface.GetAllNetworkInterfaces()
                If Nic.NetworkInterfaceType = NetworkInterfaceType.Loopback OrElse Nic.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For
                Dim Mac = Nic.GetPhysicalAddress().ToString()
                If Mac <> "" AndAlso Not Macs.Contains(Mac) Then Macs.Add(Mac)
            Next
            Macs.Sort(StringComparer.Ordinal)
            Using Sha As SHA256 = SHA256.Create()
                Dim Hash = Sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName & "|" & String.Join("|", Macs)))
                Return BitConverter.ToString(Hash).Replace("-", "")
            End Using
        End Function
    End Class
End Namespace
