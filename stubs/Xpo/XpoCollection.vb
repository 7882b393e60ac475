' Stand-in for DevExpress XPO (not served by any registry): XPCollection(Of T) and its sorting classes,
' written from the callers in src (association collections of the model classes: For Each, Count,
' indexer, Add, Remove, Filter, LINQ; session queries through ExpandSession.GetCollection).
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    ''' <summary>A property (path) to sort by.</summary>
    Public Class SortProperty
        Public Property PropertyName As String
        Public Property Direction As SortingDirection
    End Class

    Public Class SortingCollection
        Inherits List(Of SortProperty)
    End Class

    ''' <summary>
    ''' The objects of T of a session. An association collection (an owner's collection property) shows
    ''' the session's objects whose association reference points at the owner (loaded from the store on
    ''' first use); a query collection shows the objects matching its criteria. Deleted objects are
    ''' left out; Filter narrows what is shown.
    ''' </summary>
    Public Class XPCollection(Of T)
        Implements IList(Of T)

        Private ReadOnly fSession As Session
        Private ReadOnly fItemInfo As XPClassInfo
        Private ReadOnly fOwner As PersistentBase
        Private ReadOnly fReference As XPMemberInfo
        Private ReadOnly fCriteria As CriteriaOperator
        Private fOwnerLoaded As Boolean
        Private fItems As List(Of T)

        ''' <summary>The objects of T matching criteria (all when Nothing).</summary>
        Public Sub New(session As Session, criteria As CriteriaOperator)
            fSession = session
            fItemInfo = XPDictionary.GetInfo(GetType(T))
            fCriteria = criteria
        End Sub

        ''' <summary>The association collection of collectionMember on owner.</summary>
        Friend Sub New(owner As PersistentBase, collectionMember As XPMemberInfo)
            fSession = owner.Session
            fOwner = owner
            fItemInfo = XPDictionary.GetInfo(GetType(T))
            fReference = fItemInfo.FindMember(collectionMember.AssociationReferenceName)
        End Sub

        ''' <summary>Narrows what the collection shows (Nothing: everything).</summary>
        Public Property Filter As CriteriaOperator

        Public Property Sorting As SortingCollection

        ''' <summary>The items shown now.</summary>
        Private Function GetItems() As List(Of T)
            Dim source As IEnumerable(Of Object)
            If fOwner IsNot Nothing Then
                If Not fOwnerLoaded Then
                    fOwnerLoaded = True
                    If Not fSession.IsNewObject(fOwner) Then
                        fSession.GetObjectsInternal(fItemInfo, New BinaryOperator(New OperandProperty(fReference.Name), New OperandValue(fOwner), BinaryOperatorType.Equal), False)
                    End If
                End If
                source = fSession.GetSessionObjects(fItemInfo).Where(Function(o) fReference.GetValue(o) Is fOwner)
            Else
                If fItems Is Nothing Then fItems = fSession.GetObjectsInternal(fItemInfo, fCriteria, False).Cast(Of T)().ToList()
                source = fItems.Cast(Of Object)()
            End If
            Dim list = source.Where(Function(o) Not CType(o, PersistentBase).IsDeleted AndAlso XpoEvaluator.Fit(Filter, o)).ToList()
            If Sorting IsNot Nothing AndAlso Sorting.Count > 0 Then
                list.Sort(Function(a, b)
                              For Each sp In Sorting
                                  Dim c = XpoEvaluator.CompareValues(XpoEvaluator.GetPathValue(a, sp.PropertyName), XpoEvaluator.GetPathValue(b, sp.PropertyName))
                                  If c <> 0 Then Return If(sp.Direction = SortingDirection.Descending, -c, c)
                              Next
                              Return 0
                          End Function)
            End If
            Return list.Cast(Of T)().ToList()
        End Function

        Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
            Get
                Return GetItems().Count
            End Get
        End Property

        Default Public Property Item(index As Integer) As T Implements IList(Of T).Item
            Get
                Return GetItems()(index)
            End Get
            Set(value As T)
                Throw New NotSupportedException()
            End Set
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
            Get
                Return False
            End Get
        End Property

        ''' <summary>Adds the item; in an association collection its reference is set to the owner.</summary>
        Public Sub Add(item As T) Implements ICollection(Of T).Add
            If fOwner IsNot Nothing Then
                fReference.SetValue(item, fOwner)
            Else
                If fItems Is Nothing Then GetItems()
                If Not fItems.Contains(item) Then fItems.Add(item)
            End If
        End Sub

        ''' <summary>Removes the item; in an association collection its reference is cleared.</summary>
        Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
            If fOwner IsNot Nothing Then
                If fReference.GetValue(item) IsNot fOwner Then Return False
                fReference.SetValue(item, Nothing)
                Return True
            End If
            If fItems Is Nothing Then GetItems()
            Return fItems.Remove(item)
        End Function

        Public Sub Clear() Implements ICollection(Of T).Clear
            For Each it In GetItems()
                Remove(it)
            Next
        End Sub

        Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
            Return GetItems().Contains(item)
        End Function

        Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
            Return GetItems().IndexOf(item)
        End Function

        Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
            Add(item)
        End Sub

        Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
            Remove(GetItems()(index))
        End Sub

        Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
            GetItems().CopyTo(array, arrayIndex)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return GetItems().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
