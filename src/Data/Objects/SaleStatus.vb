Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>A status a sale can be in; entering it sends its notifications.</summary>
    <Persistent("tblSaleStatus")>
    Public Class SaleStatus
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Title As String

        ''' <summary>Who is told (and reminded) when a sale changes to this status.</summary>
        <Association("SaleStatus")>
        Public ReadOnly Property Notifications As XPCollection(Of SaleStatusNotification)
            Get
                Return GetCollection(Of SaleStatusNotification)(NameOf(Notifications))
            End Get
        End Property
    End Class
End Namespace
