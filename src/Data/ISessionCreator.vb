Imports DevExpress.Xpo

Namespace Data
    ''' <summary>
    ''' Anything that hands out ExpandSessions over its data layer: the site's DbLayer, the services
    ''' (CoreService, BmsService) and the client (BmsClient through IBmsClient).
    ''' </summary>
    Public Interface ISessionCreator
        ''' <summary>
        ''' The implementer's default session (system user for the DbLayer and CoreService, the
        ''' current user for BmsService and BmsClient).
        ''' </summary>
        Function CreateSession() As ExpandSession
        ''' <summary>
        ''' A session bound to the given user id (-1 is the system user).
        ''' </summary>
        Function CreateSession(userId As Integer) As ExpandSession
        ReadOnly Property DataLayer As ThreadSafeDataLayer
    End Interface

    ''' <summary>
    ''' The user a client is signed in as.
    ''' </summary>
    Public Interface IUserState
        ReadOnly Property CurrentUserId As Integer
    End Interface
End Namespace
