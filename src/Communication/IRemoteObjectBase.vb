Namespace Communication
    ''' <summary>
    ''' What every remote client object reports about its connection.
    ''' </summary>
    Public Interface IRemoteObjectBase
        ReadOnly Property IsConnected As Boolean
    End Interface
End Namespace
