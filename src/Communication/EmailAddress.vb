Imports MimeKit

Namespace Communication
''' <summary>
''' One mail address with an optional display name. EmailAddress and Address are two names for the
''' same value. Settable properties and the parameterless constructor let JavaScriptSerializer
''' rebuild it (EmailExtensionModule), and Serializable lets BinaryFormatter carry it.
''' </summary>
<Serializable()>
Public Class EmailAddress

    Private fAddress As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal Address As String)
        Me.Address = Address
    End Sub

    Public Sub New(ByVal DisplayName As String, ByVal Address As String)
        Me.DisplayName = DisplayName
        Me.Address = Address
    End Sub

    Public Property DisplayName As String

    Public Property Address As String
        Get
            Return fAddress
        End Get
        Set(value As String)
            fAddress = value
        End Set
    End Property

    Public Property EmailAddress As String
        Get
            Return fAddress
        End Get
        Set(value As String)
            fAddress = value
        End Set
    End Property

    Public Function IsValidEmail() As Boolean
        Return Expand.Validation.ValidationModule.IsValidEmail(fAddress)
    End Function

    Public Function ToMimeEmailAddress() As InternetAddress
        Return New MailboxAddress(DisplayName, fAddress)
    End Function

    Public Function ToNetEmailAddress() As System.Net.Mail.MailAddress
        Return New System.Net.Mail.MailAddress(fAddress, DisplayName)
    End Function

    ''' <summary>
    ''' "Name &lt;address&gt;", or just the address when there is no display name.
    ''' </summary>
    Public Overrides Function ToString() As String
        If String.IsNullOrEmpty(DisplayName) Then Return fAddress
        Return $"{DisplayName} <{fAddress}>"
    End Function
End Class
End Namespace
