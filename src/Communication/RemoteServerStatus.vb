' Declares an empty class with no members or behaviour of its own.
Namespace Communication
Public Class RemoteServerStatus

End Class
End Namespace
