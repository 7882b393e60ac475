Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>A project that notes can be kept on.</summary>
    <Persistent("tblProject")>
    Public Class Project
        Inherits BaseObject

        ''' <summary>
        ''' XPO's constructor; a project is read and saved in the given session.
        ''' </summary>
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property DisplayName As String

        ''' <summary>
        ''' Filled with the notes whose Project reference, under the "Project" association, points
        ''' at this project.
        ''' </summary>
        <Association("Project")>
        Public ReadOnly Property Notes As XPCollection(Of Note)
            Get
                Return GetCollection(Of Note)(NameOf(Notes))
            End Get
        End Property
    End Class
End Namespace
