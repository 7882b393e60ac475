Imports Microsoft.AspNet.SignalR.Client

''' <summary>
''' Declares no members or base type, so it holds no state.
''' </summary>
Public Class SystemHubProxy

End Class

''' <summary>
''' Also empty, and SystemHubProxy does not inherit from it.
''' </summary>
Public Class HubProxyBase

End Class
