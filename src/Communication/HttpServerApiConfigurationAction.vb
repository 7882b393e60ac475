' Action for an HTTP server API configuration: add or update, or delete.
Namespace Communication
    Public Enum HttpServerApiConfigurationAction
        AddOrUpdate
        Delete
    End Enum
End Namespace
