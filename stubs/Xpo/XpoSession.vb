' Stand-in for DevExpress XPO (not served by any registry): Session, UnitOfWork and NestedUnitOfWork of
' DevExpress.Xpo, written from the callers in src. A session reaches data
' only through the IDataStore statements of its data layer (SelectData/ModifyData), so it works alike
' over the server's SQLite store and over a remote store (BmsClient).
' - Identity map per session; loading an object loads the objects it references (auto-properties
'   cannot load late), collections load on first use.
' - A snapshot of the loaded values tells which columns changed; CommitChanges writes one
'   ModifyData batch: inserts (referenced new objects first; generated keys come back through
'   IdentityParameter/ParameterValue tags), updates of the changed columns, deletes.
Imports System.Globalization
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    Public Class Session
        Implements IDisposable

        Private ReadOnly fDataLayer As IDataLayer
        Private ReadOnly fDictionary As New XPDictionary()
        ' Every object of the session (loaded and new), in the order they came.
        Private ReadOnly fObjects As New List(Of PersistentBase)
        Private ReadOnly fByKey As New Dictionary(Of XPClassInfo, Dictionary(Of Object, PersistentBase))
        Private ReadOnly fNewObjects As New List(Of PersistentBase)
        Private ReadOnly fNewSet As New HashSet(Of PersistentBase)(XpoReferenceComparer.Instance)
        Private ReadOnly fToSave As New HashSet(Of PersistentBase)(XpoReferenceComparer.Instance)
        Private ReadOnly fToDelete As New List(Of PersistentBase)
        Private ReadOnly fSnapshots As New Dictionary(Of PersistentBase, Object())(XpoReferenceComparer.Instance)
        Private fLoading As Integer

        Public Sub New(dataLayer As IDataLayer)
            fDataLayer = dataLayer
        End Sub

        Public ReadOnly Property DataLayer As IDataLayer
            Get
                Return fDataLayer
            End Get
        End Property

        ''' <summary>A UnitOfWork writes at CommitChanges; a plain Session writes Save/Delete at once.</summary>
        Protected Overridable ReadOnly Property WritesAtCommit As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function GetClassInfo(classType As Type) As XPClassInfo
            Return fDictionary.GetClassInfo(classType)
        End Function

#Region "Object registry"

        Friend ReadOnly Property IsLoadingObject As Boolean
            Get
                Return fLoading > 0
            End Get
        End Property

        Friend Sub RegisterNewObject(obj As PersistentBase)
            fObjects.Add(obj)
            fNewObjects.Add(obj)
            fNewSet.Add(obj)
        End Sub

        ''' <summary>True for an object created in this session and not yet written (or handed to the parent).</summary>
        Public Function IsNewObject(obj As Object) As Boolean
            Return TypeOf obj Is PersistentBase AndAlso fNewSet.Contains(CType(obj, PersistentBase))
        End Function

        ''' <summary>An instance built for loading: no registration as new, no AfterConstruction.</summary>
        Friend Function CreateLoadedInstance(ci As XPClassInfo) As PersistentBase
            fLoading += 1
            Try
                Return ci.CreateInstance(Me)
            Finally
                fLoading -= 1
            End Try
        End Function

        Friend Sub RegisterLoadedObject(ci As XPClassInfo, obj As PersistentBase)
            fObjects.Add(obj)
            RegisterKey(ci, obj)
        End Sub

        Private Sub RegisterKey(ci As XPClassInfo, obj As PersistentBase)
            If ci.KeyProperty Is Nothing Then Return
            Dim key = ci.KeyProperty.GetValue(obj)
            ' A key not yet assigned (0, empty Guid) is no identity.
            If key Is Nothing OrElse (key.GetType().IsValueType AndAlso key.Equals(Activator.CreateInstance(key.GetType()))) Then Return
            Dim map As Dictionary(Of Object, PersistentBase) = Nothing
            If Not fByKey.TryGetValue(ci, map) Then
                map = New Dictionary(Of Object, PersistentBase)
                fByKey.Add(ci, map)
            End If
            map(key) = obj
        End Sub

        Friend Function LookupByKey(ci As XPClassInfo, key As Object) As PersistentBase
            If key Is Nothing Then Return Nothing
            Dim map As Dictionary(Of Object, PersistentBase) = Nothing
            If fByKey.TryGetValue(ci, map) Then
                Dim obj As PersistentBase = Nothing
                If map.TryGetValue(key, obj) Then Return obj
            End If
            Return Nothing
        End Function

        ''' <summary>The objects of the session of the class (and its subclasses), loaded and new.</summary>
        Friend Function GetSessionObjects(ci As XPClassInfo) As List(Of PersistentBase)
            Return fObjects.Where(Function(o) ci.ClassType.IsInstanceOfType(o)).ToList()
        End Function

        Friend Sub TakeSnapshot(obj As PersistentBase)
            Dim ci = XPDictionary.GetInfo(obj.GetType())
            fSnapshots(obj) = ci.PersistentProperties.Select(Function(m) m.GetValue(obj)).ToArray()
        End Sub

        ''' <summary>The stored members whose value differs from the snapshot (all for an object without one).</summary>
        Friend Function GetChangedMembers(obj As PersistentBase) As List(Of XPMemberInfo)
            Dim ci = XPDictionary.GetInfo(obj.GetType())
            Dim snapshot As Object() = Nothing
            If Not fSnapshots.TryGetValue(obj, snapshot) Then Return ci.PersistentProperties.ToList()
            Dim changed As New List(Of XPMemberInfo)
            For i = 0 To ci.PersistentProperties.Count - 1
                Dim m = ci.PersistentProperties(i)
                Dim current = m.GetValue(obj)
                Dim old = snapshot(i)
                Dim same As Boolean
                If m.ReferenceType IsNot Nothing Then
                    same = current Is old
                ElseIf current Is Nothing OrElse old Is Nothing Then
                    same = current Is Nothing AndAlso old Is Nothing
                Else
                    same = current.Equals(old)
                End If
                If Not same Then changed.Add(m)
            Next
            Return changed
        End Function

        Friend Function IsMarkedToSave(obj As PersistentBase) As Boolean
            Return fToSave.Contains(obj)
        End Function

#End Region

#Region "Values"

        ''' <summary>A value read from the store (or a key given by the code) as the .NET type of the member.</summary>
        Friend Shared Function ConvertValue(value As Object, targetType As Type) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
            Dim t = If(Nullable.GetUnderlyingType(targetType), targetType)
            If t.IsInstanceOfType(value) Then Return value
            If t.IsEnum Then
                If TypeOf value Is String Then Return [Enum].Parse(t, CStr(value))
                Return [Enum].ToObject(t, Convert.ChangeType(value, [Enum].GetUnderlyingType(t), CultureInfo.InvariantCulture))
            End If
            If t Is GetType(Guid) Then Return New Guid(Convert.ToString(value, CultureInfo.InvariantCulture))
            If t Is GetType(Date) AndAlso TypeOf value Is String Then
                Return Date.Parse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
            End If
            If t Is GetType(Boolean) AndAlso TypeOf value Is String Then
                Dim s = CStr(value)
                Return s = "1" OrElse String.Equals(s, "true", StringComparison.OrdinalIgnoreCase)
            End If
            If t Is GetType(Object) Then Return value
            Return Convert.ChangeType(value, t, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function NormalizeKey(ci As XPClassInfo, key As Object) As Object
            If TypeOf key Is PersistentBase Then key = XpoEvaluator.KeyOf(CType(key, PersistentBase))
            If ci.KeyProperty Is Nothing Then Return key
            Return ConvertValue(key, ci.KeyProperty.MemberType)
        End Function

#End Region

#Region "Loading"

        Private Class PendingReference
            Public Obj As PersistentBase
            Public Member As XPMemberInfo
            Public Key As Object
        End Class

        Friend Function SelectFromStore(stmt As SelectStatement) As SelectStatementResultRow()
            Dim data = fDataLayer.SelectData(stmt)
            If data Is Nothing OrElse data.ResultSet Is Nothing OrElse data.ResultSet.Length = 0 OrElse data.ResultSet(0).Rows Is Nothing Then
                Return New SelectStatementResultRow() {}
            End If
            Return data.ResultSet(0).Rows
        End Function

        ''' <summary>
        ''' The objects of the class matching criteria, as the store has them (this session's instances).
        ''' Criteria naming what has no column are evaluated over the loaded objects.
        ''' </summary>
        Friend Overridable Function LoadObjects(ci As XPClassInfo, criteria As CriteriaOperator, top As Integer) As List(Of PersistentBase)
            If Not ci.IsPersistent Then Throw New InvalidOperationException(ci.FullName & " is not a persistent class (no Persistent attribute).")
            Dim stmt As SelectStatement = Nothing
            Dim inMemory = Not XpoQueryBuilder.TryBuild(ci, criteria, stmt)
            If inMemory Then
                XpoQueryBuilder.TryBuild(ci, Nothing, stmt)
            ElseIf top > 0 Then
                stmt.TopSelectedRecords = top
            End If
            Dim result = Materialize(ci, SelectFromStore(stmt))
            If inMemory Then
                result = result.Where(Function(o) XpoEvaluator.Fit(criteria, o)).ToList()
                If top > 0 Then result = result.Take(top).ToList()
            End If
            Return result
        End Function

        ''' <summary>Objects for the rows (existing instances kept), with their references loaded.</summary>
        Private Function Materialize(ci As XPClassInfo, rows As SelectStatementResultRow()) As List(Of PersistentBase)
            Dim result As New List(Of PersistentBase)
            Dim loaded As New List(Of PersistentBase)
            Dim pending As New List(Of PendingReference)
            MaterializeRows(ci, rows, result, loaded, pending)
            While pending.Count > 0
                Dim nextPending As New List(Of PendingReference)
                ' Load the referenced rows not yet in the session, one statement per class and 500 keys.
                Dim missing As New Dictionary(Of XPClassInfo, List(Of Object))
                For Each p In pending
                    Dim refCi = p.Member.ReferenceType
                    If Not refCi.IsPersistent OrElse refCi.KeyProperty Is Nothing Then Continue For
                    p.Key = NormalizeKey(refCi, p.Key)
                    If LookupByKey(refCi, p.Key) Is Nothing Then
                        Dim keys As List(Of Object) = Nothing
                        If Not missing.TryGetValue(refCi, keys) Then
                            keys = New List(Of Object)
                            missing.Add(refCi, keys)
                        End If
                        If Not keys.Contains(p.Key) Then keys.Add(p.Key)
                    End If
                Next
                For Each entry In missing
                    Dim refCi = entry.Key
                    For start = 0 To entry.Value.Count - 1 Step 500
                        Dim chunk = entry.Value.Skip(start).Take(500).Select(Function(k) CType(New OperandValue(k), CriteriaOperator)).ToArray()
                        Dim stmt As SelectStatement = Nothing
                        XpoQueryBuilder.TryBuild(refCi, Nothing, stmt)
                        stmt.Condition = New InOperator(New QueryOperand(refCi.KeyProperty.Name, "N0", refCi.KeyProperty.ColumnType), chunk)
                        MaterializeRows(refCi, SelectFromStore(stmt), New List(Of PersistentBase), loaded, nextPending)
                    Next
                Next
                For Each p In pending
                    Dim refCi = p.Member.ReferenceType
                    p.Member.SetValue(p.Obj, If(refCi.IsPersistent, LookupByKey(refCi, p.Key), Nothing))
                Next
                pending = nextPending
            End While
            For Each obj In loaded
                TakeSnapshot(obj)
            Next
            Return result
        End Function

        Private Sub MaterializeRows(ci As XPClassInfo, rows As SelectStatementResultRow(), result As List(Of PersistentBase), loaded As List(Of PersistentBase), pending As List(Of PendingReference))
            Dim members = ci.PersistentProperties
            Dim keyIndex = members.IndexOf(ci.KeyProperty)
            For Each row In rows
                Dim values = row.Values
                Dim key = If(keyIndex >= 0, NormalizeKey(ci, values(keyIndex)), Nothing)
                Dim existing = LookupByKey(ci, key)
                If existing IsNot Nothing Then
                    result.Add(existing)
                    Continue For
                End If
                Dim obj = CreateLoadedInstance(ci)
                For i = 0 To members.Count - 1
                    Dim m = members(i)
                    Dim v = values(i)
                    If TypeOf v Is DBNull Then v = Nothing
                    If m.ReferenceType IsNot Nothing Then
                        m.SetValue(obj, Nothing)
                        If v IsNot Nothing Then pending.Add(New PendingReference With {.Obj = obj, .Member = m, .Key = v})
                    Else
                        m.SetValue(obj, ConvertValue(v, m.MemberType))
                    End If
                Next
                RegisterLoadedObject(ci, obj)
                loaded.Add(obj)
                result.Add(obj)
            Next
        End Sub

        ''' <summary>
        ''' The objects matching criteria. InTransaction: evaluated over the session's current objects
        ''' (new and changed ones included, deleted ones left out) after loading the store's matches.
        ''' </summary>
        Friend Function GetObjectsInternal(ci As XPClassInfo, criteria As CriteriaOperator, inTransaction As Boolean, Optional top As Integer = 0) As List(Of PersistentBase)
            If Not inTransaction Then Return LoadObjects(ci, criteria, top)
            LoadObjects(ci, criteria, 0)
            Dim result As New List(Of PersistentBase)
            For Each o In GetSessionObjects(ci)
                If Not o.IsDeleted AndAlso XpoEvaluator.Fit(criteria, o) Then
                    result.Add(o)
                    If top > 0 AndAlso result.Count >= top Then Exit For
                End If
            Next
            Return result
        End Function

        Friend Overridable Function LoadObjectByKey(ci As XPClassInfo, key As Object) As PersistentBase
            Dim crit As New BinaryOperator(New OperandProperty(ci.KeyProperty.Name), New OperandValue(key), BinaryOperatorType.Equal)
            Return LoadObjects(ci, crit, 1).FirstOrDefault()
        End Function

#End Region

#Region "Queries"

        Public Function FindObject(Of T)(criteria As CriteriaOperator) As T
            Return FindObject(Of T)(PersistentCriteriaEvaluationBehavior.BeforeTransaction, criteria)
        End Function

        Public Function FindObject(Of T)(behavior As PersistentCriteriaEvaluationBehavior, criteria As CriteriaOperator) As T
            Return CType(CObj(GetObjectsInternal(GetClassInfo(GetType(T)), criteria, behavior = PersistentCriteriaEvaluationBehavior.InTransaction, 1).FirstOrDefault()), T)
        End Function

        Public Function GetObjectByKey(Of T)(key As Object) As T
            Return CType(GetObjectByKey(GetClassInfo(GetType(T)), key), T)
        End Function

        ''' <summary>The object with the key: from the session, else from the store; Nothing when there is none.</summary>
        Public Function GetObjectByKey(classInfo As XPClassInfo, key As Object) As Object
            If key Is Nothing OrElse classInfo.KeyProperty Is Nothing Then Return Nothing
            key = NormalizeKey(classInfo, key)
            Dim obj = LookupByKey(classInfo, key)
            If obj IsNot Nothing Then Return obj
            For Each n In fNewObjects
                If classInfo.ClassType.IsInstanceOfType(n) AndAlso key.Equals(classInfo.KeyProperty.GetValue(n)) Then Return n
            Next
            Return LoadObjectByKey(classInfo, key)
        End Function

        ''' <summary>
        ''' The expression's value for the first of the objects of T matching criteria.
        ''' </summary>
        Public Function Evaluate(Of T)(expression As CriteriaOperator, criteria As CriteriaOperator) As Object
            Dim objs = GetObjectsInternal(GetClassInfo(GetType(T)), criteria, False)
            If objs.Count = 0 Then Return Nothing
            ' Only the first matching object, in the order the store returns the rows, is
            ' evaluated here, unlike DevExpress XPO, where Evaluate computes the expression
            ' (typically an aggregate such as Count() or Sum()) over all objects matching the
            ' criteria.
            Return XpoEvaluator.Evaluate(expression, objs(0))
        End Function

        ''' <summary>The objects of T for LINQ (loaded from the store, then queried in memory).</summary>
        Public Function Query(Of T)() As IQueryable(Of T)
            ' Every object of T is loaded from the store and the LINQ query then runs in memory
            ' over that list, unlike DevExpress XPO, whose Query returns an XPQuery that
            ' translates the LINQ expression into a query for the data store.
            Return GetObjectsInternal(GetClassInfo(GetType(T)), Nothing, False).Cast(Of T)().ToList().AsQueryable()
        End Function

#End Region

#Region "Changes"

        Public Sub Save(theObject As Object)
            Dim obj = CType(theObject, PersistentBase)
            If obj.IsDeleted Then Return
            fToSave.Add(obj)
            If Not WritesAtCommit Then CommitChanges()
        End Sub

        Public Sub Delete(theObject As Object)
            Dim obj = CType(theObject, PersistentBase)
            If obj.IsDeleted Then Return
            obj.fIsDeleted = True
            fToSave.Remove(obj)
            If Not fNewSet.Contains(obj) Then fToDelete.Add(obj)
            If Not WritesAtCommit Then CommitChanges()
        End Sub

        ''' <summary>The objects a commit writes: new ones, then loaded ones marked or changed.</summary>
        Friend Function GetObjectsToSave() As List(Of PersistentBase)
            Dim list As New List(Of PersistentBase)
            For Each o In fNewObjects
                If Not o.IsDeleted Then list.Add(o)
            Next
            For Each o In fObjects
                If fNewSet.Contains(o) OrElse o.IsDeleted Then Continue For
                If fToSave.Contains(o) OrElse GetChangedMembers(o).Count > 0 Then list.Add(o)
            Next
            Return list
        End Function

        Friend Function GetObjectsToDelete() As List(Of PersistentBase)
            Return fToDelete.ToList()
        End Function

        ''' <summary>After a commit: the written objects are plain loaded objects, the deleted ones leave the session.</summary>
        Friend Sub AcceptChanges(saved As IEnumerable(Of PersistentBase))
            For Each o In saved
                RegisterKey(XPDictionary.GetInfo(o.GetType()), o)
                TakeSnapshot(o)
            Next
            For Each o In fToDelete
                Forget(o)
            Next
            For Each o In fNewObjects
                If o.IsDeleted Then Forget(o)
            Next
            fNewObjects.Clear()
            fNewSet.Clear()
            fToSave.Clear()
            fToDelete.Clear()
        End Sub

        Private Sub Forget(o As PersistentBase)
            fObjects.Remove(o)
            fSnapshots.Remove(o)
            Dim ci = XPDictionary.GetInfo(o.GetType())
            Dim map As Dictionary(Of Object, PersistentBase) = Nothing
            If ci.KeyProperty IsNot Nothing AndAlso fByKey.TryGetValue(ci, map) Then
                Dim key = ci.KeyProperty.GetValue(o)
                If key IsNot Nothing AndAlso map.ContainsKey(key) AndAlso map(key) Is o Then map.Remove(key)
            End If
        End Sub

        ''' <summary>Writes the new, changed and deleted objects in one ModifyData call.</summary>
        Public Overridable Sub CommitChanges()
            Dim toSave = GetObjectsToSave()
            For Each o In toSave
                o.RaiseSaving()
            Next
            toSave = GetObjectsToSave()
            Dim newOnes = OrderForInsert(toSave.Where(Function(o) fNewSet.Contains(o)).ToList())
            ' A tag per new object whose key the store generates; later statements refer to it.
            Dim tags As New Dictionary(Of PersistentBase, Object)(XpoReferenceComparer.Instance)
            Dim nextTag = 1
            For Each o In newOnes
                Dim key = XPDictionary.GetInfo(o.GetType()).KeyProperty
                If key IsNot Nothing AndAlso key.IsIdentity Then
                    tags.Add(o, nextTag)
                    nextTag += 1
                End If
            Next
            Dim statements As New List(Of ModificationStatement)
            Dim inserts As New Dictionary(Of PersistentBase, InsertStatement)(XpoReferenceComparer.Instance)
            For Each o In newOnes
                Dim ci = XPDictionary.GetInfo(o.GetType())
                Dim ins As New InsertStatement(ci.Table, "N0")
                For Each m In ci.PersistentProperties
                    If m.IsKey AndAlso m.IsIdentity Then Continue For
                    ins.Operands.Add(New QueryOperand(m.Name, "N0", m.ColumnType))
                    ins.Parameters.Add(ParameterFor(m, o, tags))
                Next
                If tags.ContainsKey(o) Then
                    ins.IdentityColumn = ci.KeyProperty.Name
                    ins.IdentityColumnType = ci.KeyProperty.ColumnType
                    ins.IdentityParameter = New ParameterValue() With {.Tag = tags(o)}
                End If
                statements.Add(ins)
                inserts.Add(o, ins)
            Next
            For Each o In toSave
                If fNewSet.Contains(o) Then Continue For
                Dim ci = XPDictionary.GetInfo(o.GetType())
                Dim upd As New UpdateStatement(ci.Table, "N0")
                For Each m In GetChangedMembers(o)
                    If m.IsKey Then Continue For
                    upd.Operands.Add(New QueryOperand(m.Name, "N0", m.ColumnType))
                    upd.Parameters.Add(ParameterFor(m, o, tags))
                Next
                If upd.Operands.Count = 0 Then Continue For
                upd.Condition = KeyCondition(ci, o)
                statements.Add(upd)
            Next
            For Each o In fToDelete
                Dim ci = XPDictionary.GetInfo(o.GetType())
                statements.Add(New DeleteStatement(ci.Table, "N0") With {.Condition = KeyCondition(ci, o)})
            Next
            If statements.Count > 0 Then
                Dim result = fDataLayer.ModifyData(statements.ToArray())
                For Each entry In tags
                    Dim ins = inserts(entry.Key)
                    Dim identity As ParameterValue = Nothing
                    If result IsNot Nothing AndAlso result.Identities IsNot Nothing Then
                        identity = result.Identities.FirstOrDefault(Function(p) p IsNot Nothing AndAlso Object.Equals(p.Tag, entry.Value))
                    End If
                    Dim value = If(identity IsNot Nothing, identity.Value, ins.IdentityParameter.Value)
                    Dim key = XPDictionary.GetInfo(entry.Key.GetType()).KeyProperty
                    key.SetValue(entry.Key, ConvertValue(value, key.MemberType))
                Next
            End If
            AcceptChanges(toSave)
        End Sub

        Private Shared Function KeyCondition(ci As XPClassInfo, o As PersistentBase) As CriteriaOperator
            Return New BinaryOperator(New QueryOperand(ci.KeyProperty.Name, "N0", ci.KeyProperty.ColumnType), New OperandValue(ci.KeyProperty.GetValue(o)), BinaryOperatorType.Equal)
        End Function

        ''' <summary>The value of a member as a statement parameter; a reference to a new object with a generated key is a tagged ParameterValue.</summary>
        Private Shared Function ParameterFor(m As XPMemberInfo, o As PersistentBase, tags As Dictionary(Of PersistentBase, Object)) As OperandValue
            Dim v = m.GetValue(o)
            If m.ReferenceType IsNot Nothing Then
                If v Is Nothing Then Return New OperandValue(Nothing)
                Dim refObj = CType(v, PersistentBase)
                If tags.ContainsKey(refObj) Then Return New ParameterValue() With {.Tag = tags(refObj)}
                Return New OperandValue(XpoEvaluator.KeyOf(refObj))
            End If
            Return New OperandValue(v)
        End Function

        ''' <summary>New objects ordered so that an object comes after the new objects it references.</summary>
        Private Shared Function OrderForInsert(newOnes As List(Of PersistentBase)) As List(Of PersistentBase)
            Dim pending As New HashSet(Of PersistentBase)(newOnes, XpoReferenceComparer.Instance)
            Dim done As New HashSet(Of PersistentBase)(XpoReferenceComparer.Instance)
            Dim ordered As New List(Of PersistentBase)
            Dim visit As Action(Of PersistentBase) = Nothing
            visit = Sub(o)
                        If Not pending.Contains(o) OrElse Not done.Add(o) Then Return
                        For Each m In XPDictionary.GetInfo(o.GetType()).PersistentProperties
                            If m.ReferenceType Is Nothing Then Continue For
                            Dim r = TryCast(m.GetValue(o), PersistentBase)
                            If r IsNot Nothing Then visit(r)
                        Next
                        ordered.Add(o)
                    End Sub
            For Each o In newOnes
                visit(o)
            Next
            Return ordered
        End Function

        ''' <summary>A unit of work inside this session: its CommitChanges hands the changes to this session.</summary>
        Public Function BeginNestedUnitOfWork() As NestedUnitOfWork
            Return New NestedUnitOfWork(Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
            fObjects.Clear()
            fByKey.Clear()
            fNewObjects.Clear()
            fNewSet.Clear()
            fToSave.Clear()
            fToDelete.Clear()
            fSnapshots.Clear()
        End Sub

#End Region

    End Class

    ''' <summary>A session that writes Save/Delete and changed objects at CommitChanges.</summary>
    Public Class UnitOfWork
        Inherits Session

        Public Sub New(dataLayer As IDataLayer)
            MyBase.New(dataLayer)
        End Sub

        Protected Overrides ReadOnly Property WritesAtCommit As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A unit of work over a parent session: it holds its own copies of the parent's objects
    ''' (GetNestedObject), and its CommitChanges hands new, changed and deleted objects to the parent,
    ''' which writes them at its own commit.
    ''' </summary>
    Public Class NestedUnitOfWork
        Inherits UnitOfWork

        Private ReadOnly fParent As Session
        Private ReadOnly fToNested As New Dictionary(Of PersistentBase, PersistentBase)(XpoReferenceComparer.Instance)
        Private ReadOnly fToParent As New Dictionary(Of PersistentBase, PersistentBase)(XpoReferenceComparer.Instance)

        Friend Sub New(parent As Session)
            MyBase.New(parent.DataLayer)
            fParent = parent
        End Sub

        Public ReadOnly Property Parent As Session
            Get
                Return fParent
            End Get
        End Property

        ''' <summary>The object of the parent session as an object of this unit.</summary>
        Public Function GetNestedObject(Of T)(obj As T) As T
            Return CType(CObj(GetNestedCopy(CType(CObj(obj), PersistentBase))), T)
        End Function

        Private Function GetNestedCopy(parentObj As PersistentBase) As PersistentBase
            If parentObj Is Nothing Then Return Nothing
            If parentObj.Session IsNot fParent Then Return parentObj
            Dim nested As PersistentBase = Nothing
            If fToNested.TryGetValue(parentObj, nested) Then Return nested
            Dim ci = XPDictionary.GetInfo(parentObj.GetType())
            nested = CreateLoadedInstance(ci)
            fToNested.Add(parentObj, nested)
            fToParent.Add(nested, parentObj)
            For Each m In ci.PersistentProperties
                Dim v = m.GetValue(parentObj)
                If m.ReferenceType IsNot Nothing Then v = GetNestedCopy(CType(v, PersistentBase))
                m.SetValue(nested, v)
            Next
            RegisterLoadedObject(ci, nested)
            TakeSnapshot(nested)
            Return nested
        End Function

        Private Function ToParent(obj As PersistentBase) As PersistentBase
            If obj Is Nothing Then Return Nothing
            Dim p As PersistentBase = Nothing
            If fToParent.TryGetValue(obj, p) Then Return p
            Return obj
        End Function

        Friend Overrides Function LoadObjects(ci As XPClassInfo, criteria As CriteriaOperator, top As Integer) As List(Of PersistentBase)
            Dim parentCriteria = XpoEvaluator.MapValues(criteria, AddressOf ToParent)
            Return fParent.GetObjectsInternal(ci, parentCriteria, True, top).Select(AddressOf GetNestedCopy).ToList()
        End Function

        Friend Overrides Function LoadObjectByKey(ci As XPClassInfo, key As Object) As PersistentBase
            Return GetNestedCopy(CType(fParent.GetObjectByKey(ci, key), PersistentBase))
        End Function

        ''' <summary>Hands the new, changed and deleted objects to the parent session.</summary>
        Public Overrides Sub CommitChanges()
            Dim toSave = GetObjectsToSave()
            For Each o In toSave
                o.RaiseSaving()
            Next
            toSave = GetObjectsToSave()
            ' Parent objects for the new ones first, so references between them can be mapped.
            Dim created As New List(Of PersistentBase)
            For Each o In toSave
                If Not IsNewObject(o) Then Continue For
                Dim ci = XPDictionary.GetInfo(o.GetType())
                Dim p = fParent.CreateLoadedInstance(ci)
                fParent.RegisterNewObject(p)
                fToNested.Add(p, o)
                fToParent.Add(o, p)
                created.Add(o)
            Next
            For Each o In toSave
                Dim p = fToParent(o)
                Dim members = If(created.Contains(o), XPDictionary.GetInfo(o.GetType()).PersistentProperties.ToList(), GetChangedMembers(o))
                For Each m In members
                    Dim v = m.GetValue(o)
                    If m.ReferenceType IsNot Nothing Then v = ToParent(CType(v, PersistentBase))
                    m.SetValue(p, v)
                Next
                If IsMarkedToSave(o) Then fParent.Save(p)
            Next
            For Each o In GetObjectsToDelete()
                Dim p As PersistentBase = Nothing
                If fToParent.TryGetValue(o, p) Then fParent.Delete(p)
            Next
            AcceptChanges(toSave)
        End Sub
    End Class

End Namespace
