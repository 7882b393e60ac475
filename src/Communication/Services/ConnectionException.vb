Namespace Communication.Services
    ''' <summary>
    ''' Exception type with the three usual constructors: no arguments, a message, or a message with
    ''' an inner exception.
    ''' </summary>
    Public Class ConnectionException
        Inherits Exception

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, ex As Exception)
            MyBase.New(message, ex)
        End Sub
    End Class


End Namespace
