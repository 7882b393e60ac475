Imports System.Runtime.CompilerServices

''' <summary>
''' Info and error lines of the library, written through System.Diagnostics.Trace under the level
''' of ExpandModule.TraceSwitch. The module is declared directly in the root namespace so that its
''' members are reachable from every namespace of the library.
''' </summary>
Public Module LogModule

    ''' <summary>
    ''' Writes an info line. Called with no message it records only the calling method, whose name
    ''' the compiler fills in unless the caller passes it as the second argument.
    ''' </summary>
    Public Sub xInfo(Optional Message As String = Nothing, <CallerMemberName> Optional MethodName As String = "")
        If ExpandModule.TraceSwitch.TraceInfo Then
            Trace.WriteLine(FormatLine(Message, MethodName), "Info")
        End If
    End Sub

    ''' <summary>
    ''' Writes an info line that carries a duration in milliseconds, given positionally or as
    ''' duration:=. A Double second argument binds here and never lands in MethodName.
    ''' </summary>
    Public Sub xInfo(Message As String, Duration As Double, <CallerMemberName> Optional MethodName As String = "")
        If ExpandModule.TraceSwitch.TraceInfo Then
            Trace.WriteLine(String.Format("{0} (duration {1:0.###}ms)", FormatLine(Message, MethodName), Duration), "Info")
        End If
    End Sub

    ''' <summary>
    ''' Writes an error line.
    ''' </summary>
    Public Sub xError(Message As String, <CallerMemberName> Optional MethodName As String = "")
        If ExpandModule.TraceSwitch.TraceError Then
            Trace.WriteLine(FormatLine(Message, MethodName), "Error")
        End If
    End Sub

    Private Function FormatLine(Message As String, MethodName As String) As String
        Dim fLine As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        If Not String.IsNullOrEmpty(MethodName) Then fLine &= " [" & MethodName & "]"
        If Not String.IsNullOrEmpty(Message) Then fLine &= " " & Message
        Return fLine
    End Function

End Module
