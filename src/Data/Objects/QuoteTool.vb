Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>A quote tool (a file the client downloads from the tool store, by ID and FileName).</summary>
    <Persistent("tblQuoteTool")>
    Public Class QuoteTool
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property FileName As String
    End Class
End Namespace
