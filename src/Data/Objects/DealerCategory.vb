Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>A category of dealers (announcement filter "DC").</summary>
    <Persistent("tblDealerCategory")>
    Public Class DealerCategory
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
    End Class
End Namespace
