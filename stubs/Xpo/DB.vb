' Stand-in for DevExpress XPO (not served by any registry): the statement, result and schema classes of
' DevExpress.Xpo.DB and the IDataStore contract, written from the callers in src.
' Everything is <Serializable> with public parameterless constructors and settable properties, so
' BinaryFormatter (CompressedSerialiser) and the DataContractSerializer (ICoreService known types)
' both carry them.
'
' Contract for the object layer (stubs/Xpo/Xpo*.vb) and for every IDataStore (SqliteDataStore):
' - SelectStatement(table, "N0"): Operands are QueryOperand(column, alias) items (or other
'   expressions, QuerySubQueryContainer for aggregates); each result row's Values are in Operands order.
'   Reference paths are JoinNode items in SubNodes (aliases "N1", "N2", ...; a JoinNode may have its own
'   SubNodes), each with Condition (e.g. N0.Dealer = N1.ID) (LEFT JOIN).
'   Condition/GroupCondition/SortProperties/GroupProperties use statement-level criteria: QueryOperand,
'   OperandValue/ParameterValue, QuerySubQueryContainer and the operators of DevExpress.Data.Filtering.
'   An OperandProperty there stands for a column of the statement's own node (its Alias).
'   AggregateOperand/ContainsOperator (object-level, they need class metadata) must be turned into a
'   QuerySubQueryContainer(node, property, Aggregate) by the object layer: Node is a BaseStatement over
'   the collection's table with its own alias (e.g. "N5"), whose Condition joins it to the outer query
'   (e.g. N5.ReminderFor = N0.ID) and holds the item condition. Node Nothing = aggregate over the
'   current group (SELECT ... GROUP BY).
' - InsertStatement(table, "N0"): Operands = QueryOperand per column, Parameters = OperandValue (or
'   ParameterValue) per column, same order. For a generated key: IdentityColumn = key column name,
'   IdentityColumnType, IdentityParameter = a ParameterValue whose Value the store sets to the new key;
'   ModifyData returns these IdentityParameter objects in ModificationResult.Identities (statement order).
'   A ParameterValue in a later statement of the same ModifyData call (parameter or condition) whose Tag
'   equals an IdentityParameter's Tag (or that is the same object) gets the new key. Give every
'   IdentityParameter a distinct Integer Tag.
' - UpdateStatement(table, "N0"): Operands/Parameters as Insert (the columns to set), Condition on the row
'   (QueryOperand(key, "N0") = value). DeleteStatement(table, "N0"): Condition.
' - Values: Boolean, Integer/Long, enums (stored as their number), Decimal,
'   String, Date, Guid (stored as text). Statements that go over WCF (BmsClient) are read by
'   the DataContractSerializer, which does not know the program's enum types: put an enum value into a
'   statement as its number (Convert.ChangeType(v, [Enum].GetUnderlyingType(t))). Read back as the column's .NET type
'   (QueryOperand.ColumnType, else the column of the node's DBTable, else SQLite's own type:
'   Long/Double/String/Byte()). DBNull is returned as Nothing.
' - UpdateSchema: a missing table is created with all its columns, a missing column is added.
'   A column with IsIdentity becomes INTEGER PRIMARY KEY AUTOINCREMENT; otherwise the PrimaryKey
'   columns form the primary key. Missing Indexes are created. Only with AutoCreateOption
'   DatabaseAndSchema or SchemaOnly; otherwise nothing is changed.
Imports System.Collections.Specialized
Imports System.Text
Imports DevExpress.Data.Filtering

Namespace DevExpress.Xpo.DB

    Public Enum AutoCreateOption
        DatabaseAndSchema
        SchemaOnly
        SchemaAlreadyExists
    End Enum

    Public Enum UpdateSchemaResult
        SchemaExists
        FirstTableNotExists
    End Enum

    Public Interface IDataStore
        ReadOnly Property AutoCreateOption As AutoCreateOption
        Function ModifyData(ParamArray dmlStatements As ModificationStatement()) As ModificationResult
        Function SelectData(ParamArray selects As SelectStatement()) As SelectedData
        Function UpdateSchema(dontCreateIfFirstTableNotExist As Boolean, ParamArray tables As DBTable()) As UpdateSchemaResult
    End Interface

#Region "Schema"

    Public Enum DBColumnType
        Unknown
        [Boolean]
        [Decimal]
        Int32
        Int64
        [String]
        DateTime
        Guid
    End Enum

    <Serializable>
    Public Class DBColumn
        Public Property Name As String
        Public Property IsKey As Boolean
        Public Property IsIdentity As Boolean
        Public Property ColumnType As DBColumnType
        Public Property Size As Integer
        Public Property DBTypeName As String

        Public Sub New()
        End Sub

        Public Sub New(name As String, isKey As Boolean, dbTypeName As String, size As Integer, type As DBColumnType)
            Me.Name = name
            Me.IsKey = isKey
            Me.DBTypeName = dbTypeName
            Me.Size = size
            Me.ColumnType = type
        End Sub

        ''' <summary>The column type for a .NET type (enums by their underlying type, Nullable by its value type).</summary>
        Public Shared Function GetColumnType(type As Type) As DBColumnType
            If type Is Nothing Then Return DBColumnType.Unknown
            Dim inner = Nullable.GetUnderlyingType(type)
            If inner IsNot Nothing Then type = inner
            If type.IsEnum Then type = [Enum].GetUnderlyingType(type)
            If type Is GetType(Guid) Then Return DBColumnType.Guid
            Select Case Type.GetTypeCode(type)
                Case TypeCode.Boolean : Return DBColumnType.Boolean
                Case TypeCode.Decimal : Return DBColumnType.Decimal
                Case TypeCode.Int32 : Return DBColumnType.Int32
                Case TypeCode.Int64 : Return DBColumnType.Int64
                Case TypeCode.String : Return DBColumnType.String
                Case TypeCode.DateTime : Return DBColumnType.DateTime
            End Select
            Return DBColumnType.Unknown
        End Function

        Public Overrides Function ToString() As String
            Return Name & " " & ColumnType.ToString()
        End Function
    End Class

    ''' <summary>A named list of columns of a table (primary key, index).</summary>
    <Serializable>
    Public Class DBTableMultiColumnGadget
        Public Property Name As String
        Public Property Columns As New StringCollection()

        Public Sub New()
        End Sub

        Public Sub New(columns As IEnumerable(Of String))
            If columns IsNot Nothing Then
                For Each c In columns
                    Me.Columns.Add(c)
                Next
            End If
        End Sub
    End Class

    <Serializable>
    Public Class DBPrimaryKey
        Inherits DBTableMultiColumnGadget

        Public Sub New()
        End Sub

        Public Sub New(ParamArray columns As String())
            MyBase.New(columns)
        End Sub
    End Class

    <Serializable>
    Public Class DBIndex
        Inherits DBTableMultiColumnGadget

        Public Property IsUnique As Boolean
    End Class

    <Serializable>
    Public Class DBTable
        Public Property Name As String
        Public Property Columns As New List(Of DBColumn)
        Public Property PrimaryKey As DBPrimaryKey
        Public Property Indexes As New List(Of DBIndex)

        Public Sub New()
        End Sub

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Sub AddColumn(column As DBColumn)
            Columns.Add(column)
        End Sub

        ''' <summary>The column of that name (case-insensitive), or Nothing.</summary>
        Public Function GetColumn(columnName As String) As DBColumn
            For Each c In Columns
                If String.Equals(c.Name, columnName, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

#End Region

#Region "Statements"

    Public Enum JoinType
        LeftOuter
    End Enum

    <Serializable>
    Public Class JoinNodeCollection
        Inherits List(Of JoinNode)
    End Class

    ''' <summary>A table with its alias in a statement, and the tables joined to it (SubNodes).</summary>
    <Serializable>
    Public Class JoinNode
        Public Property Table As DBTable
        Public Property [Alias] As String
        Public Property Type As JoinType = JoinType.LeftOuter
        ''' <summary>For a sub-node: the join condition. For a statement: the WHERE condition.</summary>
        Public Property Condition As CriteriaOperator
        Public Property SubNodes As New JoinNodeCollection()

        Public Sub New()
        End Sub

        Public Sub New(table As DBTable, [alias] As String, type As JoinType)
            Me.Table = table
            Me.Alias = [alias]
            Me.Type = type
        End Sub

        Protected Sub AppendNodeText(sb As StringBuilder)
            sb.Append(If(Table Is Nothing, "(null)", Table.Name)).Append(" ").Append([Alias])
            For Each n In SubNodes
                sb.Append(" ").Append(n.Type.ToString()).Append(" join (")
                n.AppendNodeText(sb)
                sb.Append(") on ").Append(CriteriaOperator.Text(n.Condition))
            Next
        End Sub
    End Class

    <Serializable>
    Public MustInherit Class BaseStatement
        Inherits JoinNode

        Public Property Operands As New CriteriaOperatorCollection()

        Public Sub New()
        End Sub

        Public Sub New(table As DBTable, [alias] As String)
            MyBase.New(table, [alias], JoinType.LeftOuter)
        End Sub
    End Class

    <Serializable>
    Public Class QuerySortingCollection
        Inherits List(Of SortingColumn)
    End Class

    <Serializable>
    Public Class SelectStatement
        Inherits BaseStatement

        Public Property SortProperties As New QuerySortingCollection()
        Public Property GroupProperties As New CriteriaOperatorCollection()
        Public Property GroupCondition As CriteriaOperator
        ''' <summary>0 = all rows.</summary>
        Public Property TopSelectedRecords As Integer
        Public Property SkipSelectedRecords As Integer

        Public Sub New()
        End Sub

        Public Sub New(table As DBTable, [alias] As String)
            MyBase.New(table, [alias])
        End Sub

        ''' <summary>The whole statement as text (used by src as a cache key).</summary>
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            sb.Append("select ").Append(CriteriaOperator.ListText(Operands)).Append(" from ")
            AppendNodeText(sb)
            sb.Append(" where ").Append(CriteriaOperator.Text(Condition))
            If GroupProperties IsNot Nothing AndAlso GroupProperties.Count > 0 Then sb.Append(" group by ").Append(CriteriaOperator.ListText(GroupProperties))
            If GroupCondition IsNot Nothing Then sb.Append(" having ").Append(CriteriaOperator.Text(GroupCondition))
            If SortProperties IsNot Nothing AndAlso SortProperties.Count > 0 Then
                sb.Append(" order by ")
                For i = 0 To SortProperties.Count - 1
                    If i > 0 Then sb.Append(", ")
                    sb.Append(SortProperties(i).ToString())
                Next
            End If
            sb.Append(" top ").Append(TopSelectedRecords).Append(" skip ").Append(SkipSelectedRecords)
            Return sb.ToString()
        End Function
    End Class

    <Serializable>
    Public Class QueryParameterCollection
        Inherits List(Of OperandValue)
    End Class

    <Serializable>
    Public MustInherit Class ModificationStatement
        Inherits BaseStatement

        Public Property Parameters As New QueryParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(table As DBTable, [alias] As String)
            MyBase.New(table, [alias])
        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            sb.Append(Me.GetType().Name).Append(" ")
            AppendNodeText(sb)
            sb.Append(" (").Append(CriteriaOperator.ListText(Operands)).Append(") values (")
            Dim first = True
            For Each p In Parameters
                If Not first Then sb.Append(", ")
                first = False
                sb.Append(CriteriaOperator.Text(p))
            Next
            sb.Append(") where ").Append(CriteriaOperator.Text(Condition))
            Return sb.ToString()
        End Function
    End Class

    <Serializable>
    Public Class InsertStatement
        Inherits ModificationStatement

        ''' <summary>The generated key column, or Nothing when the key is given in Operands/Parameters.</summary>
        Public Property IdentityColumn As String
        Public Property IdentityColumnType As DBColumnType
        ''' <summary>Receives the generated key.</summary>
        Public Property IdentityParameter As ParameterValue

        Public Sub New()
        End Sub

        Public Sub New(table As DBTable, [alias] As String)
            MyBase.New(table, [alias])
        End Sub
    End Class

    <Serializable>
    Public Class UpdateStatement
        Inherits ModificationStatement

        Public Sub New()
        End Sub

        Public Sub New(table As DBTable, [alias] As String)
            MyBase.New(table, [alias])
        End Sub
    End Class

    <Serializable>
    Public Class DeleteStatement
        Inherits ModificationStatement

        Public Sub New()
        End Sub

        Public Sub New(table As DBTable, [alias] As String)
            MyBase.New(table, [alias])
        End Sub
    End Class

#End Region

#Region "Statement operands"

    ''' <summary>A column of a node of the statement: NodeAlias.ColumnName.</summary>
    <Serializable>
    Public Class QueryOperand
        Inherits CriteriaOperator

        Public Property ColumnName As String
        Public Property NodeAlias As String
        Public Property ColumnType As DBColumnType

        Public Sub New()
        End Sub

        Public Sub New(columnName As String, nodeAlias As String)
            Me.ColumnName = columnName
            Me.NodeAlias = nodeAlias
        End Sub

        Public Sub New(columnName As String, nodeAlias As String, columnType As DBColumnType)
            Me.New(columnName, nodeAlias)
            Me.ColumnType = columnType
        End Sub

        Public Overrides Function ToString() As String
            Return NodeAlias & ".{" & ColumnName & "}"
        End Function
    End Class

    ''' <summary>
    ''' A sub-query: AggregateType over AggregateProperty of the rows of Node (its Table, Alias, SubNodes and
    ''' Condition, which may refer to the outer statement's aliases). Node Nothing: the aggregate over the
    ''' current group of the outer statement.
    ''' </summary>
    <Serializable>
    Public Class QuerySubQueryContainer
        Inherits CriteriaOperator

        Public Property Node As BaseStatement
        Public Property AggregateProperty As CriteriaOperator
        Public Property AggregateType As Aggregate

        Public Sub New()
        End Sub

        Public Sub New(node As BaseStatement, aggregateProperty As CriteriaOperator, aggregateType As Aggregate)
            Me.Node = node
            Me.AggregateProperty = aggregateProperty
            Me.AggregateType = aggregateType
        End Sub

        Public Overrides Function ToString() As String
            Dim nodeText = "(group)"
            If Node IsNot Nothing Then
                Dim sb As New StringBuilder()
                sb.Append(If(Node.Table Is Nothing, "(null)", Node.Table.Name)).Append(" ").Append(Node.Alias)
                For Each n In Node.SubNodes
                    sb.Append(" join ").Append(If(n.Table Is Nothing, "(null)", n.Table.Name)).Append(" ").Append(n.Alias).Append(" on ").Append(Text(n.Condition))
                Next
                sb.Append(" where ").Append(Text(Node.Condition))
                nodeText = sb.ToString()
            End If
            Return AggregateType.ToString() & "(" & Text(AggregateProperty) & " from " & nodeText & ")"
        End Function
    End Class

    ''' <summary>A statement parameter; an InsertStatement's IdentityParameter receives the generated key.</summary>
    <Serializable>
    Public Class ParameterValue
        Inherits OperandValue

        ''' <summary>Links a parameter to an identity parameter (same Tag = same generated key).</summary>
        Public Property Tag As Object

        Public Sub New()
        End Sub

        Public Sub New(tag As Integer)
            Me.Tag = tag
        End Sub

        ''' <summary>The value in its transport form; here the same as Value.</summary>
        Public Property XmlValue As Object
            Get
                Return Value
            End Get
            Set(value As Object)
                Me.Value = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return "@p" & Convert.ToString(Tag) & "=" & MyBase.ToString()
        End Function
    End Class

    Public Enum SortingDirection
        Ascending
        Descending
    End Enum

    <Serializable>
    Public Class SortingColumn
        Public Property [Property] As CriteriaOperator
        Public Property Direction As SortingDirection

        Public Sub New()
        End Sub

        Public Sub New([property] As CriteriaOperator, direction As SortingDirection)
            Me.Property = [property]
            Me.Direction = direction
        End Sub

        Public Overrides Function ToString() As String
            Return CriteriaOperator.Text([Property]) & " " & Direction.ToString()
        End Function
    End Class

#End Region

#Region "Results"

    <Serializable>
    Public Class SelectStatementResultRow
        Public Property Values As Object()

        Public Sub New()
        End Sub

        Public Sub New(values As Object())
            Me.Values = values
        End Sub
    End Class

    <Serializable>
    Public Class SelectStatementResult
        Private fRows As SelectStatementResultRow() = New SelectStatementResultRow() {}

        Public Sub New(ParamArray rows As SelectStatementResultRow())
            If rows IsNot Nothing Then fRows = rows
        End Sub

        Public Property Rows As SelectStatementResultRow()
            Get
                Return fRows
            End Get
            Set(value As SelectStatementResultRow())
                fRows = value
            End Set
        End Property
    End Class

    <Serializable>
    Public Class SelectedData
        Private fResultSet As SelectStatementResult() = New SelectStatementResult() {}

        Public Sub New(ParamArray resultSet As SelectStatementResult())
            If resultSet IsNot Nothing Then fResultSet = resultSet
        End Sub

        Public Property ResultSet As SelectStatementResult()
            Get
                Return fResultSet
            End Get
            Set(value As SelectStatementResult())
                fResultSet = value
            End Set
        End Property
    End Class

    <Serializable>
    Public Class ModificationResult
        Private fIdentities As ParameterValue() = New ParameterValue() {}

        Public Sub New()
        End Sub

        Public Sub New(identities As ParameterValue())
            If identities IsNot Nothing Then fIdentities = identities
        End Sub

        Public Property Identities As ParameterValue()
            Get
                Return fIdentities
            End Get
            Set(value As ParameterValue())
                fIdentities = value
            End Set
        End Property
    End Class

#End Region

End Namespace
