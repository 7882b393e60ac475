Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>A client (customer) of the dealers, the party a sale is made to.</summary>
    <Persistent("tblClient")>
    Public Class Client
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property DisplayName As String

        <Association("Client")>
        Public ReadOnly Property Notes As XPCollection(Of Note)
            Get
                Return GetCollection(Of Note)(NameOf(Notes))
            End Get
        End Property
    End Class
End Namespace
