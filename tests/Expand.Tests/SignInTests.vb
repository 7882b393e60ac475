Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DevExpress.Xpo
Imports Expand.Communication
Imports Expand.Communication.Services
Imports Expand.Data.Objects
Imports Expand.Security.Authentication
Imports Stubs.Sms
Imports Xunit

''' <summary>
''' Sign-in (ServerDomainAuthentication), client registration, auth tokens and password reset.
''' They start sites and send SMS and mail through the site statics, so they run with the SiteStart tests.
''' </summary>
<Collection("SiteStart")>
Public Class SignInTests

    Private Const Password As String = "Secret#123"

    ''' <summary>The WCF user name RemoteObjectBase builds: version|hardwareKey|sessionId|userId|username|.</summary>
    Private Shared Function LoginName(hardwareKey As String, userId As Integer, username As String, Optional disconnect As Boolean = False) As String
        ' The fields are separated by bars, with session ID fixed at 1. For user 7 named ann on
        ' HW-ANN the name is "<version>|HW-ANN|1|7|ann|". With disconnect set, "|true" is added
        ' after the trailing bar.
        Return $"{Expand.Core.GetVersionNumber(Of BmsClient)()}|{hardwareKey}|1|{userId}|{username}|{If(disconnect, "|true", "")}"
    End Function

    ''' <summary>BmsService reaches the database through the site (ServerSite.Datastore), which is there only while the site runs.</summary>
    Private Shared Function StartedSite() As TestSite
        Dim t As New TestSite
        t.Server.AutoStart()
        Return t
    End Function

    Private Shared Sub EditUser(t As TestSite, id As Integer, change As Action(Of User))
        Using s = t.NewSession()
            change(s.GetObjectByKey(Of User)(id))
            s.CommitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Counts the user's UserSession rows in a fresh session, so each sign-in or sign-out shows as
    ''' soon as it is committed.
    ''' </summary>
    Private Shared Function SessionCount(t As TestSite, userId As Integer) As Integer
        Using s = t.NewSession()
            Return New XPCollection(Of UserSession)(s, UserSession.Fields.UserId = userId).Count
        End Using
    End Function

    <Fact>
    Public Sub ValidatorSignsInRegisteredUserAndSignsOutOnDisconnect()
        ' The validator works over t.Bms without the site being started.
        Using t As New TestSite
            Dim id = t.AddUser("ann", Password, "HW-ANN")
            ' As ServerSiteServiceWcfHost builds it, over the site's BmsService.
            Dim validator As New ServerDomainAuthentication(t.Bms)

            ' The name carries "Ann" while the stored username is "ann", yet sign-in succeeds and
            ' writes one session row.
            validator.Validate(LoginName("HW-ANN", id, "Ann"), Password)
            Assert.Equal(1, SessionCount(t, id))

            ' The same identity with the disconnect flag signs the user out, and the session row
            ' is removed.
            validator.Validate(LoginName("HW-ANN", id, "Ann", True), Password)
            Assert.Equal(0, SessionCount(t, id))
        End Using
    End Sub

    <Fact>
    Public Sub SignedInIdentityIsAcceptedAgainOnlyWithItsPassword()
        Using t As New TestSite
            Dim id = t.AddUser("ann", Password, "HW-ANN")
            Dim name = LoginName("HW-ANN", id, "ann")
            Dim validator As New ServerDomainAuthentication(t.Bms)
            validator.Validate(name, Password)

            ' A wrong password for an identity that is already signed in is refused with subcode
            ' 3, the same reason as a plain wrong password.
            Dim fault = Assert.Throws(Of FaultException)(Sub() validator.Validate(name, "Wrong#123"))
            Assert.Equal("3", fault.Code.SubCode.Name)
            validator.Validate(name, Password) ' the signed-in client's later calls
        End Using
    End Sub

    <Theory>
    <InlineData("wrong password", "3")>
    <InlineData("inactive user", "4")>
    <InlineData("unknown hardware", "5")>
    <InlineData("hardware not authorised", "6")>
    <InlineData("hardware denied", "7")>
    <InlineData("not an identity", "1")>
    Public Sub ValidatorRefusesWithTheReasonInTheFault(refusal As String, reason As String)
        Using t As New TestSite
            Dim id = t.AddUser("ann", Password, "HW-ANN")
            Dim name = LoginName("HW-ANN", id, "ann")
            Dim secret = Password
            ' Each case breaks exactly one thing: the password, the user's Inactive flag, the
            ' hardware key in the name, or the name format. The last leaves a bare username with
            ' no bar-separated fields.
            Select Case refusal
                Case "wrong password" : secret = "Wrong#123"
                Case "inactive user" : EditUser(t, id, Sub(u) u.Inactive = True)
                Case "unknown hardware" : name = LoginName("HW-OTHER", id, "ann")
                Case "not an identity" : name = "ann"
                ' The remaining two cases change the UserHardware row that AddUser created for
                ' HW-ANN. Either access is denied, or AuthorisedBy is cleared so the machine is no
                ' longer authorised.
                Case Else
                    Using s = t.NewSession()
                        Dim hw = s.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = "HW-ANN")
                        If refusal = "hardware denied" Then hw.IsAccessDenied = True Else hw.AuthorisedBy = Nothing
                        s.CommitChanges()
                    End Using
            End Select

            ' A new validator is built for the attempt, and the refusal arrives as a
            ' FaultException.
            Dim fault = Assert.Throws(Of FaultException)(Sub() Call New ServerDomainAuthentication(t.Bms).Validate(name, secret))
            Assert.Equal("AuthFailure", fault.Code.Name)
            Assert.Equal(reason, fault.Code.SubCode.Name)
            ' A refused sign-in leaves no session row behind.
            Assert.Equal(0, SessionCount(t, id))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterClientRecordsTheMachineAndAnswersItsStateAfterwards()
        Using t = StartedSite()
            Dim id = t.AddUser("ann", Password)
            Using s = t.NewSession()
                ' A Setting row is stored without auto-authorisation, so registration stops at
                ' Registered.
                Dim setting As New Setting(s)
                s.CommitChanges()
            End Using
            Assert.Equal(SiteClientStatusEnum.NotRegistered, t.Bms.GetClientStatus("HW-NEW"))

            ' The username is passed as "ANN" while the stored name is "ann", and registration
            ' still succeeds. The assertions below show which stored field each of the first five
            ' arguments fills.
            Assert.Equal(RegisterClientResultEnum.Registered,
                         t.Bms.RegisterClient("HW-NEW", "annw", "PC-ANN", "127.0.0.1", "Ann Test", "desk", "ANN", Password))
            Assert.Equal(SiteClientStatusEnum.Registered, t.Bms.GetClientStatus("HW-NEW"))

            Using s = t.NewSession()
                Dim hw = s.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = "HW-NEW")
                Assert.Equal({"127.0.0.1", "Ann Test", "PC-ANN", "annw"}, {hw.IPAddress, hw.Fullname, hw.WindowsComputerName, hw.WindowsUsername})
                Assert.Equal(id, hw.ConnectedBy.ID)
                ' Authorising the machine by hand is what makes the next registration answer
                ' Authorised.
                hw.AuthorisedBy = hw.ConnectedBy
                s.CommitChanges()
            End Using

            ' Registering again answers the stored machine's state and adds no second record.
            Assert.Equal(RegisterClientResultEnum.Authorised,
                         t.Bms.RegisterClient("HW-NEW", "annw", "PC-ANN", "127.0.0.1", "Ann Test", "desk", "ann", Password))
            Using s = t.NewSession()
                Assert.Equal(1, New XPCollection(Of UserHardware)(s, UserHardware.Fields.HardwareKey = "HW-NEW").Count)
                ' Denying access to the stored machine turns its status into Banned.
                s.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = "HW-NEW").IsAccessDenied = True
                s.CommitChanges()
            End Using
            Assert.Equal(SiteClientStatusEnum.Banned, t.Bms.GetClientStatus("HW-NEW"))
        End Using
    End Sub

    <Theory>
    <InlineData(True, False, False, "Wrong#123", RegisterClientResultEnum.LoginFailure)>
    <InlineData(False, False, False, Password, RegisterClientResultEnum.SystemUserMissing)>
    <InlineData(True, True, False, Password, RegisterClientResultEnum.SystemUserMissing)>
    <InlineData(True, True, True, Password, RegisterClientResultEnum.Authorised)>
    Public Sub RegisterClientOutcomes(settingRow As Boolean, autoAuthorise As Boolean, systemUser As Boolean, secret As String, expected As RegisterClientResultEnum)
        Using t = StartedSite()
            t.AddUser("ann", Password)
            If systemUser Then t.AddUser("bms.system", "System#123")
            If settingRow Then
                Using s = t.NewSession()
                    Dim setting As New Setting(s) With {.AutoAuthoriseClientHardware = autoAuthorise}
                    s.CommitChanges()
                End Using
            End If

            Assert.Equal(expected, t.Bms.RegisterClient("HW-NEW", "annw", "PC-ANN", "127.0.0.1", "Ann Test", "", "ann", secret))
            Dim status = If(expected = RegisterClientResultEnum.Authorised, SiteClientStatusEnum.Authorised, SiteClientStatusEnum.NotRegistered)
            Assert.Equal(status, t.Bms.GetClientStatus("HW-NEW"))
        End Using
    End Sub

    <Fact>
    Public Sub TokenBySmsResetsThePasswordAndTheNewOneSignsIn()
        Using t = StartedSite()
            Dim gateway As New SmsGatewayStub
            ' The stub gateway listens at the site's SmsPort and records each message as a number
            ' and text pair.
            gateway.Start($"http://127.0.0.1:{t.SmsPort}/sms/")
            Try
                Dim id = t.AddUser("ann", Password, "HW-ANN", mobile:="0412 345 678")

                ' The username is looked up as "ANN" and still finds ann.
                Dim sent = t.Bms.SendUserAuthToken("ANN")
                Assert.Equal(SendUserAuthTokenResultEnum.SuccessViaSMS, sent.Result)
                Assert.Equal("0412 345 678", gateway.Received.Single.Key)
                ' The eight-digit token is taken from the message text, which is how a user would
                ' read it.
                Dim token = Regex.Match(gateway.Received.Single.Value, "Token is (\d{8})").Groups(1).Value

                Assert.Equal(ResetPasswordResultEnum.Success, t.Bms.ResetPassword("ann", "Brand#New1", token).Result)
                Dim validator As New ServerDomainAuthentication(t.Bms)
                ' After the reset, the old password is refused and only the new one signs in.
                Assert.Throws(Of FaultException)(Sub() validator.Validate(LoginName("HW-ANN", id, "ann"), Password))
                validator.Validate(LoginName("HW-ANN", id, "ann"), "Brand#New1")
            Finally
                gateway.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TokenByEmailWhenThereIsNoMobileValidatesOnlyThatToken()
        Using t = StartedSite()
            Dim smtp = netDumbster.smtp.SimpleSmtpServer.Start(t.SmtpPort)
            Try
                Dim id = t.AddUser("ann", Password, email:="ann@example.com")

                Dim sent = t.Bms.SendUserAuthToken("ann")
                Assert.Equal(SendUserAuthTokenResultEnum.SuccessViaEmail, sent.Result)
                ' For the email route, the result's Message carries the address the token went to.
                Assert.Equal("ann@example.com", sent.Message)
                Dim waited = 0
                ' The mail is delivered after the call returns, so the test polls every 100 ms for
                ' up to 15 seconds.
                While smtp.ReceivedEmailCount = 0 AndAlso waited < 15000
                    Thread.Sleep(100) : waited += 100
                End While
                Dim mail = smtp.ReceivedEmail.Single
                Assert.Equal("ann@example.com", mail.ToAddresses.Single.Address)
                Dim token = Regex.Match(mail.Data, "Token is (\d{8})").Groups(1).Value

                Using s = t.NewSession()
                    Dim user = s.GetObjectByKey(Of User)(id)
                    Assert.Equal(AuthenticationTokenModule.ValidateTokenResultEnum.Success, user.ValidateToken(token))
                    ' Only the token that was sent validates; any other eight digits come back as
                    ' InvalidToken.
                    Assert.Equal(AuthenticationTokenModule.ValidateTokenResultEnum.InvalidToken, user.ValidateToken("00000000"))
                End Using
            Finally
                smtp.Stop()
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData(Nothing, SendUserAuthTokenResultEnum.FailedUsernameInvalid)>
    <InlineData("12345", SendUserAuthTokenResultEnum.FailedNoMobileEmailNotSupported)>
    <InlineData("041234567X", SendUserAuthTokenResultEnum.FailedNoMobileEmailNotSupported)>
    <InlineData("+61 (412) 345 678", SendUserAuthTokenResultEnum.SuccessViaSMS)>
    Public Sub TokenGoesOnlyToAMobileTheGatewayAccepts(mobile As String, expected As SendUserAuthTokenResultEnum)
        Using t = StartedSite()
            Dim gateway As New SmsGatewayStub
            gateway.Start($"http://127.0.0.1:{t.SmsPort}/sms/")
            Try
                If mobile IsNot Nothing Then t.AddUser("ann", Password, mobile:=mobile)
                Assert.Equal(expected, t.Bms.SendUserAuthToken("ann").Result)
                ' "12345" fails the length check and is never sent; "041234567X" is refused by the gateway.
                Assert.Equal(If(mobile = "041234567X" OrElse expected = SendUserAuthTokenResultEnum.SuccessViaSMS, 1, 0), gateway.Received.Count)
            Finally
                gateway.Stop()
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData("bob", "12345678", 0, "Brand#New1", ResetPasswordResultEnum.FailedInvalidUser, PasswordStrengthResultEnum.Ok)>
    <InlineData("annabelle", "87654321", 0, "Brand#New1", ResetPasswordResultEnum.FailedTokenInvalid, PasswordStrengthResultEnum.Ok)>
    <InlineData("annabelle", "12345678", 16, "Brand#New1", ResetPasswordResultEnum.FailedTokenExpired, PasswordStrengthResultEnum.Ok)>
    <InlineData("annabelle", "12345678", 0, "Short#1", ResetPasswordResultEnum.FailedPasswordInvalid, PasswordStrengthResultEnum.TooShort)>
    <InlineData("annabelle", "12345678", 0, "ANNABELLE", ResetPasswordResultEnum.FailedPasswordInvalid, PasswordStrengthResultEnum.SameAsUsername)>
    Public Sub ResetPasswordRefusals(username As String, token As String, minutesAgo As Integer, newPassword As String,
                                     expected As ResetPasswordResultEnum, strength As PasswordStrengthResultEnum)
        Using t = StartedSite()
            Dim id = t.AddUser("annabelle", Password)
            EditUser(t, id, Sub(u)
                                ' The token is stored as a hash keyed on the user's GUID, so the
                                ' test can set a known token directly. minutesAgo moves its
                                ' creation time back.
                                u.TokenHash = AuthenticationModule.HashPassword(u.GUID, "12345678")
                                u.TokenCreatedOn = Now.AddMinutes(-minutesAgo)
                            End Sub)

            Dim result = t.Bms.ResetPassword(username, newPassword, token)
            Assert.Equal(expected, result.Result)
            ' PasswordStrengthResult is Ok unless the new password itself is the reason for the
            ' refusal.
            Assert.Equal(strength, result.PasswordStrengthResult)
            Using s = t.NewSession()
                Assert.True(AuthenticationModule.ValidateUserPassword(s.GetObjectByKey(Of User)(id), Password))
            End Using
        End Using
    End Sub

    ''' <summary>A client that answers nothing: only its presence matters.</summary>
    Private Class SilentClient
        Inherits Runtime.Remoting.Proxies.RealProxy
        ''' <summary>
        ''' The transparent proxy implements IBmsClient, and any call made through it throws
        ''' NotSupportedException.
        ''' </summary>
        Public Sub New()
            MyBase.New(GetType(IBmsClient))
        End Sub
        Public Overrides Function Invoke(msg As Runtime.Remoting.Messaging.IMessage) As Runtime.Remoting.Messaging.IMessage
            Throw New NotSupportedException
        End Function
    End Class

    ''' <summary>Signing the client out (CurrentBmsClient = Nothing) takes back the hooks the client gave DataModule.</summary>
    <Fact>
    Public Sub ClearingTheCurrentClientClearsItsDataHooks()
        ' Setting a client and then clearing it must leave both DataModule hooks empty. These are
        ' process-wide statics, which is why the class runs with the SiteStart collection.
        CommunicationModule.CurrentBmsClient = CType(New SilentClient().GetTransparentProxy(), IBmsClient)
        CommunicationModule.CurrentBmsClient = Nothing
        Assert.Null(Expand.Data.DataModule.OnCreateSession)
        Assert.Null(Expand.Data.DataModule.OnGetCurrentUserId)
    End Sub
End Class
