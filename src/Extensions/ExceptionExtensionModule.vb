Imports System.Runtime.CompilerServices

Namespace Extensions
    ''' <summary>
    ''' Text forms of an exception for logs, faults and results.
    ''' </summary>
    Public Module ExceptionExtensionModule

        ''' <summary>
        ''' The type and message of the exception followed by those of every inner exception (all
        ''' inner exceptions of an AggregateException), e.g.
        ''' "InvalidOperationException: a ---> IOException: b".
        ''' </summary>
        <Extension>
        Public Function ToFullMessage(ex As Exception) As String
            Dim fAggregate = TryCast(ex, AggregateException)
            If fAggregate IsNot Nothing AndAlso fAggregate.InnerExceptions.Count > 1 Then
                Return ex.ToSummaryMessage & " ---> [" & String.Join(" | ", fAggregate.InnerExceptions.Select(Function(inner) inner.ToFullMessage)) & "]"
            End If
            If ex.InnerException IsNot Nothing Then
                Return ex.ToSummaryMessage & " ---> " & ex.InnerException.ToFullMessage
            End If
            Return ex.ToSummaryMessage
        End Function

        ''' <summary>
        ''' The type and message of the exception alone, e.g. "IOException: b".
        ''' </summary>
        <Extension>
        Public Function ToSummaryMessage(ex As Exception) As String
            Return ex.GetType.Name & ": " & ex.Message
        End Function

    End Module
End Namespace
