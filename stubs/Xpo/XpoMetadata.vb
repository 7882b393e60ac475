' Stand-in for DevExpress XPO (not served by any registry): class metadata of DevExpress.Xpo.Metadata,
' written from the callers in src (Session.GetClassInfo, GetObjectByKey(classInfo, key)) and built by
' reflection from the declaration convention in stubs/Xpo/PERSISTENT-CLASSES.md.
Imports System.Reflection
Imports DevExpress.Xpo.DB

Namespace DevExpress.Xpo.Metadata

    ''' <summary>The class infos of persistent classes (one per type, shared by all dictionaries).</summary>
    Public Class XPDictionary

        Private Shared ReadOnly fInfos As New Dictionary(Of Type, XPClassInfo)

        Public Function GetClassInfo(classType As Type) As XPClassInfo
            Return GetInfo(classType)
        End Function

        Friend Shared Function GetInfo(classType As Type) As XPClassInfo
            SyncLock fInfos
                Dim info As XPClassInfo = Nothing
                If Not fInfos.TryGetValue(classType, info) Then
                    info = New XPClassInfo(classType)
                    fInfos.Add(classType, info)
                End If
                Return info
            End SyncLock
        End Function

        ''' <summary>The persistent classes (those with a table) of the assemblies.</summary>
        Public Function GetClassInfos(ParamArray assemblies As Assembly()) As XPClassInfo()
            Dim list As New List(Of XPClassInfo)
            For Each asm In assemblies
                For Each t In asm.GetTypes()
                    If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(PersistentBase).IsAssignableFrom(t) AndAlso
                       t.GetCustomAttributes(GetType(PersistentAttribute), False).Length > 0 Then
                        list.Add(GetInfo(t))
                    End If
                Next
            Next
            Return list.ToArray()
        End Function
    End Class

    ''' <summary>Table, key, persistent members (own and inherited), references and collections of a class.</summary>
    Public Class XPClassInfo

        Private ReadOnly fClassType As Type
        Private ReadOnly fTableName As String
        Private ReadOnly fMembers As New List(Of XPMemberInfo)
        Private ReadOnly fAllMembers As New Dictionary(Of String, XPMemberInfo)(StringComparer.OrdinalIgnoreCase)
        Private fKey As XPMemberInfo
        Private fTable As DBTable

        Friend Sub New(classType As Type)
            fClassType = classType
            Dim attr = CType(classType.GetCustomAttributes(GetType(PersistentAttribute), False).FirstOrDefault(), PersistentAttribute)
            If attr IsNot Nothing Then fTableName = attr.TableName
            ' Walk from the class to its bases; the most derived declaration of a name wins (Shadows).
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim levels As New List(Of List(Of XPMemberInfo))
            Dim t = classType
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                Dim level As New List(Of XPMemberInfo)
                For Each p In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    If p.GetIndexParameters().Length > 0 Then Continue For
                    If Not seen.Add(p.Name) Then Continue For
                    Dim assoc = CType(p.GetCustomAttributes(GetType(AssociationAttribute), True).FirstOrDefault(), AssociationAttribute)
                    If assoc IsNot Nothing Then
                        Dim m As New XPMemberInfo(Me, p)
                        m.AssociationReferenceName = assoc.ReferencePropertyName
                        m.IsCollection = True
                        fAllMembers(p.Name) = m
                        Continue For
                    End If
                    If p.GetCustomAttributes(GetType(NonPersistentAttribute), True).Length > 0 Then Continue For
                    If Not p.CanRead OrElse Not p.CanWrite OrElse p.GetSetMethod() Is Nothing OrElse p.GetGetMethod() Is Nothing Then Continue For
                    Dim isRef = GetType(PersistentBase).IsAssignableFrom(p.PropertyType)
                    If Not isRef AndAlso DBColumn.GetColumnType(p.PropertyType) = DBColumnType.Unknown Then Continue For
                    Dim member As New XPMemberInfo(Me, p)
                    member.IsReferenceMember = isRef
                    Dim key = CType(p.GetCustomAttributes(GetType(KeyAttribute), True).FirstOrDefault(), KeyAttribute)
                    If key IsNot Nothing AndAlso fKey Is Nothing Then
                        member.IsKey = True
                        member.IsIdentity = key.AutoGenerate
                        fKey = member
                    End If
                    level.Add(member)
                    fAllMembers(p.Name) = member
                Next
                levels.Add(level)
                t = t.BaseType
            End While
            ' Columns from the base class down.
            For i = levels.Count - 1 To 0 Step -1
                fMembers.AddRange(levels(i))
            Next
        End Sub

        Public ReadOnly Property ClassType As Type
            Get
                Return fClassType
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return fClassType.FullName
            End Get
        End Property

        ''' <summary>The table name, Nothing when the class is not stored.</summary>
        Public ReadOnly Property TableName As String
            Get
                Return fTableName
            End Get
        End Property

        Public ReadOnly Property IsPersistent As Boolean
            Get
                Return fTableName IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property KeyProperty As XPMemberInfo
            Get
                Return fKey
            End Get
        End Property

        ''' <summary>The stored members (key, simple and reference properties).</summary>
        Public ReadOnly Property PersistentProperties As IList(Of XPMemberInfo)
            Get
                Return fMembers
            End Get
        End Property

        ''' <summary>A stored member or collection of that name, or Nothing.</summary>
        Public Function FindMember(name As String) As XPMemberInfo
            Dim m As XPMemberInfo = Nothing
            fAllMembers.TryGetValue(name, m)
            Return m
        End Function

        ''' <summary>The table: a column per stored member (references hold the key of the referenced row).</summary>
        Public ReadOnly Property Table As DBTable
            Get
                If fTable Is Nothing Then
                    Dim tbl As New DBTable(fTableName)
                    For Each m In fMembers
                        Dim col As New DBColumn(m.Name, m.IsKey, Nothing, 0, m.ColumnType)
                        col.IsIdentity = m.IsIdentity
                        tbl.AddColumn(col)
                    Next
                    If fKey IsNot Nothing Then tbl.PrimaryKey = New DBPrimaryKey(fKey.Name)
                    fTable = tbl
                End If
                Return fTable
            End Get
        End Property

        ''' <summary>A new instance for loading (the constructor taking the session).</summary>
        Friend Function CreateInstance(session As Session) As PersistentBase
            Return CType(Activator.CreateInstance(fClassType, session), PersistentBase)
        End Function

        Public Overrides Function ToString() As String
            Return fClassType.FullName
        End Function
    End Class

    ''' <summary>A property of a persistent class: simple column, reference, or association collection.</summary>
    Public Class XPMemberInfo

        Private ReadOnly fOwner As XPClassInfo
        Private ReadOnly fProperty As PropertyInfo

        Friend Sub New(owner As XPClassInfo, p As PropertyInfo)
            fOwner = owner
            fProperty = p
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return fProperty.Name
            End Get
        End Property

        Public ReadOnly Property MemberType As Type
            Get
                Return fProperty.PropertyType
            End Get
        End Property

        Public Property IsKey As Boolean
        Public Property IsIdentity As Boolean
        Friend Property IsReferenceMember As Boolean
        Public Property IsCollection As Boolean
        ''' <summary>For a collection: the reference property of the item class that points at the owner.</summary>
        Public Property AssociationReferenceName As String

        Public ReadOnly Property IsPersistent As Boolean
            Get
                Return Not IsCollection
            End Get
        End Property

        ''' <summary>The class info of the referenced class, Nothing for a simple property.</summary>
        Public ReadOnly Property ReferenceType As XPClassInfo
            Get
                If Not IsReferenceMember Then Return Nothing
                Return XPDictionary.GetInfo(fProperty.PropertyType)
            End Get
        End Property

        ''' <summary>The class info of the items of a collection.</summary>
        Public ReadOnly Property CollectionElementType As XPClassInfo
            Get
                If Not IsCollection Then Return Nothing
                Dim t = fProperty.PropertyType
                While t IsNot Nothing
                    If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(XPCollection(Of )) Then
                        Return XPDictionary.GetInfo(t.GetGenericArguments()(0))
                    End If
                    t = t.BaseType
                End While
                Return Nothing
            End Get
        End Property

        ''' <summary>The column type; a reference takes the type of the referenced key.</summary>
        Public ReadOnly Property ColumnType As DBColumnType
            Get
                If IsReferenceMember Then
                    Dim refKey = ReferenceType.KeyProperty
                    If refKey Is Nothing Then Return DBColumnType.Int32
                    Return refKey.ColumnType
                End If
                Return DBColumn.GetColumnType(fProperty.PropertyType)
            End Get
        End Property

        Public Function GetValue(theObject As Object) As Object
            Return fProperty.GetValue(theObject, Nothing)
        End Function

        Public Sub SetValue(theObject As Object, value As Object)
            fProperty.SetValue(theObject, value, Nothing)
        End Sub

        Public Overrides Function ToString() As String
            Return fOwner.ClassType.Name & "." & Name
        End Function
    End Class

End Namespace
