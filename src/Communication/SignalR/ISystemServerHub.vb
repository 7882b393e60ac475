Namespace Communication.SignalR
''' <summary>
''' Most members return Task. SendMessage and the group chat calls return Task(Of Boolean), and
''' GetConnectedUsers returns its list synchronously.
''' </summary>
Public Interface ISystemServerHub
    Function NotifySecurityRolesModified(ByVal rolesId As IList(Of Int32)) As Task
    Function NotifyLookupDataModified(ByVal dataType As String) As Task
    Function SendSystemMessageAllUsers(ByVal message As SystemMessageModel) As Task
    ''' <summary>
    ''' SendSystemMessage and ForceShutdown target users through a list of Strings, while the
    ''' AllUsers and SystemWide variants take no list.
    ''' </summary>
    Function SendSystemMessage(ByVal users As IList(Of String), ByVal message As SystemMessageModel) As Task
    Function ForceShutdown(ByVal users As IList(Of String), ByVal message As String) As Task
    Function ForceSystemWideShutdown(ByVal message As String) As Task
    Function GetConnectedUsers() As IList(Of ConnectedUserModel)
    Function SendMessage(ByVal message As ChatMessageModel) As Task(Of Boolean)
    Function GroupChatStart(ByVal id As Guid) As Task(Of Boolean)
    Function GroupChatJoin(ByVal id As Guid, ByVal user As String) As Task(Of Boolean)
    ''' <summary>
    ''' GroupChatLeave takes only the chat id, whereas GroupChatJoin also names a user.
    ''' </summary>
    Function GroupChatLeave(ByVal id As Guid) As Task(Of Boolean)
End Interface
End Namespace
