Imports System.Text
Imports Expand.Extensions

Namespace Logging
    ''' <summary>
    ''' Error report of the application: records an exception, with the objects the caller attaches
    ''' to it, in the log (System.Diagnostics.Trace).
    ''' </summary>
    Public NotInheritable Class BmsErrorReport

        Public Enum AppTypeEnum
            BmsMainService
        End Enum

        Private Shared fAppType As AppTypeEnum?
        Private Shared ReadOnly fLock As New Object

        ''' <summary>
        ''' Records which application reports, and from the first call on also reports exceptions
        ''' that nothing in the application caught. Later calls only change the application type.
        ''' </summary>
        Public Shared Sub InitialiseWinForms(AppType As AppTypeEnum)
            SyncLock fLock
                If Not fAppType.HasValue Then
                    AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
                End If
                fAppType = AppType
            End SyncLock
        End Sub

        Private Shared Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
            Dim fException = TryCast(e.ExceptionObject, Exception)
            If fException IsNot Nothing Then
                ReportWithObjects(fException, New KeyValuePair(Of String, Object)("IsTerminating", e.IsTerminating))
            End If
        End Sub

        ''' <summary>
        ''' Writes the exception (every message in its chain and its stack trace) and each attached
        ''' name and value to the log as one error entry.
        ''' </summary>
        Public Shared Sub ReportWithObjects(ex As Exception, ParamArray Objects As KeyValuePair(Of String, Object)())
            Dim fReport As New StringBuilder
            fReport.Append(Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
            If fAppType.HasValue Then fReport.Append(" [").Append(fAppType.Value.ToString).Append("]")
            fReport.Append(" Error report: ")
            fReport.AppendLine(ex.ToFullMessage)
            If ex.StackTrace IsNot Nothing Then fReport.AppendLine(ex.StackTrace)
            For Each fItem In Objects
                fReport.Append("  ").Append(fItem.Key).Append(" = ").AppendLine(Describe(fItem.Value))
            Next
            Trace.WriteLine(fReport.ToString.TrimEnd, "Error")
        End Sub

        ''' <summary>
        ''' A list (other than a string) is written as its items, anything else by ToString.
        ''' </summary>
        Private Shared Function Describe(Value As Object) As String
            If Value Is Nothing Then Return "(nothing)"
            If TypeOf Value Is String Then Return CStr(Value)
            Dim fList = TryCast(Value, IEnumerable)
            If fList IsNot Nothing Then
                Dim fItems As New List(Of String)
                For Each fItem In fList
                    fItems.Add(If(fItem Is Nothing, "(nothing)", fItem.ToString))
                Next
                Return "[" & String.Join(", ", fItems) & "]"
            End If
            Return Value.ToString
        End Function

    End Class
End Namespace
