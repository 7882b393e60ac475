Imports Expand.Data.Objects

Namespace Security
    ''' <summary>
    ''' What the security system knows about one user: identity, contact details for display, and
    ''' whether the user is a super user (who is allowed every security item).
    ''' </summary>
    Public Class UserSecurityInfo

        Public Property Id As Integer
        Public Property Username As String
        Public Property Fullname As String
        Public Property Initials As String
        Public Property Position As String
        Public Property DealerTradingName As String
        Public Property EmailAddress As String
        Public Property Phone As String
        Public Property Mobile As String
        Public Property IsSuperUser As Boolean

        Public Sub New(User As User)
            Id = User.ID
            Username = User.Username
            Fullname = User.Fullname
            Initials = GetInitials(User.Fullname, User.Username)
            Position = User.Position
            DealerTradingName = User.Dealer?.TradingName
            EmailAddress = User.EmailAddress
            Phone = User.Phone
            Mobile = User.Mobile
            IsSuperUser = User.IsSuperUser
        End Sub

        ''' <summary>
        ''' First letter of each word of the full name ("John Smith" gives "JS"), or the first
        ''' letter of the username when there is no full name.
        ''' </summary>
        Private Shared Function GetInitials(Fullname As String, Username As String) As String
            If String.IsNullOrWhiteSpace(Fullname) Then
                If String.IsNullOrEmpty(Username) Then Return String.Empty
                Return Username.Substring(0, 1).ToUpper
            End If
            Return String.Concat(Fullname.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(word) Char.ToUpper(word(0))))
        End Function

    End Class
End Namespace
