Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>A PRITETRO installation known to BMS.</summary>
    <Persistent("tblPRITETROTool")>
    Public Class PRITETROTool
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' The PRITETRO database name: the folder of the database under the server's PRITETRO
        ''' data storage path.
        ''' </summary>
        Public Property FolderLocation As String
    End Class
End Namespace
