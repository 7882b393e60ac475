Imports Expand.Data
Imports Expand.Data.Objects

Namespace Security
    ''' <summary>
    ''' Reads users' security information from the database and holds the tree of security items.
    ''' </summary>
    Public NotInheritable Class SecuritySystem

        ''' <summary>
        ''' The security items, grouped by area: Structure.User.Admin.
        ''' </summary>
        Public Shared ReadOnly Property [Structure] As New SecurityStructure

        ''' <summary>
        ''' Reads the user through a session of DataModule (the current site's database, or the
        ''' server on a client). Nothing when there is no session or no such user. Nothing is
        ''' cached (one process may serve several sites, whose user ids overlap), so every call
        ''' reads afresh whatever ForceReload says.
        ''' </summary>
        Public Shared Function GetInfo(UserId As Integer, ForceReload As Boolean) As UserSecurityInfo
            Using fSession = DataModule.CreateSession(UserId)
                If fSession Is Nothing Then Return Nothing
                Dim fUser As User = fSession.GetObjectByKey(Of User)(UserId)
                If fUser Is Nothing Then Return Nothing
                Return New UserSecurityInfo(fUser)
            End Using
        End Function

        ''' <summary>
        ''' True when the user exists and is marked as a super user.
        ''' </summary>
        Public Shared Function IsSuperUser(UserId As Integer) As Boolean
            Dim fInfo = GetInfo(UserId, False)
            Return fInfo IsNot Nothing AndAlso fInfo.IsSuperUser
        End Function

    End Class

    ''' <summary>
    ''' Root of the security item tree.
    ''' </summary>
    Public Class SecurityStructure
        Public ReadOnly Property User As New UserSecurityItems
    End Class

    ''' <summary>
    ''' Items about users. Admin (administering users, e.g. seeing every connected user) is
    ''' allowed to super users only.
    ''' </summary>
    Public Class UserSecurityItems
        Public ReadOnly Property Admin As New SecurityItem(Function(info) info.IsSuperUser)
    End Class
End Namespace
