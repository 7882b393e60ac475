Namespace Data.Objects
    ''' <summary>The plain description of a quote tool (its ID and file name), for use without a session.</summary>
    <Serializable>
    Public Class QuoteToolInfo
        Public Property ID As Integer
        Public Property FileName As String
    End Class
End Namespace
