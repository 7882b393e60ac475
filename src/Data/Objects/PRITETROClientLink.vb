Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>Links a sale to a client in a PRITETRO database (the link's tool).</summary>
    <Persistent("tblPRITETROClientLink")>
    Public Class PRITETROClientLink
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>The PRITETRO installation the client lives in.</summary>
        Public Property Tool As PRITETROTool
    End Class
End Namespace
