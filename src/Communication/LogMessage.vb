Namespace Communication
''' <summary>
''' Serializable, and Exception stays Nothing for info messages.
''' </summary>
<Serializable>
Public Class LogMessage

    ''' <summary>
    ''' Info is zero, so a LogType left at its default value reads as Info.
    ''' </summary>
    Enum LogType
        Info = 0
        [Error] = 1
    End Enum

    ''' <summary>
    ''' Values are stored as given, without checks, so an Error message can still be built with no
    ''' exception.
    ''' </summary>
    Sub New(ByVal type As LogType, ByVal message As String, Optional ByVal exception As System.Exception = Nothing)
        Me.Type = type
        Me.Message = message
        Me.Exception = exception
    End Sub

    Public Property Type As LogType
    Public Property Message As String
    Public Property Exception As Exception
End Class
End Namespace
