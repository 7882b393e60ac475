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
        ''' client's session (one UserSession per user, computer and Windows session).
        ''' </summary>
        Public Shared Function AuthenticateUser(uow As UnitOfWork, username As String, password As String, hardwareKey As String, sessionId As Integer) As AuthenticateUserResult
            Dim user As User = uow.FindObject(Of User)(New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, User.Fields.Username), New OperandValue(If(username, String.Empty).ToLower()), BinaryOperatorType.Equal))
            If user Is Nothing OrElse Not Global.Expand.Security.Authentication.AuthenticationModule.ValidateUserPassword(user, password) Then
                Return New AuthenticateUserResult(StatusEnum.AuthFailure)
            End If
            If user.Inactive Then Return New AuthenticateUserResult(StatusEnum.UserInactive)

            Dim hardware As UserHardware = uow.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = hardwareKey)
            If hardware Is Nothing Then Return New AuthenticateUserResult(StatusEnum.NotRegistered)
            If hardware.IsAccessDenied Then Return New AuthenticateUserResult(StatusEnum.HardwareDenied)
            If Not hardware.IsAuthorised Then Return New AuthenticateUserResult(StatusEnum.HardwareNotAuthorised)

            Dim session As UserSession = uow.FindObject(Of UserSession)(SessionCriteria(user.ID, hardwareKey, sessionId))
            If session Is Nothing Then
                session = New UserSession(uow)
                session.GUID = Guid.NewGuid()
                session.UserId = user.ID
                session.HardwareKey = hardwareKey
                session.WindowsSessionId = sessionId
            End If
            session.Username = user.Username
            uow.CommitChanges()
            Return New AuthenticateUserResult(StatusEnum.Success)
        End Function

        ''' <summary>
        ''' Removes the client's recorded session(s).
        ''' </summary>
        Public Shared Function DisconnectUser(uow As UnitOfWork, userId As Integer, hardwareKey As String, sessionId As Integer) As AuthenticateUserResult
            Dim sessions As New XPCollection(Of UserSession)(uow, SessionCriteria(userId, hardwareKey, sessionId))
            For Each session In sessions.ToList()
                session.Delete()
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
        ''' Active users, and the users and sessions signed in now.
        ''' </summary>
        Public Shared Function GetUserUsage(uow As UnitOfWork) As UserUsageInfo
            Dim sessions = New XPCollection(Of UserSession)(uow, Nothing).ToList()
            Return New UserUsageInfo With {
                .ActiveUsers = New XPCollection(Of User)(uow, User.Fields.Inactive = False).Count,
                .ConnectedUsers = sessions.Select(Function(s) s.UserId).Distinct().Count(),
                .ConnectedSessions = sessions.Count}
        End Function

        Private Shared Function SessionCriteria(userId As Integer, hardwareKey As String, sessionId As Integer) As CriteriaOperator
            Return CriteriaOperator.And(
                CriteriaOperator.And(UserSession.Fields.UserId = userId, UserSession.Fields.HardwareKey = hardwareKey),
                UserSession.Fields.WindowsSessionId = sessionId)
        End Function

    End Class
End Namespace
