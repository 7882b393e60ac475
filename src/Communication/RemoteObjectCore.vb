' Declares an empty abstract base class for remote objects.
Namespace Communication
Public MustInherit Class RemoteObjectCore
End Class
End Namespace
