Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>A signed-in session of a user; its GUID is the session token the SignalR hub accepts.</summary>
    <Persistent("tblUserSession")>
    Public Class UserSession
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' Holds the session token; this class does not generate it, so whoever creates the session
        ''' must assign it before saving.
        ''' </summary>
        Public Property GUID As Guid
        ''' <summary>
        ''' The user is kept as a plain id and name, not a reference to User, so no XPO association
        ''' joins them; Username does not follow later renames.
        ''' </summary>
        Public Property UserId As Integer
        Public Property Username As String

        ''' <summary>
        ''' Only GUID and UserId have operands, for finding a session by its token or all sessions
        ''' of a user.
        ''' </summary>
        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property GUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(GUID)))
                End Get
            End Property
            Public ReadOnly Property UserId As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(UserId)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
