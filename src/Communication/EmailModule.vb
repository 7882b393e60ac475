' Provides a replaceable way to obtain an IMailer, and defines EmailRecipient, an EmailAddress
' that also records whether it goes in To, Cc or Bcc. GetMailer returns Nothing until OnGetMailer
' is assigned, and it calls the delegate anew on each request.
Namespace Communication
Public Module EmailModule

    Public OnGetMailer As Func(Of IMailer)
    Public Function GetMailer() As IMailer
        If OnGetMailer IsNot Nothing Then
            Return OnGetMailer.Invoke
        Else
            Return Nothing
        End If
    End Function
End Module
<Serializable()>
Public Class EmailRecipient
    Inherits EmailAddress

    Public Sub New(ByVal DisplayName As String, ByVal EmailAddress As String, Optional ByVal Type As RecipientTypes = RecipientTypes.To)
        MyBase.New(DisplayName, EmailAddress)
        Me.Type = Type
    End Sub
    Public Sub New(ByVal EmailAddress As String, Optional ByVal Type As RecipientTypes = RecipientTypes.To)
        MyBase.New(EmailAddress)
        Me.Type = Type
    End Sub
    Public Property Type As RecipientTypes

    Public Enum RecipientTypes
        [To]
        Cc
        Bcc
    End Enum
End Class
End Namespace
