Namespace Communication.Services

''' <summary>
''' Handlers get the sender and the changed data type as one String, the same single argument that
''' LookupDataChanged in ISystemClientHub carries.
''' </summary>
Public Delegate Sub LookupDataChangedEventHandler(ByVal sender As Object, ByVal dataType As String)

''' <summary>
''' All offline messages arrive together as one list, in the same shape as OfflineMessages in
''' ISystemClientHub.
''' </summary>
Public Delegate Sub OfflineMessagesReceivedEventHandler(ByVal sender As Object, ByVal messages As IList(Of Expand.Communication.SignalR.ChatMessageModel))

''' <summary>
''' Role ids come as IList(Of Integer), the same shape as SecurityRolesModified's IList(Of Int32).
''' </summary>
Public Delegate Sub SecurityRolesModifiedEventHandler(ByVal sender As Object, ByVal roleIds As IList(Of Integer))

Public Delegate Sub SystemMessageReceivedEventHandler(ByVal sender As Object, ByVal message As Expand.Communication.SignalR.SystemMessageModel)

Public Delegate Sub UserConnectedEventHandler(ByVal sender As Object, ByVal user As Expand.Communication.SignalR.ConnectedUserModel)

Public Delegate Sub UserDisconnectedEventHandler(ByVal sender As Object, ByVal user As Expand.Communication.SignalR.ConnectedUserModel)

End Namespace
