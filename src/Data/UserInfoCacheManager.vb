Imports DevExpress.Xpo
Imports Expand.Data.Objects

Namespace Data
    ''' <summary>
    ''' Keeps each user's MainUserInfo after the first load from the data layer, until RemoveUser.
    ''' </summary>
    Public Class UserInfoCacheManager

        Private ReadOnly fDataLayer As ThreadSafeDataLayer
        Private ReadOnly fUsers As New Dictionary(Of Integer, MainUserInfo)

        Public Sub New(dataLayer As ThreadSafeDataLayer)
            fDataLayer = dataLayer
        End Sub

        ''' <summary>
        ''' The user's info, loaded when not cached; Nothing when no such user exists.
        ''' </summary>
        Public Function GetUser(userId As Integer) As MainUserInfo
            Dim info As MainUserInfo = Nothing
            SyncLock fUsers
                If fUsers.TryGetValue(userId, info) Then Return info
            End SyncLock
            Using uow As New UnitOfWork(fDataLayer)
                Dim user = uow.GetObjectByKey(Of User)(userId)
                If user Is Nothing Then Return Nothing
                info = MainUserInfo.FromUser(user)
            End Using
            SyncLock fUsers
                fUsers(userId) = info
            End SyncLock
            Return info
        End Function

        Public Sub RemoveUser(userId As Integer)
            SyncLock fUsers
                fUsers.Remove(userId)
            End SyncLock
        End Sub

    End Class
End Namespace
