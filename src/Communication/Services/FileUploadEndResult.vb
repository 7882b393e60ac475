Imports Expand.Extensions
Namespace Communication.Services
    Public Class FileUploadEndResult


        Public Property Successful As Boolean
        Public Property FinalFilename As String
        Public Property ErrorMessage As String


        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Success case: records the final file name and marks the upload successful.
        ''' </summary>
        Public Sub New(FinalFilename As String)
            Me.FinalFilename = FinalFilename
            Me.Successful = True
        End Sub

        ''' <summary>
        ''' Failure case: Successful keeps its default False, and only the exception's summary from
        ''' ToSummaryMessage is kept.
        ''' </summary>
        Public Sub New(ex As Exception)
            Me.ErrorMessage = ex.ToSummaryMessage
        End Sub
    End Class
End Namespace
