Namespace Communication.SignalR
''' <summary>
''' Every member returns Task, so the caller can await delivery. The parameters mirror the delegates
''' in EventHandlers: a String data type, role ids as IList(Of Int32), and a ConnectedUserModel for
''' connect and disconnect.
''' </summary>
Public Interface ISystemClientHub
    Function ForceShutdown(ByVal admin As String, ByVal message As String) As Task
    Function SystemMessage(ByVal message As SystemMessageModel) As Task
    Function LookupDataChanged(ByVal datatype As String) As Task
    Function SecurityRolesModified(ByVal roleIds As IList(Of Int32)) As Task
    Function UserStateChanged(ByVal User As ConnectedUserModel) As Task
    Function UserDisconnected(ByVal User As ConnectedUserModel) As Task
    Function UserConnected(ByVal User As ConnectedUserModel) As Task
    Function ChatMessage(ByVal message As ChatMessageModel) As Task
    Function OfflineMessages(ByVal message As IList(Of ChatMessageModel)) As Task
    ''' <summary>
    ''' Group chats are identified by Guid. GroupChatStarted sends the whole current user list,
    ''' while the joined and left calls send a single user.
    ''' </summary>
    Function GroupChatStarted(ByVal id As Guid, ByVal currentUsers As IList(Of ConnectedUserModel)) As Task
    Function GroupChatUserLeft(ByVal id As Guid, ByVal user As ConnectedUserModel) As Task
    Function GroupChatUserJoined(ByVal id As Guid, ByVal user As ConnectedUserModel) As Task
End Interface
End Namespace
