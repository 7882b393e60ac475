Imports Expand.Communication
Imports Expand.Data.Objects
Namespace Extensions
Public Module EmailExtensionModule

    <System.Runtime.CompilerServices.Extension>
    Public Sub SetMessageData(EmailMessageItem As EmailMessageItem, EmailMessage As EmailMessage)
        ' Json.NET, as JavaScriptSerializer cannot fill KeyValuePair (CustomFields came back empty).
        EmailMessageItem.EmailMessageData = Newtonsoft.Json.JsonConvert.SerializeObject(EmailMessage)
    End Sub

    <System.Runtime.CompilerServices.Extension>
    Public Function GetEmailMessage(EmailMessageItem As EmailMessageItem) As EmailMessage
        ' Reverses SetMessageData by deserializing the stored JSON with Json.NET. Nothing or empty
        ' data yields a new blank EmailMessage rather than Nothing.
        Dim retval As EmailMessage
        If String.IsNullOrEmpty(EmailMessageItem.EmailMessageData) Then
            retval = New EmailMessage()
        Else
            retval = Newtonsoft.Json.JsonConvert.DeserializeObject(Of EmailMessage)(EmailMessageItem.EmailMessageData)
        End If
        Return retval
    End Function

End Module

End Namespace
