' Stand-in for DevExpress XPO (not served by any registry): the criteria classes of
' DevExpress.Data.Filtering, written from the callers in src.
' All classes are <Serializable> (BinaryFormatter + GZip in CompressedSerialiser) and have public
' parameterless constructors and settable properties, so the DataContractSerializer carries them as
' WCF known types too. Two criteria are Equal when their text (ToString) is the same.
Imports System.Globalization
Imports System.Text

Namespace DevExpress.Data.Filtering

    ''' <summary>
    ''' Builds criteria as trees of serializable operator objects whose operands are themselves
    ''' CriteriaOperator values; the shared Text and ListText helpers write each tree as bracketed
    ''' text with "(null)" for missing parts, and Equals and GetHashCode compare that text. Unlike
    ''' DevExpress, whose ToString writes the criteria language (for example [A] = 1), this stub
    ''' writes operator names and typed values, for example ([A] Equal {Int32}1), so the text
    ''' differs from the library's.
    ''' </summary>
    <Serializable>
    Public MustInherit Class CriteriaOperator

        ''' <summary>Joins the operands that are not Nothing with And; one operand is returned as is, none gives Nothing.</summary>
        Public Shared Function [And](ParamArray operands As CriteriaOperator()) As CriteriaOperator
            Return Combine(GroupOperatorType.And, operands)
        End Function

        Private Shared Function Combine(type As GroupOperatorType, operands As IEnumerable(Of CriteriaOperator)) As CriteriaOperator
            Dim list As New List(Of CriteriaOperator)
            If operands IsNot Nothing Then
                For Each op In operands
                    If op IsNot Nothing Then list.Add(op)
                Next
            End If
            If list.Count = 0 Then Return Nothing
            If list.Count = 1 Then Return list(0)
            Return New GroupOperator(type, list.ToArray())
        End Function

        Public Shared Operator =(left As CriteriaOperator, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator(left, right, BinaryOperatorType.Equal)
        End Operator

        Public Shared Operator <>(left As CriteriaOperator, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator(left, right, BinaryOperatorType.NotEqual)
        End Operator

        Public Shared Operator And(left As CriteriaOperator, right As CriteriaOperator) As CriteriaOperator
            Return Combine(GroupOperatorType.And, {left, right})
        End Operator

        Public Shared Widening Operator CType(value As Boolean) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As Integer) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As String) As CriteriaOperator
            Return New OperandValue(value)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing OrElse obj.GetType() IsNot Me.GetType() Then Return False
            Return String.Equals(ToString(), obj.ToString(), StringComparison.Ordinal)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

        ''' <summary>Text of a criterion or Nothing, for the ToString of the classes.</summary>
        Protected Friend Shared Function Text(op As CriteriaOperator) As String
            If op Is Nothing Then Return "(null)"
            Return op.ToString()
        End Function

        Protected Friend Shared Function ListText(ops As IEnumerable(Of CriteriaOperator)) As String
            Dim sb As New StringBuilder()
            If ops IsNot Nothing Then
                For Each op In ops
                    If sb.Length > 0 Then sb.Append(", ")
                    sb.Append(Text(op))
                Next
            End If
            Return sb.ToString()
        End Function
    End Class

    <Serializable>
    Public Class CriteriaOperatorCollection
        Inherits List(Of CriteriaOperator)

        Public Sub New()
        End Sub

        Public Overrides Function ToString() As String
            Return CriteriaOperator.ListText(Me)
        End Function
    End Class

    ''' <summary>
    ''' This stub has only Equal and NotEqual; DevExpress's BinaryOperatorType also has comparison,
    ''' arithmetic and bitwise members such as Greater, Less, Plus and BitwiseAnd.
    ''' </summary>
    Public Enum BinaryOperatorType
        Equal
        NotEqual
    End Enum

    <Serializable>
    Public Class BinaryOperator
        Inherits CriteriaOperator

        Public Property LeftOperand As CriteriaOperator
        Public Property RightOperand As CriteriaOperator
        Public Property OperatorType As BinaryOperatorType

        Public Sub New()
        End Sub

        Public Sub New(leftOperand As CriteriaOperator, rightOperand As CriteriaOperator, type As BinaryOperatorType)
            Me.LeftOperand = leftOperand
            Me.RightOperand = rightOperand
            Me.OperatorType = type
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & Text(LeftOperand) & " " & OperatorType.ToString() & " " & Text(RightOperand) & ")"
        End Function
    End Class

    Public Enum GroupOperatorType
        [And]
        [Or]
    End Enum

    <Serializable>
    Public Class GroupOperator
        Inherits CriteriaOperator

        Public Property OperatorType As GroupOperatorType
        Public Property Operands As New CriteriaOperatorCollection()

        Public Sub New()
        End Sub

        ''' <summary>And-group of the operands.</summary>
        Public Sub New(ParamArray operands As CriteriaOperator())
            Me.New(GroupOperatorType.And, operands)
        End Sub

        Public Sub New(type As GroupOperatorType, ParamArray operands As CriteriaOperator())
            Me.OperatorType = type
            If operands IsNot Nothing Then Me.Operands.AddRange(operands)
        End Sub

        Public Sub New(type As GroupOperatorType, operands As IEnumerable(Of CriteriaOperator))
            Me.OperatorType = type
            If operands IsNot Nothing Then Me.Operands.AddRange(operands)
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & OperatorType.ToString() & ": " & ListText(Operands) & ")"
        End Function
    End Class

    ''' <summary>
    ''' This stub has only Not and IsNull; DevExpress's UnaryOperatorType also has BitwiseNot, Plus
    ''' and Minus.
    ''' </summary>
    Public Enum UnaryOperatorType
        [Not]
        IsNull
    End Enum

    <Serializable>
    Public Class UnaryOperator
        Inherits CriteriaOperator

        Public Property OperatorType As UnaryOperatorType
        Public Property Operand As CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(operatorType As UnaryOperatorType, operand As CriteriaOperator)
            Me.OperatorType = operatorType
            Me.Operand = operand
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & OperatorType.ToString() & " " & Text(Operand) & ")"
        End Function
    End Class

    <Serializable>
    Public Class NotOperator
        Inherits UnaryOperator

        Public Sub New()
            OperatorType = UnaryOperatorType.Not
        End Sub
    End Class

    ''' <summary>Operand Is Null.</summary>
    <Serializable>
    Public Class NullOperator
        Inherits UnaryOperator

        Public Sub New()
            OperatorType = UnaryOperatorType.IsNull
        End Sub
    End Class

    ''' <summary>LeftOperand In (Operands).</summary>
    <Serializable>
    Public Class InOperator
        Inherits CriteriaOperator

        Public Property LeftOperand As CriteriaOperator
        Public Property Operands As New CriteriaOperatorCollection()

        Public Sub New()
        End Sub

        Public Sub New(leftOperand As CriteriaOperator, ParamArray operands As CriteriaOperator())
            Me.LeftOperand = leftOperand
            If operands IsNot Nothing Then Me.Operands.AddRange(operands)
        End Sub

        Public Sub New(leftOperand As CriteriaOperator, operands As IEnumerable(Of CriteriaOperator))
            Me.LeftOperand = leftOperand
            If operands IsNot Nothing Then Me.Operands.AddRange(operands)
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & Text(LeftOperand) & " In (" & ListText(Operands) & "))"
        End Function
    End Class

    ''' <summary>TestExpression Between(BeginExpression, EndExpression), both ends included.</summary>
    <Serializable>
    Public Class BetweenOperator
        Inherits CriteriaOperator

        Public Property TestExpression As CriteriaOperator
        Public Property BeginExpression As CriteriaOperator
        Public Property EndExpression As CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(testExpression As CriteriaOperator, beginExpression As CriteriaOperator, endExpression As CriteriaOperator)
            Me.TestExpression = testExpression
            Me.BeginExpression = beginExpression
            Me.EndExpression = endExpression
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & Text(TestExpression) & " Between(" & Text(BeginExpression) & ", " & Text(EndExpression) & "))"
        End Function
    End Class

    ''' <summary>
    ''' This stub has only Lower and Contains; the DevExpress enum has many more functions, such as
    ''' Upper and Len.
    ''' </summary>
    Public Enum FunctionOperatorType
        Lower
        Contains
    End Enum

    <Serializable>
    Public Class FunctionOperator
        Inherits CriteriaOperator

        Public Property OperatorType As FunctionOperatorType
        Public Property Operands As New CriteriaOperatorCollection()

        Public Sub New()
        End Sub

        Public Sub New(operatorType As FunctionOperatorType, ParamArray operands As CriteriaOperator())
            Me.OperatorType = operatorType
            If operands IsNot Nothing Then Me.Operands.AddRange(operands)
        End Sub

        Public Sub New(operatorType As FunctionOperatorType, operands As IEnumerable(Of CriteriaOperator))
            Me.OperatorType = operatorType
            If operands IsNot Nothing Then Me.Operands.AddRange(operands)
        End Sub

        Public Overrides Function ToString() As String
            Return OperatorType.ToString() & "(" & ListText(Operands) & ")"
        End Function
    End Class

    ''' <summary>A property (path) of a persistent class, "Dealer.Status.IsActive".</summary>
    <Serializable>
    Public Class OperandProperty
        Inherits CriteriaOperator

        Public Property PropertyName As String

        Public Sub New()
        End Sub

        Public Sub New(propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        ''' <summary>This property In (values).</summary>
        Public Function [In](ParamArray values As OperandValue()) As InOperator
            Return New InOperator(Me, values)
        End Function

        ''' <summary>For a collection property: some item of the collection matches the condition.</summary>
        Public Function Contains(condition As CriteriaOperator) As ContainsOperator
            Return New ContainsOperator(Me, condition)
        End Function

        Public Overrides Function ToString() As String
            Return "[" & PropertyName & "]"
        End Function
    End Class

    ''' <summary>A value. Persistent objects may be held too; the object layer puts their key in the statements.</summary>
    <Serializable>
    Public Class OperandValue
        Inherits CriteriaOperator

        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            If Value Is Nothing Then Return "null"
            If TypeOf Value Is String Then Return "'" & CStr(Value).Replace("'", "''") & "'"
            If TypeOf Value Is Date Then Return "#" & CDate(Value).ToString("o", CultureInfo.InvariantCulture) & "#"
            If TypeOf Value Is Byte() Then Return "0x" & BitConverter.ToString(CType(Value, Byte())).Replace("-", "")
            Return "{" & Value.GetType().Name & "}" & Convert.ToString(Value, CultureInfo.InvariantCulture)
        End Function
    End Class

    <Serializable>
    Public Class ConstantValue
        Inherits OperandValue

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' This stub has only Exists; DevExpress's Aggregate also has Count, Max, Min, Avg and Sum.
    ''' </summary>
    Public Enum Aggregate
        Exists
    End Enum

    ''' <summary>An aggregate over a collection property: [CollectionProperty][Condition].AggregateType(AggregatedExpression).</summary>
    <Serializable>
    Public Class AggregateOperand
        Inherits CriteriaOperator

        Public Property CollectionProperty As OperandProperty
        Public Property AggregatedExpression As CriteriaOperator
        Public Property AggregateType As Aggregate
        Public Property Condition As CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(collectionProperty As OperandProperty, aggregatedExpression As CriteriaOperator, aggregateType As Aggregate, condition As CriteriaOperator)
            Me.CollectionProperty = collectionProperty
            Me.AggregatedExpression = aggregatedExpression
            Me.AggregateType = aggregateType
            Me.Condition = condition
        End Sub

        Public Overrides Function ToString() As String
            Return Text(CollectionProperty) & "[" & Text(Condition) & "]." & AggregateType.ToString() & "(" & Text(AggregatedExpression) & ")"
        End Function
    End Class

    ''' <summary>Some item of the collection property matches the condition (an Exists aggregate).</summary>
    <Serializable>
    Public Class ContainsOperator
        Inherits AggregateOperand

        Public Sub New()
            AggregateType = Aggregate.Exists
        End Sub

        Public Sub New(collectionProperty As OperandProperty, condition As CriteriaOperator)
            MyBase.New(collectionProperty, Nothing, Aggregate.Exists, condition)
        End Sub
    End Class

End Namespace
