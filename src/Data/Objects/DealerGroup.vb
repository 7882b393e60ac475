Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>A group of dealers (announcement filter "DG"); dealers join through DealerGroupMembership.</summary>
    <Persistent("tblDealerGroup")>
    Public Class DealerGroup
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
    End Class
End Namespace
