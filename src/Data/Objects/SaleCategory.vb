Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>The type of a sale ("Sale Type" in notifications).</summary>
    <Persistent("tblSaleCategory")>
    Public Class SaleCategory
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Title As String
    End Class
End Namespace
