Imports Expand.Data.Objects

Namespace Data
    ''' <summary>
    ''' The signed-in user's details a client asks for at start (GetMainUserInfo), sent as JSON.
    ''' </summary>
    Public Class MainUserInfo
        Public Property ID As Integer
        Public Property Username As String
        Public Property Fullname As String
        Public Property DisplayName As String
        Public Property EmailAddress As String
        Public Property Mobile As String
        Public Property DealerTradingName As String
        Public Property IsAccountsOfficer As Boolean
        Public Property IsDealerPrincipal As Boolean
        Public Property IsSalesCoordinator As Boolean
        ''' <summary>
        ''' The site's settings (Setting.ToSettingInfo), filled in by the service per call.
        ''' </summary>
        Public Property SettingInfo As SettingInfo

        Public Shared Function FromUser(user As User) As MainUserInfo
            Return New MainUserInfo With {
                .ID = user.ID,
                .Username = user.Username,
                .Fullname = user.Fullname,
                .DisplayName = user.DisplayName,
                .EmailAddress = user.EmailAddress,
                .Mobile = user.Mobile,
                .DealerTradingName = user.Dealer?.TradingName,
                .IsAccountsOfficer = user.IsAccountsOfficer,
                .IsDealerPrincipal = user.IsDealerPrincipal,
                .IsSalesCoordinator = user.IsSalesCoordinator}
        End Function
    End Class
End Namespace
