Imports Expand.Communication
Imports Expand.Data.Objects
Namespace Extensions
Public Module EmailExtensionModule

    <System.Runtime.CompilerServices.Extension>
    Public Sub SetMessageData(EmailMessageItem As EmailMessageItem, EmailMessage As EmailMessage)
        Dim fJSON As New System.Web.Script.Serialization.JavaScriptSerializer
        EmailMessageItem.EmailMessageData = fJSON.Serialize(EmailMessage)
    End Sub

    <System.Runtime.CompilerServices.Extension>
    Public Function GetEmailMessage(EmailMessageItem As EmailMessageItem) As EmailMessage
        Dim retval As EmailMessage
        If String.IsNullOrEmpty(EmailMessageItem.EmailMessageData) Then
            retval = New EmailMessage()
        Else
            Dim fJSON As New System.Web.Script.Serialization.JavaScriptSerializer
            retval = fJSON.Deserialize(Of EmailMessage)(EmailMessageItem.EmailMessageData)
        End If
        Return retval
    End Function

End Module

End Namespace
