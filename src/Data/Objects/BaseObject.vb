Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' The base of every persistent class: an integer key made by the store, who created the row
    ''' and when, and the edit lock (LockedBy/LockedOn) that SetObjectLock and IsObjectLocked
    ''' manage. It is not stored itself; every persistent class stores these columns in its table.
    ''' </summary>
    Public MustInherit Class BaseObject
        Inherits PersistentBase

        ''' <summary>True once CreatedBy was set by hand (import, queued mail), so saving keeps it.</summary>
        Private fCreatedBySet As Boolean

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)>
        Public Property ID As Integer

        ''' <summary>The key as an integer (the type-free form the lock and activity calls compare).</summary>
        Public Function GetID() As Integer
            Return ID
        End Function

        ''' <summary>The user holding the edit lock; Nothing when the object is not locked.</summary>
        Public Property LockedBy As User
        ''' <summary>When the lock was taken; a lock older than 5 minutes counts as released.</summary>
        Public Property LockedOn As Date?

        Public Property CreatedBy As User
        Public Property CreatedOn As Date

        ''' <summary>Locks the object for the user with the given id.</summary>
        Public Sub SetLock(userId As Integer, at As Date)
            LockedBy = Session.GetObjectByKey(Of User)(userId)
            LockedOn = at
        End Sub

        Public Sub ReleaseLock()
            LockedBy = Nothing
            LockedOn = Nothing
        End Sub

        ''' <summary>
        ''' Marks the object for saving and, when CommitChanges, writes the session's changes at once.
        ''' The second and third flags are False at every call in the code, which gives them no
        ''' meaning; they are accepted and have no effect.
        ''' </summary>
        Public Overloads Sub Save(CommitChanges As Boolean, Flag2 As Boolean, Flag3 As Boolean)
            Save()
            If CommitChanges Then Session.CommitChanges()
        End Sub

        ''' <summary>Marks the object for deleting and, when CommitChanges, writes the session's changes at once.</summary>
        Public Overloads Sub Delete(CommitChanges As Boolean)
            Delete()
            If CommitChanges Then Session.CommitChanges()
        End Sub

        ''' <summary>
        ''' As Delete(CommitChanges). The second flag is False at every call in the code, which
        ''' gives it no meaning; it is accepted and has no effect.
        ''' </summary>
        Public Overloads Sub Delete(CommitChanges As Boolean, Flag2 As Boolean)
            Delete(CommitChanges)
        End Sub

        ''' <summary>Sets who created the row, for a row recorded on behalf of another user.</summary>
        Public Sub SetImportedCreatedBy(user As User)
            CreatedBy = user
            fCreatedBySet = True
        End Sub

        ''' <summary>Sets who created the row and when, replacing the values taken at creation.</summary>
        Public Sub OverrideCreatedBy(user As User, createdOn As Date)
            CreatedBy = user
            Me.CreatedOn = createdOn
            fCreatedBySet = True
        End Sub

        ''' <summary>
        ''' The object's session as an Expand session (with its user); for an object of a nested unit
        ''' of work, the Expand session the unit was begun on. Nothing when the object lives in a
        ''' plain XPO session.
        ''' </summary>
        Public ReadOnly Property ISession As Expand.Data.ExpandSession
            Get
                Dim owner As Session = Session
                While TypeOf owner Is NestedUnitOfWork
                    owner = CType(owner, NestedUnitOfWork).Parent
                End While
                Return TryCast(owner, Expand.Data.ExpandSession)
            End Get
        End Property

        ''' <summary>The same object loaded in another session (itself when session is its own).</summary>
        Public Function FromSession(session As Session) As BaseObject
            If session Is Me.Session Then Return Me
            Return TryCast(session.GetObjectByKey(session.GetClassInfo(Me.GetType()), ID), BaseObject)
        End Function

        ''' <summary>New objects are created now by the session's user.</summary>
        Protected Overrides Sub AfterConstruction()
            MyBase.AfterConstruction()
            CreatedOn = Now
            CreatedBy = GetSessionUser()
        End Sub

        Protected Overrides Sub OnSaving()
            MyBase.OnSaving()
            If CreatedOn = Nothing Then CreatedOn = Now
            If CreatedBy Is Nothing AndAlso Not fCreatedBySet Then CreatedBy = GetSessionUser()
        End Sub

        ''' <summary>The user of the Expand session the object lives in; Nothing for the system user or a plain session.</summary>
        Private Function GetSessionUser() As User
            Dim expandSession = ISession
            If expandSession Is Nothing OrElse expandSession.UserId <= 0 Then Return Nothing
            Return Session.GetObjectByKey(Of User)(expandSession.UserId)
        End Function

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property ID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(ID)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
