Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports Expand.Data.Objects
Imports StatusEnum = Expand.Data.AuthenticateUserResult.AuthenticateUserStatusEnum

Namespace Data
    ''' <summary>
    ''' Signs clients in and out of a site's database and counts licence usage.
    ''' </summary>
    Public NotInheritable Class AuthHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Checks that the user exists and is active, that the password matches, and that the
        ''' computer (hardware key) is registered, authorised and not denied; then records the
        ''' user's session (one UserSession per user, its GUID kept while the user stays signed in).
        ''' </summary>
        Public Shared Function AuthenticateUser(uow As UnitOfWork, username As String, password As String, hardwareKey As String, sessionId As Integer) As AuthenticateUserResult
            Dim usr As User = uow.FindObject(Of User)(New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, User.Fields.Username), New OperandValue(If(username, String.Empty).ToLower()), BinaryOperatorType.Equal))
            If usr Is Nothing OrElse Not Global.Expand.Security.Authentication.AuthenticationModule.ValidateUserPassword(usr, password) Then
                Return New AuthenticateUserResult(StatusEnum.AuthFailure)
            End If
            If usr.Inactive Then Return New AuthenticateUserResult(StatusEnum.UserInactive)

            Dim hw As UserHardware = uow.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = hardwareKey)
            If hw Is Nothing Then Return New AuthenticateUserResult(StatusEnum.NotRegistered)
            If hw.IsAccessDenied Then Return New AuthenticateUserResult(StatusEnum.HardwareDenied)
            If Not hw.IsAuthorised Then Return New AuthenticateUserResult(StatusEnum.HardwareNotAuthorised)

            Dim sess As UserSession = uow.FindObject(Of UserSession)(UserSession.Fields.UserId = usr.ID)
            If sess Is Nothing Then
                sess = New UserSession(uow)
                sess.GUID = Guid.NewGuid()
                sess.UserId = usr.ID
            End If
            sess.Username = usr.Username
            uow.CommitChanges()
            Return New AuthenticateUserResult(StatusEnum.Success)
        End Function

        ''' <summary>
        ''' Removes the user's recorded session: the user has signed out.
        ''' </summary>
        Public Shared Function DisconnectUser(uow As UnitOfWork, userId As Integer, hardwareKey As String, sessionId As Integer) As AuthenticateUserResult
            Dim sessions As New XPCollection(Of UserSession)(uow, UserSession.Fields.UserId = userId)
            For Each sess In sessions.ToList()
                sess.Delete()
            Next
            uow.CommitChanges()
            Return New AuthenticateUserResult(StatusEnum.Success)
        End Function

        ''' <summary>
        ''' The number of active dealers.
        ''' </summary>
        Public Shared Function GetDealerUsage(uow As UnitOfWork) As Integer
            Return New XPCollection(Of Dealer)(uow, Dealer.Fields.Status.IsActive = True).Count
        End Function

        ''' <summary>
        ''' Active users, and the users signed in now.
        ''' </summary>
        Public Shared Function GetUserUsage(uow As UnitOfWork) As UserUsageInfo
            Return New UserUsageInfo With {
                .ActiveUsers = New XPCollection(Of User)(uow, User.Fields.Inactive = False).Count,
                .ConnectedUsers = New XPCollection(Of UserSession)(uow, Nothing).Select(Function(s) s.UserId).Distinct().Count()}
        End Function

    End Class
End Namespace
