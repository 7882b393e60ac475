Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>The assignment of a sale to a dealer's sales person.</summary>
    <Persistent("tblSaleDealerAssignment")>
    Public Class SaleDealerAssignment
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property SalePerson As User
    End Class
End Namespace
