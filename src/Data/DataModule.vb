Imports Expand.Core.Setting

Namespace Data
    ''' <summary>
    ''' Process-wide hooks that tell code without a session of its own where sessions, the current
    ''' user and the site's settings come from. A server site sets them when its database layer is
    ''' made; the client sets them through CommunicationModule.CurrentBmsClient.
    ''' </summary>
    Public Module DataModule

        ''' <summary>
        ''' Makes a session for a user id; Nothing when no data layer is available.
        ''' </summary>
        Public OnCreateSession As Func(Of Integer, ExpandSession)

        ''' <summary>
        ''' Gives the id of the user signed in.
        ''' </summary>
        Public OnGetCurrentUserId As Func(Of Integer)

        ''' <summary>
        ''' Gives the settings of the site this process serves.
        ''' </summary>
        Public OnGetSiteSetting As Func(Of IServerSiteSetting)

        ''' <summary>
        ''' A session from OnCreateSession; Nothing when it is not set.
        ''' </summary>
        Public Function CreateSession(userId As Integer) As ExpandSession
            Dim creator = OnCreateSession
            If creator Is Nothing Then Return Nothing
            Return creator(userId)
        End Function

        ''' <summary>
        ''' The current site's settings from OnGetSiteSetting; Nothing when it is not set.
        ''' </summary>
        Public Function GetSiteSetting() As IServerSiteSetting
            Dim getter = OnGetSiteSetting
            If getter Is Nothing Then Return Nothing
            Return getter()
        End Function

    End Module
End Namespace
