Imports System.Collections.Specialized
Imports System.Net
Imports DevExpress.Xpo
Imports Expand.Data

Namespace Communication.SMS
''' <summary>
''' Sends text messages through the SMS gateway at the site's SmsGatewayUrl: an HTTP POST of the
''' form fields "to" and "message", answered with one word: ACCEPTED, UNDELIVERED or
''' INVALID_NUMBER. Anything else, or no answer, counts as Failed.
''' </summary>
Public Class SMSClient

    ''' <summary>
    ''' The log gets displayMessage, never message, so secrets in the text stay out of it.
    ''' </summary>
    Public Shared Function SendSMS(ByVal session As Session, ByVal mobile As String, ByVal message As String, ByVal displayMessage As String) As SMSStatusEnum
        Dim status = SMSStatusEnum.Failed
        Dim setting = DataModule.GetSiteSetting()
        Try
            Using client As New WebClient()
                Dim answer = System.Text.Encoding.UTF8.GetString(client.UploadValues(setting.SmsGatewayUrl, New NameValueCollection From {{"to", mobile}, {"message", message}}))
                Select Case answer.Trim().ToUpperInvariant()
                    Case "ACCEPTED" : status = SMSStatusEnum.Accepted
                    Case "UNDELIVERED" : status = SMSStatusEnum.UnDelivered
                    Case "INVALID_NUMBER" : status = SMSStatusEnum.InvalidMobileNumber
                End Select
            End Using
        Catch ex As WebException
            xInfo($"SMS gateway error: {ex.Message}")
        End Try
        xInfo($"SMS to {mobile}: {displayMessage} - {status}")
        Return status
    End Function
End Class
End Namespace
