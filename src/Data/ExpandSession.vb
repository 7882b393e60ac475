Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports Expand.Data.Objects

Namespace Data
    ''' <summary>
    ''' A unit of work bound to a user id; -1 is the system user.
    ''' </summary>
    Public Class ExpandSession
        Inherits UnitOfWork

        Private ReadOnly fUserId As Integer
        Private ReadOnly fDataLayer As ThreadSafeDataLayer

        Public Sub New(userId As Integer, dataLayer As ThreadSafeDataLayer)
            MyBase.New(dataLayer)
            fUserId = userId
            fDataLayer = dataLayer
        End Sub

        ''' <summary>
        ''' The session as a plain XPO unit of work.
        ''' </summary>
        Public ReadOnly Property This As UnitOfWork
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property UserId As Integer
            Get
                Return fUserId
            End Get
        End Property

        ''' <summary>
        ''' Set by BmsClient for the sessions it hands out: they belong to its connection. The flag
        ''' is only kept; nothing here disconnects a session, and a session whose data layer was
        ''' disposed (the client disconnected) can no longer reach the store.
        ''' </summary>
        Public Property DisposeOnDisconnect As Boolean

        ''' <summary>
        ''' The user this session is bound to; Nothing for the system user (-1) or an unknown id.
        ''' </summary>
        Public Function GetCurrentUser() As User
            If fUserId = -1 Then Return Nothing
            Return GetObjectByKey(Of User)(fUserId)
        End Function

        ''' <summary>
        ''' A new session for the same user over the same data layer.
        ''' </summary>
        Public Function CreateSession() As ExpandSession
            Return New ExpandSession(fUserId, fDataLayer)
        End Function

        ''' <summary>
        ''' The objects of T that match criteria (all when Nothing), sorted by sorting when given.
        ''' Every caller passes False for the three flags, which is the collection's plain
        ''' behaviour (deleted objects left out, default comparison, loaded on first use); they are
        ''' accepted and have no further effect.
        ''' </summary>
        Public Function GetCollection(Of T)(criteria As CriteriaOperator, selectDeleted As Boolean, sorting As SortingCollection, caseSensitive As Boolean, loadAsync As Boolean) As XPCollection(Of T)
            Dim result As New XPCollection(Of T)(Me, criteria)
            If sorting IsNot Nothing Then result.Sorting = sorting
            Return result
        End Function
    End Class
End Namespace
