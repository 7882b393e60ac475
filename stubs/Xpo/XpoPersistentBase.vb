' Stand-in for DevExpress XPO (not served by any registry): the base class of persistent classes,
' written from the callers in src and from the declaration convention in
' stubs/Xpo/PERSISTENT-CLASSES.md. Persistent properties are plain auto-properties; the session keeps
' a snapshot of the loaded values and writes the changed ones at commit.
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    Public MustInherit Class PersistentBase

        Private ReadOnly fSession As Session
        Private ReadOnly fCollections As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend fIsDeleted As Boolean

        ''' <summary>A new object registers in the session (unless the session is loading it from the store).</summary>
        Public Sub New(session As Session)
            fSession = session
            If session IsNot Nothing AndAlso Not session.IsLoadingObject Then
                session.RegisterNewObject(Me)
                AfterConstruction()
            End If
        End Sub

        Public ReadOnly Property Session As Session
            Get
                Return fSession
            End Get
        End Property

        Public ReadOnly Property ClassInfo As XPClassInfo
            Get
                Return XPDictionary.GetInfo(Me.GetType())
            End Get
        End Property

        Public ReadOnly Property IsDeleted As Boolean
            Get
                Return fIsDeleted
            End Get
        End Property

        ''' <summary>Marks the object for saving (a UnitOfWork writes at CommitChanges, a plain Session at once).</summary>
        Public Overridable Sub Save()
            fSession.Save(Me)
        End Sub

        ''' <summary>Marks the object for deleting (a UnitOfWork writes at CommitChanges, a plain Session at once).</summary>
        Public Overridable Sub Delete()
            fSession.Delete(Me)
        End Sub

        ''' <summary>The association collection of the property (see its Association attribute).</summary>
        Protected Function GetCollection(Of T)(propertyName As String) As XPCollection(Of T)
            Dim coll As Object = Nothing
            If Not fCollections.TryGetValue(propertyName, coll) Then
                coll = New XPCollection(Of T)(Me, ClassInfo.FindMember(propertyName))
                fCollections.Add(propertyName, coll)
            End If
            Return CType(coll, XPCollection(Of T))
        End Function

        ''' <summary>Called once for a new object (not for one loaded from the store).</summary>
        Protected Overridable Sub AfterConstruction()
        End Sub

        ''' <summary>Called before each write of the object.</summary>
        Protected Overridable Sub OnSaving()
        End Sub

        Friend Sub RaiseSaving()
            OnSaving()
        End Sub

        ''' <summary>The criteria fields of the class: Fields.Username, Fields.Dealer.Status.IsActive.</summary>
        Public Class FieldsClass
            Private ReadOnly fPrefix As String

            Public Sub New()
                fPrefix = ""
            End Sub

            ''' <summary>Fields of the class reached through the property propertyName (a reference or collection).</summary>
            Public Sub New(propertyName As String)
                fPrefix = If(String.IsNullOrEmpty(propertyName), "", propertyName & ".")
            End Sub

            ''' <summary>"prefix.name", or "name" for the fields of the class itself.</summary>
            Protected Function GetNestedName(name As String) As String
                Return fPrefix & name
            End Function
        End Class

        Public Shared ReadOnly Property Fields As New FieldsClass()

    End Class

End Namespace
