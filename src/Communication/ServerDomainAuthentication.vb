Imports System.IdentityModel.Selectors
Imports System.ServiceModel
Imports DevExpress.Xpo
Imports Expand.Data
Imports Expand.Data.Objects
Imports Expand.Extensions

Namespace Communication

    ''' <summary>
    ''' WCF user name and password validator whose user name field carries an encoded
    ''' ExpandLoginIdentity. It checks logins against the database through AuthHelper and caches
    ''' each success for a short time.
    ''' </summary>
    Public Class ServerDomainAuthentication
        Inherits UserNamePasswordValidator

        Private Service As ServerObjectBase
        Private DL As ThreadSafeDataLayer
        ''' <summary>
        ''' Successful identities keyed by RawIdentificationId. This dictionary is also the lock
        ''' object for both caches.
        ''' </summary>
        Private IdentityCache As New Dictionary(Of String, ExpandLoginIdentity)
        ''' <summary>
        ''' Holds salted hashes, not plain passwords. The rest of the code relies on every key in
        ''' IdentityCache also being present here.
        ''' </summary>
        Private PasswordCache As New Dictionary(Of String, String)
        ''' <summary>
        ''' A new salt is made for each validator instance, so stored hashes only compare against
        ''' hashes made by the same instance.
        ''' </summary>
        Private PasswordSalt As Guid = Guid.NewGuid

        Public Sub New(Service As ServerObjectBase)
            MyBase.New()
            Me.Service = Service
            ' One data layer is built here and shared by every UnitOfWork that Validate opens.
            DL = DatalayerHelper.GetDataLayer(Of BaseObject)(Service.Datastore)
        End Sub

        Public Overrides Sub Validate(RawIdentificationId As String, Password As String)
            Dim Identity As ExpandLoginIdentity = Nothing

            If ExpandLoginIdentity.IsValid(RawIdentificationId) Then
                Identity = ExpandLoginIdentity.Decode(RawIdentificationId)

                SyncLock IdentityCache
                    ' And and AndAlso share precedence and are evaluated left to right, so the
                    ' PasswordCache lookup runs only when the identity is already cached and the
                    ' request is not a disconnect.
                    If IdentityCache.ContainsKey(Identity.RawIdentificationId) And Not Identity.Disconnect AndAlso PasswordCache(Identity.RawIdentificationId) = Expand.Security.Authentication.AuthenticationModule.HashPassword(PasswordSalt, Password) Then
                        ' The fast path never refreshes LastAuthCheckDate. For example, a database
                        ' check at 10:00 lets cached logins through at 10:04, but a request at
                        ' 10:06 goes back to the database.
                        If Now.Subtract(IdentityCache(Identity.RawIdentificationId).LastAuthCheckDate).TotalMinutes < 5 Then
                            xInfo(String.Format("{0} - Auth: {1} - Used cached Auth Token", DateTime.Now.ToString("HH:mm:ss"), Identity.Username))
                            Return
                        End If
                    End If
                End SyncLock
            Else
                ' An undecodable token is accepted only when a debugger is attached and the raw id
                ' contains the test user name.
                If Not (Debugger.IsAttached AndAlso RawIdentificationId.Contains("eXpandTestCommunicationUser")) Then
                    Throw AuthError(AuthenticateUserResult.AuthenticateUserStatusEnum.InvalidToken)
                End If
            End If

            ' Identity can only be Nothing here in that debugger test case, and this condition
            ' then skips the block. Inside it, Identity is therefore always set.
            If Identity IsNot Nothing OrElse Not RawIdentificationId.Contains("eXpandTestCommunicationUser") Then
                ' Under a debugger the test credentials skip the database check entirely.
                If Debugger.IsAttached AndAlso Identity.Username = "eXpandTestCommunicationUser" AndAlso Password = "eXpandTestCommunicationPassword" Then Exit Sub

                Try
                    xInfo(DateTime.Now.ToString("HH:mm:ss") + " - Auth: " + Identity.Username)

                    Using UoW = New UnitOfWork(DL)
                        Dim Result As AuthenticateUserResult

                        ' A disconnect is checked by user id, hardware key and session, without
                        ' the password.
                        If Identity.Disconnect Then
                            Result = AuthHelper.DisconnectUser(UoW, Identity.UserId, Identity.HardwareKey, Identity.SessionId)
                        Else
                            Result = AuthHelper.AuthenticateUser(UoW, Identity.Username, Password, Identity.HardwareKey, Identity.SessionId)
                        End If

                        If Result.Result <> AuthenticateUserResult.AuthenticateUserStatusEnum.Success Then
                            ' Under a debugger an unregistered client is registered with
                            ' placeholder values and authenticated again. It then returns at once,
                            ' so this path never reaches the cache update below.
                            If Result.Result = AuthenticateUserResult.AuthenticateUserStatusEnum.NotRegistered AndAlso Debugger.IsAttached Then
                                Service.ServerSiteService.BmsService.Server.RegisterClient(Identity.HardwareKey, "Test", "Test", "127.0.0.1", "Test", "Test", Identity.Username, Password)
                                Result = AuthHelper.AuthenticateUser(UoW, Identity.Username, Password, Identity.HardwareKey, Identity.SessionId)
                                Return
                            Else
                                Throw AuthError(Result.Result)
                            End If
                        End If

                        SyncLock IdentityCache
                            ' The stored entry is stamped with the current time, not the incoming
                            ' one, and the stored hash is refreshed even when the entry already
                            ' existed.
                            If Not IdentityCache.ContainsKey(Identity.RawIdentificationId) Then IdentityCache.Add(Identity.RawIdentificationId, Identity)
                            IdentityCache(Identity.RawIdentificationId).LastAuthCheckDate = Now
                            PasswordCache(Identity.RawIdentificationId) = Expand.Security.Authentication.AuthenticationModule.HashPassword(PasswordSalt, Password)
                            ' After a disconnect the entry is dropped, so the next request needs a
                            ' full check; its hash is removed on the next line.
                            If Identity.Disconnect Then IdentityCache.Remove(Identity.RawIdentificationId)
                            ' ToList copies the matches first, because removing entries while
                            ' enumerating the live Values collection would throw. Entries whose
                            ' last check is more than 30 minutes old are evicted here.
                            IdentityCache.Values.Where(Function(o) Now.Subtract(o.LastAuthCheckDate).TotalMinutes > 30).ToList.ForEach(Sub(o) IdentityCache.Remove(o.RawIdentificationId))
                            PasswordCache.Keys.Where(Function(k) Not IdentityCache.ContainsKey(k)).ToList.ForEach(Sub(k) PasswordCache.Remove(k))
                        End SyncLock
                    End Using

                    xInfo(DateTime.Now.ToString("HH:mm:ss") + " - End Auth: " + Identity.Username)
                Catch ex As FaultException
                    xInfo(DateTime.Now.ToString("HH:mm:ss") + " - AuthFailure: " + ex.ToFullMessage)
                    Throw ex
                Catch ex As Exception
                    xInfo(DateTime.Now.ToString("HH:mm:ss") + " - AuthError: " + ex.ToFullMessage)
                    Service.LogError("AuthError occurred " + ex.ToFullMessage, ex)
                    Throw AuthError(ex)
                End Try
            End If
        End Sub

        Private Function AuthError(ex As Exception) As FaultException
            ' The fault code is "AuthError", with a subcode that carries the full exception
            ' message.
            Return New FaultException("server error, " + ex.Message, New FaultCode("AuthError", New FaultCode("Error: " + ex.ToFullMessage)))
        End Function

        Private Function AuthError(Reason As AuthenticateUserResult.AuthenticateUserStatusEnum) As FaultException
            ' The fault code is "AuthFailure", with a subcode holding the numeric status value, so
            ' clients can tell failure reasons apart.
            Return New FaultException(AuthenticateUserResult.GetMessage(Reason), New FaultCode("AuthFailure", New FaultCode(CInt(Reason).ToString)))
        End Function

    End Class

End Namespace
