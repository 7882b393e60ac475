' Stand-in for DevExpress XPO (not served by any registry): how the object layer reads criteria written
' over persistent objects (OperandProperty paths such as "Dealer.Status.IsActive", collection Contains,
' In, functions), written from the callers in src. XpoQueryBuilder turns them into a SelectStatement for
' the IDataStore (QueryOperand per column, JoinNode per reference path, QuerySubQueryContainer per
' collection condition); XpoEvaluator evaluates them over objects in memory (InTransaction queries,
' XPCollection.Filter, XPView columns, Evaluate, and criteria naming non-stored properties).
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    ''' <summary>Compares persistent objects by reference (model classes may override Equals).</summary>
    Friend NotInheritable Class XpoReferenceComparer
        Implements IEqualityComparer(Of PersistentBase)

        Public Shared ReadOnly Instance As New XpoReferenceComparer()

        Public Overloads Function Equals(x As PersistentBase, y As PersistentBase) As Boolean Implements IEqualityComparer(Of PersistentBase).Equals
            Return x Is y
        End Function

        Public Overloads Function GetHashCode(obj As PersistentBase) As Integer Implements IEqualityComparer(Of PersistentBase).GetHashCode
            Return RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

    ''' <summary>Builds the SelectStatement of a class for object criteria; fails (False) on what has no column.</summary>
    Friend NotInheritable Class XpoQueryBuilder

        Private Class NotTranslatableException
            Inherits Exception
        End Class

        Private Class Context
            Public ClassInfo As XPClassInfo
            Public Node As JoinNode
            Public [Alias] As String
            Public Joins As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End Class

        Private fNextAlias As Integer = 1

        ''' <summary>SELECT of all stored columns of the class (in PersistentProperties order) with the criteria as condition.</summary>
        Public Shared Function TryBuild(ci As XPClassInfo, criteria As CriteriaOperator, ByRef statement As SelectStatement) As Boolean
            Dim stmt As New SelectStatement(ci.Table, "N0")
            For Each m In ci.PersistentProperties
                stmt.Operands.Add(New QueryOperand(m.Name, "N0", m.ColumnType))
            Next
            If criteria IsNot Nothing Then
                Dim builder As New XpoQueryBuilder()
                Try
                    stmt.Condition = builder.Translate(criteria, New Context With {.ClassInfo = ci, .Node = stmt, .Alias = "N0"})
                Catch ex As NotTranslatableException
                    statement = Nothing
                    Return False
                End Try
            End If
            statement = stmt
            Return True
        End Function

        Private Function NewAlias() As String
            Dim a = "N" & fNextAlias.ToString(CultureInfo.InvariantCulture)
            fNextAlias += 1
            Return a
        End Function

        ''' <summary>Follows the references of path (all but the last part) with joins; returns the alias and class of the last node.</summary>
        Private Function FollowReferences(parts As String(), count As Integer, ctx As Context, ByRef ci As XPClassInfo) As String
            Dim curAlias = ctx.Alias
            ci = ctx.ClassInfo
            Dim pathKey = ""
            For i = 0 To count - 1
                Dim m = ci.FindMember(parts(i))
                If m Is Nothing OrElse Not m.IsPersistent OrElse m.ReferenceType Is Nothing OrElse Not m.ReferenceType.IsPersistent Then Throw New NotTranslatableException()
                Dim refCi = m.ReferenceType
                pathKey &= "." & m.Name
                Dim joinAlias As String = Nothing
                If Not ctx.Joins.TryGetValue(pathKey, joinAlias) Then
                    joinAlias = NewAlias()
                    Dim join As New JoinNode(refCi.Table, joinAlias, JoinType.LeftOuter)
                    join.Condition = New BinaryOperator(New QueryOperand(m.Name, curAlias, m.ColumnType), New QueryOperand(refCi.KeyProperty.Name, joinAlias, refCi.KeyProperty.ColumnType), BinaryOperatorType.Equal)
                    ctx.Node.SubNodes.Add(join)
                    ctx.Joins.Add(pathKey, joinAlias)
                End If
                curAlias = joinAlias
                ci = refCi
            Next
            Return curAlias
        End Function

        Private Function ResolveProperty(path As String, ctx As Context) As CriteriaOperator
            Dim parts = path.Split("."c)
            ' "Dealer.ID": the reference column itself holds the key.
            If parts.Length >= 2 Then
                Dim refColumn = ReferenceColumnForKey(parts, ctx)
                If refColumn IsNot Nothing Then Return refColumn
            End If
            Dim ci As XPClassInfo = Nothing
            Dim nodeAlias = FollowReferences(parts, parts.Length - 1, ctx, ci)
            Dim last = ci.FindMember(parts(parts.Length - 1))
            If last Is Nothing OrElse Not last.IsPersistent Then Throw New NotTranslatableException()
            Return New QueryOperand(last.Name, nodeAlias, last.ColumnType)
        End Function

        ''' <summary>For "A.B.Key" where Key is the key of B's class: the column B of node A (no join needed); Nothing otherwise.</summary>
        Private Function ReferenceColumnForKey(parts As String(), ctx As Context) As QueryOperand
            Dim ownerCi As XPClassInfo = Nothing
            Dim ownerAlias = FollowReferences(parts, parts.Length - 2, ctx, ownerCi)
            Dim refMember = ownerCi.FindMember(parts(parts.Length - 2))
            If refMember Is Nothing OrElse Not refMember.IsPersistent OrElse refMember.ReferenceType Is Nothing Then Return Nothing
            Dim key = refMember.ReferenceType.KeyProperty
            If key Is Nothing OrElse Not String.Equals(key.Name, parts(parts.Length - 1), StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return New QueryOperand(refMember.Name, ownerAlias, refMember.ColumnType)
        End Function

        Private Shared Function IsNullValue(op As CriteriaOperator) As Boolean
            Return op Is Nothing OrElse (TypeOf op Is OperandValue AndAlso Not TypeOf op Is ParameterValue AndAlso CType(op, OperandValue).Value Is Nothing)
        End Function

        Private Function TranslateValue(value As Object) As CriteriaOperator
            Dim obj = TryCast(value, PersistentBase)
            If obj IsNot Nothing Then Return New OperandValue(XpoEvaluator.KeyOf(obj))
            Return New OperandValue(value)
        End Function

        Private Function TranslateList(ops As IEnumerable(Of CriteriaOperator), ctx As Context) As List(Of CriteriaOperator)
            Dim list As New List(Of CriteriaOperator)
            For Each op In ops
                Dim t = Translate(op, ctx)
                If t IsNot Nothing Then list.Add(t)
            Next
            Return list
        End Function

        Private Function Translate(op As CriteriaOperator, ctx As Context) As CriteriaOperator
            If op Is Nothing Then Return Nothing
            If TypeOf op Is OperandProperty Then Return ResolveProperty(CType(op, OperandProperty).PropertyName, ctx)
            If TypeOf op Is ParameterValue Then Throw New NotTranslatableException()
            If TypeOf op Is OperandValue Then Return TranslateValue(CType(op, OperandValue).Value)
            If TypeOf op Is BinaryOperator Then
                Dim b = CType(op, BinaryOperator)
                ' "= Nothing" / "<> Nothing" mean Is Null / Is Not Null.
                If b.OperatorType = BinaryOperatorType.Equal OrElse b.OperatorType = BinaryOperatorType.NotEqual Then
                    Dim other As CriteriaOperator = Nothing
                    If IsNullValue(b.RightOperand) Then
                        other = b.LeftOperand
                    ElseIf IsNullValue(b.LeftOperand) Then
                        other = b.RightOperand
                    End If
                    If other IsNot Nothing Then
                        Dim isNull As CriteriaOperator = New UnaryOperator(UnaryOperatorType.IsNull, Translate(other, ctx))
                        Return If(b.OperatorType = BinaryOperatorType.Equal, isNull, New UnaryOperator(UnaryOperatorType.Not, isNull))
                    End If
                End If
                Return New BinaryOperator(Translate(b.LeftOperand, ctx), Translate(b.RightOperand, ctx), b.OperatorType)
            End If
            If TypeOf op Is GroupOperator Then
                Dim g = CType(op, GroupOperator)
                Dim list = TranslateList(g.Operands, ctx)
                If list.Count = 0 Then Return Nothing
                If list.Count = 1 Then Return list(0)
                Return New GroupOperator(g.OperatorType, list)
            End If
            If TypeOf op Is UnaryOperator Then
                Dim u = CType(op, UnaryOperator)
                Return New UnaryOperator(u.OperatorType, Translate(u.Operand, ctx))
            End If
            If TypeOf op Is InOperator Then
                Dim i = CType(op, InOperator)
                Return New InOperator(Translate(i.LeftOperand, ctx), TranslateList(i.Operands, ctx))
            End If
            If TypeOf op Is BetweenOperator Then
                Dim b = CType(op, BetweenOperator)
                Return New BetweenOperator(Translate(b.TestExpression, ctx), Translate(b.BeginExpression, ctx), Translate(b.EndExpression, ctx))
            End If
            If TypeOf op Is FunctionOperator Then
                Dim f = CType(op, FunctionOperator)
                Return New FunctionOperator(f.OperatorType, TranslateList(f.Operands, ctx))
            End If
            If TypeOf op Is AggregateOperand Then
                Dim a = CType(op, AggregateOperand)
                If a.CollectionProperty Is Nothing Then Throw New NotTranslatableException()
                ' The collection: the reference of the item class pointing at the owner node.
                Dim parts = a.CollectionProperty.PropertyName.Split("."c)
                Dim ownerCi As XPClassInfo = Nothing
                Dim ownerAlias = FollowReferences(parts, parts.Length - 1, ctx, ownerCi)
                Dim coll = ownerCi.FindMember(parts(parts.Length - 1))
                If coll Is Nothing OrElse Not coll.IsCollection Then Throw New NotTranslatableException()
                Dim itemCi = coll.CollectionElementType
                If itemCi Is Nothing OrElse Not itemCi.IsPersistent Then Throw New NotTranslatableException()
                Dim refMember = itemCi.FindMember(coll.AssociationReferenceName)
                If refMember Is Nothing OrElse Not refMember.IsPersistent Then Throw New NotTranslatableException()
                Dim subAlias = NewAlias()
                Dim subNode As New SelectStatement(itemCi.Table, subAlias)
                Dim subCtx As New Context With {.ClassInfo = itemCi, .Node = subNode, .Alias = subAlias}
                Dim link As CriteriaOperator = New BinaryOperator(New QueryOperand(refMember.Name, subAlias, refMember.ColumnType), New QueryOperand(ownerCi.KeyProperty.Name, ownerAlias, ownerCi.KeyProperty.ColumnType), BinaryOperatorType.Equal)
                Dim cond = Translate(a.Condition, subCtx)
                subNode.Condition = If(cond Is Nothing, link, New GroupOperator(GroupOperatorType.And, link, cond))
                Return New QuerySubQueryContainer(subNode, Translate(a.AggregatedExpression, subCtx), a.AggregateType)
            End If
            Throw New NotTranslatableException()
        End Function
    End Class

    ''' <summary>Evaluates object criteria over objects in memory.</summary>
    Friend NotInheritable Class XpoEvaluator

        Private Sub New()
        End Sub

        Public Shared Function Fit(criteria As CriteriaOperator, obj As Object) As Boolean
            If criteria Is Nothing Then Return True
            Return ToBool(Evaluate(criteria, obj))
        End Function

        Private Shared Function ToBool(value As Object) As Boolean
            If value Is Nothing Then Return False
            If TypeOf value Is Boolean Then Return CBool(value)
            Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The key of a persistent object.</summary>
        Public Shared Function KeyOf(obj As PersistentBase) As Object
            Dim key = XPDictionary.GetInfo(obj.GetType()).KeyProperty
            If key Is Nothing Then Return Nothing
            Return key.GetValue(obj)
        End Function

        ''' <summary>A public property of the object by name (persistent members first, then any readable property).</summary>
        Public Shared Function GetMemberValue(obj As Object, name As String) As Object
            If obj Is Nothing Then Return Nothing
            If TypeOf obj Is PersistentBase Then
                Dim m = XPDictionary.GetInfo(obj.GetType()).FindMember(name)
                If m IsNot Nothing Then Return m.GetValue(obj)
            End If
            Dim t = obj.GetType()
            While t IsNot Nothing
                For Each p In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    If p.GetIndexParameters().Length = 0 AndAlso String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase) Then
                        Return p.GetValue(obj, Nothing)
                    End If
                Next
                t = t.BaseType
            End While
            Throw New InvalidOperationException("Property '" & name & "' not found on " & obj.GetType().FullName & ".")
        End Function

        Public Shared Function GetPathValue(obj As Object, path As String) As Object
            Dim cur = obj
            For Each part In path.Split("."c)
                If cur Is Nothing Then Return Nothing
                cur = GetMemberValue(cur, part)
            Next
            Return cur
        End Function

        Public Shared Function Evaluate(op As CriteriaOperator, obj As Object) As Object
            If op Is Nothing Then Return Nothing
            If TypeOf op Is OperandProperty Then Return GetPathValue(obj, CType(op, OperandProperty).PropertyName)
            If TypeOf op Is OperandValue Then Return CType(op, OperandValue).Value
            If TypeOf op Is BinaryOperator Then
                Dim b = CType(op, BinaryOperator)
                Return EvaluateBinary(b.OperatorType, Evaluate(b.LeftOperand, obj), Evaluate(b.RightOperand, obj))
            End If
            If TypeOf op Is GroupOperator Then
                Dim g = CType(op, GroupOperator)
                If g.OperatorType = GroupOperatorType.And Then
                    For Each o In g.Operands
                        If o IsNot Nothing AndAlso Not Fit(o, obj) Then Return False
                    Next
                    Return True
                End If
                Dim any = False
                For Each o In g.Operands
                    If o Is Nothing Then Continue For
                    If Fit(o, obj) Then Return True
                    any = True
                Next
                Return Not any
            End If
            If TypeOf op Is UnaryOperator Then
                Dim u = CType(op, UnaryOperator)
                ' Only Not and IsNull are handled here. Minus, Plus and BitwiseNot fall through to
                ' the NotSupportedException at the end of Evaluate, unlike DevExpress's in-memory
                ' evaluation, which computes them.
                Select Case u.OperatorType
                    Case UnaryOperatorType.Not : Return Not Fit(u.Operand, obj)
                    Case UnaryOperatorType.IsNull : Return Evaluate(u.Operand, obj) Is Nothing
                End Select
            End If
            If TypeOf op Is InOperator Then
                Dim i = CType(op, InOperator)
                Dim left = Evaluate(i.LeftOperand, obj)
                For Each o In i.Operands
                    If ValuesEqual(left, Evaluate(o, obj)) Then Return True
                Next
                Return False
            End If
            If TypeOf op Is BetweenOperator Then
                Dim b = CType(op, BetweenOperator)
                Dim v = Evaluate(b.TestExpression, obj)
                If v Is Nothing Then Return False
                Return CompareValues(v, Evaluate(b.BeginExpression, obj)) >= 0 AndAlso CompareValues(v, Evaluate(b.EndExpression, obj)) <= 0
            End If
            If TypeOf op Is FunctionOperator Then Return EvaluateFunction(CType(op, FunctionOperator), obj)
            ' Whatever AggregateType is set, this stub returns whether any item fits the condition
            ' and ignores AggregatedExpression. In DevExpress, Count, Sum, Min, Max and Avg yield
            ' values computed over the collection.
            If TypeOf op Is AggregateOperand Then
                Dim a = CType(op, AggregateOperand)
                Dim items As IEnumerable = Nothing
                If a.CollectionProperty IsNot Nothing Then items = TryCast(GetPathValue(obj, a.CollectionProperty.PropertyName), IEnumerable)
                Return If(items, New Object() {}).Cast(Of Object)().Any(Function(o) Fit(a.Condition, o))
            End If
            Throw New NotSupportedException("Criteria not supported over objects: " & op.ToString())
        End Function

        ''' <summary>
        ''' Only Equal and NotEqual are evaluated in this stub. Every other binary operator, such as
        ''' Greater, Less or Plus, yields Nothing, which Fit reads as False. DevExpress's in-memory
        ''' criteria evaluation, by contrast, compares values and computes these operators.
        ''' </summary>
        Private Shared Function EvaluateBinary(type As BinaryOperatorType, left As Object, right As Object) As Object
            Select Case type
                Case BinaryOperatorType.Equal : Return ValuesEqual(left, right)
                Case BinaryOperatorType.NotEqual : Return Not ValuesEqual(left, right)
            End Select
            Return Nothing
        End Function

        Private Shared Function Str(value As Object) As String
            If value Is Nothing Then Return Nothing
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Only Lower and Contains are handled in this stub, and every other function type throws
        ''' NotSupportedException. DevExpress's in-memory criteria evaluation supports the wider set
        ''' of criteria functions, such as Upper, StartsWith or IsNullOrEmpty.
        ''' </summary>
        Private Shared Function EvaluateFunction(f As FunctionOperator, obj As Object) As Object
            Dim args = f.Operands.Select(Function(o) Evaluate(o, obj)).ToList()
            Select Case f.OperatorType
                Case FunctionOperatorType.Lower : Return Str(args(0))?.ToLowerInvariant()
                Case FunctionOperatorType.Contains
                    If args(0) Is Nothing OrElse args(1) Is Nothing Then Return False
                    Return Str(args(0)).IndexOf(Str(args(1)), StringComparison.OrdinalIgnoreCase) >= 0
            End Select
            Throw New NotSupportedException("Function not supported over objects: " & f.OperatorType.ToString())
        End Function

        Private Shared Function IsNumber(value As Object) As Boolean
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Decimal, TypeCode.Double, TypeCode.Single
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>Persistent objects become their key, enums their number.</summary>
        Private Shared Function Plain(value As Object) As Object
            If TypeOf value Is PersistentBase Then Return KeyOf(CType(value, PersistentBase))
            If value IsNot Nothing AndAlso value.GetType().IsEnum Then Return Convert.ChangeType(value, [Enum].GetUnderlyingType(value.GetType()), CultureInfo.InvariantCulture)
            Return value
        End Function

        Public Shared Function ValuesEqual(left As Object, right As Object) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return left Is Nothing AndAlso right Is Nothing
            If left Is right Then Return True
            If TypeOf left Is PersistentBase AndAlso TypeOf right Is PersistentBase Then
                ' Same row: same table and the same (assigned) key.
                Dim lk = KeyOf(CType(left, PersistentBase)), rk = KeyOf(CType(right, PersistentBase))
                If lk Is Nothing OrElse rk Is Nothing Then Return False
                If XPDictionary.GetInfo(left.GetType()).TableName <> XPDictionary.GetInfo(right.GetType()).TableName Then Return False
                If lk.Equals(Activator.CreateInstance(lk.GetType())) Then Return False
                Return lk.Equals(rk)
            End If
            Dim l = Plain(left), r = Plain(right)
            If l Is Nothing OrElse r Is Nothing Then Return l Is Nothing AndAlso r Is Nothing
            If IsNumber(l) AndAlso IsNumber(r) Then
                If TypeOf l Is Double OrElse TypeOf l Is Single OrElse TypeOf r Is Double OrElse TypeOf r Is Single Then
                    Return Convert.ToDouble(l, CultureInfo.InvariantCulture) = Convert.ToDouble(r, CultureInfo.InvariantCulture)
                End If
                Return Convert.ToDecimal(l, CultureInfo.InvariantCulture) = Convert.ToDecimal(r, CultureInfo.InvariantCulture)
            End If
            If TypeOf l Is Guid OrElse TypeOf r Is Guid Then Return String.Equals(l.ToString(), r.ToString(), StringComparison.OrdinalIgnoreCase)
            If TypeOf l Is Byte() AndAlso TypeOf r Is Byte() Then Return CType(l, Byte()).SequenceEqual(CType(r, Byte()))
            If l.GetType() IsNot r.GetType() AndAlso (TypeOf l Is String OrElse TypeOf r Is String) Then
                Return String.Equals(Str(l), Str(r), StringComparison.Ordinal)
            End If
            Return l.Equals(r)
        End Function

        Public Shared Function CompareValues(left As Object, right As Object) As Integer
            If left Is Nothing Then Return If(right Is Nothing, 0, -1)
            If right Is Nothing Then Return 1
            Dim l = Plain(left), r = Plain(right)
            If IsNumber(l) AndAlso IsNumber(r) Then
                If TypeOf l Is Double OrElse TypeOf l Is Single OrElse TypeOf r Is Double OrElse TypeOf r Is Single Then
                    Return Convert.ToDouble(l, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(r, CultureInfo.InvariantCulture))
                End If
                Return Convert.ToDecimal(l, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(r, CultureInfo.InvariantCulture))
            End If
            If TypeOf l Is String OrElse TypeOf r Is String Then Return String.CompareOrdinal(Str(l), Str(r))
            If TypeOf l Is IComparable AndAlso l.GetType() Is r.GetType() Then Return CType(l, IComparable).CompareTo(r)
            Return String.CompareOrdinal(Str(l), Str(r))
        End Function

        ''' <summary>A copy of the criteria with every persistent object value passed through map.</summary>
        Public Shared Function MapValues(op As CriteriaOperator, map As Func(Of PersistentBase, PersistentBase)) As CriteriaOperator
            If op Is Nothing Then Return Nothing
            Dim mapList = Function(ops As IEnumerable(Of CriteriaOperator)) ops.Select(Function(o) MapValues(o, map)).ToList()
            If TypeOf op Is ParameterValue Then Return op
            If TypeOf op Is OperandValue Then
                Dim v = CType(op, OperandValue).Value
                If TypeOf v Is PersistentBase Then Return New OperandValue(map(CType(v, PersistentBase)))
                Return op
            End If
            If TypeOf op Is BinaryOperator Then
                Dim b = CType(op, BinaryOperator)
                Return New BinaryOperator(MapValues(b.LeftOperand, map), MapValues(b.RightOperand, map), b.OperatorType)
            End If
            If TypeOf op Is GroupOperator Then
                Dim g = CType(op, GroupOperator)
                Return New GroupOperator(g.OperatorType, mapList(g.Operands))
            End If
            If TypeOf op Is UnaryOperator Then
                Dim u = CType(op, UnaryOperator)
                Return New UnaryOperator(u.OperatorType, MapValues(u.Operand, map))
            End If
            If TypeOf op Is InOperator Then
                Dim i = CType(op, InOperator)
                Return New InOperator(MapValues(i.LeftOperand, map), mapList(i.Operands))
            End If
            If TypeOf op Is BetweenOperator Then
                Dim b = CType(op, BetweenOperator)
                Return New BetweenOperator(MapValues(b.TestExpression, map), MapValues(b.BeginExpression, map), MapValues(b.EndExpression, map))
            End If
            If TypeOf op Is FunctionOperator Then
                Dim f = CType(op, FunctionOperator)
                Return New FunctionOperator(f.OperatorType, mapList(f.Operands))
            End If
            If TypeOf op Is AggregateOperand Then
                Dim a = CType(op, AggregateOperand)
                Return New AggregateOperand(a.CollectionProperty, MapValues(a.AggregatedExpression, map), a.AggregateType, MapValues(a.Condition, map))
            End If
            Return op
        End Function
    End Class

End Namespace
