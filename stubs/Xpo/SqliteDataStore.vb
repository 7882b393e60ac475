' Stand-in for DevExpress XPO (not served by any registry): an IDataStore that runs the statements of
' DevExpress.Xpo.DB on a SQLite file through Microsoft.Data.Sqlite, written from the callers and the
' statement contract at the top of DB.vb. Every value goes into the SQL as a parameter. One connection,
' used under a lock; each ModifyData call runs in one transaction.
'
' Storage: Boolean and whole numbers (and enums) as INTEGER, Decimal as NUMERIC, String as TEXT,
' Date as TEXT "yyyy-MM-dd HH:mm:ss.FFFFFFF", Guid as TEXT ("D" form). Values read back are converted
' to the column's .NET type.
Imports System.Globalization
Imports System.Text
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.Helpers
Imports Microsoft.Data.Sqlite

Namespace DevExpress.Xpo.DB

    Public Class SqliteDataStore
        Implements IDataStore, ICommandChannel, IDisposable

        Friend Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.FFFFFFF"

        Private ReadOnly fConnection As SqliteConnection
        Private ReadOnly fAutoCreateOption As AutoCreateOption
        Private ReadOnly fLock As New Object

        ''' <param name="connectionString">Microsoft.Data.Sqlite form, "Data Source=/path/file.db".</param>
        ''' <param name="autoCreateOption">DatabaseAndSchema: the database file is created when missing; otherwise it must exist.</param>
        Public Sub New(connectionString As String, autoCreateOption As AutoCreateOption)
            fAutoCreateOption = autoCreateOption
            Dim builder As New SqliteConnectionStringBuilder(connectionString)
            If autoCreateOption <> AutoCreateOption.DatabaseAndSchema AndAlso builder.Mode = SqliteOpenMode.ReadWriteCreate Then
                builder.Mode = SqliteOpenMode.ReadWrite
            End If
            fConnection = New SqliteConnection(builder.ToString())
        End Sub

        Public ReadOnly Property AutoCreateOption As AutoCreateOption Implements IDataStore.AutoCreateOption
            Get
                Return fAutoCreateOption
            End Get
        End Property

        ''' <summary>The open connection; call under fLock.</summary>
        Private Function Connection() As SqliteConnection
            If fConnection.State <> ConnectionState.Open Then fConnection.Open()
            Return fConnection
        End Function

#Region "Select"

        Public Function SelectData(ParamArray selects As SelectStatement()) As SelectedData Implements IDataStore.SelectData
            Dim results As New List(Of SelectStatementResult)
            SyncLock fLock
                Dim conn = Connection()
                For Each stmt In selects
                    results.Add(RunSelect(conn, stmt))
                Next
            End SyncLock
            Return New SelectedData(results.ToArray())
        End Function

        Private Function RunSelect(conn As SqliteConnection, stmt As SelectStatement) As SelectStatementResult
            Using cmd = conn.CreateCommand()
                Dim builder As New SqlBuilder(cmd, Nothing)
                cmd.CommandText = builder.BuildSelect(stmt)
                Dim types = builder.OperandTypes(stmt)
                Dim rows As New List(Of SelectStatementResultRow)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        For i = 0 To reader.FieldCount - 1
                            values(i) = FromDb(reader.GetValue(i), If(i < types.Length, types(i), DBColumnType.Unknown))
                        Next
                        rows.Add(New SelectStatementResultRow(values))
                    End While
                End Using
                Return New SelectStatementResult(rows.ToArray())
            End Using
        End Function

#End Region

#Region "Modify"

        Public Function ModifyData(ParamArray dmlStatements As ModificationStatement()) As ModificationResult Implements IDataStore.ModifyData
            Dim identities As New List(Of ParameterValue)
            Dim byTag As New Dictionary(Of Object, ParameterValue)
            SyncLock fLock
                Dim conn = Connection()
                Using tran = conn.BeginTransaction()
                    Try
                        For Each stmt In dmlStatements
                            Using cmd = conn.CreateCommand()
                                cmd.Transaction = tran
                                Dim builder As New SqlBuilder(cmd, byTag)
                                cmd.CommandText = builder.BuildModification(stmt)
                                cmd.ExecuteNonQuery()
                                Dim insert = TryCast(stmt, InsertStatement)
                                If insert IsNot Nothing AndAlso insert.IdentityParameter IsNot Nothing Then
                                    Using idCmd = conn.CreateCommand()
                                        idCmd.Transaction = tran
                                        idCmd.CommandText = "SELECT last_insert_rowid()"
                                        Dim id = idCmd.ExecuteScalar()
                                        Dim type = insert.IdentityColumnType
                                        If type = DBColumnType.Unknown Then type = DBColumnType.Int32
                                        insert.IdentityParameter.Value = FromDb(id, type)
                                    End Using
                                    identities.Add(insert.IdentityParameter)
                                    If insert.IdentityParameter.Tag IsNot Nothing Then byTag(insert.IdentityParameter.Tag) = insert.IdentityParameter
                                End If
                            End Using
                        Next
                        tran.Commit()
                    Catch
                        tran.Rollback()
                        Throw
                    End Try
                End Using
            End SyncLock
            Return New ModificationResult(identities.ToArray())
        End Function

#End Region

#Region "Schema"

        ''' <summary>
        ''' Creates missing tables (with their indexes) and adds missing columns, when AutoCreateOption
        ''' allows it (DatabaseAndSchema, SchemaOnly). With dontCreateIfFirstTableNotExist, nothing is
        ''' created when the first table is missing and FirstTableNotExists is returned.
        ''' </summary>
        Public Function UpdateSchema(dontCreateIfFirstTableNotExist As Boolean, ParamArray tables As DBTable()) As UpdateSchemaResult Implements IDataStore.UpdateSchema
            SyncLock fLock
                Dim conn = Connection()
                If tables Is Nothing OrElse tables.Length = 0 Then Return UpdateSchemaResult.SchemaExists
                If dontCreateIfFirstTableNotExist AndAlso Not TableExists(conn, tables(0).Name) Then Return UpdateSchemaResult.FirstTableNotExists
                If fAutoCreateOption <> AutoCreateOption.DatabaseAndSchema AndAlso fAutoCreateOption <> AutoCreateOption.SchemaOnly Then Return UpdateSchemaResult.SchemaExists
                Using tran = conn.BeginTransaction()
                    Try
                        For Each table In tables
                            If TableExists(conn, table.Name) Then
                                Dim existing = ColumnNames(conn, table.Name)
                                For Each column In table.Columns
                                    If Not existing.Contains(column.Name) Then
                                        Execute(conn, tran, "ALTER TABLE " & Quote(table.Name) & " ADD COLUMN " & Quote(column.Name) & " " & SqlType(column.ColumnType))
                                    End If
                                Next
                            Else
                                Execute(conn, tran, CreateTableSql(table))
                            End If
                            For Each index In table.Indexes
                                If index Is Nothing OrElse index.Columns.Count = 0 Then Continue For
                                Dim cols As New List(Of String)
                                For Each c In index.Columns
                                    cols.Add(c)
                                Next
                                Dim name = If(String.IsNullOrEmpty(index.Name), "i" & table.Name & "_" & String.Join("_", cols), index.Name)
                                Execute(conn, tran, "CREATE " & If(index.IsUnique, "UNIQUE ", "") & "INDEX IF NOT EXISTS " & Quote(name) & " ON " & Quote(table.Name) & " (" & String.Join(", ", cols.Select(Function(c) Quote(c))) & ")")
                            Next
                        Next
                        tran.Commit()
                    Catch
                        tran.Rollback()
                        Throw
                    End Try
                End Using
            End SyncLock
            Return UpdateSchemaResult.SchemaExists
        End Function

        Private Shared Function CreateTableSql(table As DBTable) As String
            Dim parts As New List(Of String)
            Dim hasIdentity = False
            For Each column In table.Columns
                If column.IsIdentity AndAlso Not hasIdentity Then
                    hasIdentity = True
                    parts.Add(Quote(column.Name) & " INTEGER PRIMARY KEY AUTOINCREMENT")
                Else
                    parts.Add(Quote(column.Name) & " " & SqlType(column.ColumnType))
                End If
            Next
            If Not hasIdentity Then
                Dim keys As New List(Of String)
                If table.PrimaryKey IsNot Nothing Then
                    For Each c In table.PrimaryKey.Columns
                        keys.Add(c)
                    Next
                Else
                    For Each column In table.Columns
                        If column.IsKey Then keys.Add(column.Name)
                    Next
                End If
                If keys.Count > 0 Then parts.Add("PRIMARY KEY (" & String.Join(", ", keys.Select(Function(c) Quote(c))) & ")")
            End If
            Return "CREATE TABLE " & Quote(table.Name) & " (" & String.Join(", ", parts) & ")"
        End Function

        Private Shared Function SqlType(type As DBColumnType) As String
            Select Case type
                Case DBColumnType.Boolean, DBColumnType.Int32, DBColumnType.Int64
                    Return "INTEGER"
                Case DBColumnType.Decimal
                    Return "NUMERIC"
                Case DBColumnType.Unknown
                    Return ""
                Case Else
                    Return "TEXT"
            End Select
        End Function

        Private Shared Function TableExists(conn As SqliteConnection, name As String) As Boolean
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = @name"
                cmd.Parameters.AddWithValue("@name", name)
                Return CLng(cmd.ExecuteScalar()) > 0
            End Using
        End Function

        Private Shared Function ColumnNames(conn As SqliteConnection, table As String) As HashSet(Of String)
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT name FROM pragma_table_info(@table)"
                cmd.Parameters.AddWithValue("@table", table)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        names.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            Return names
        End Function

        Private Shared Sub Execute(conn As SqliteConnection, tran As SqliteTransaction, sql As String)
            Using cmd = conn.CreateCommand()
                cmd.Transaction = tran
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Sub

#End Region

#Region "Command channel"

        ''' <summary>Runs SQL text (args) for the CommandChannelHelper commands.</summary>
        Public Function [Do](command As String, args As Object) As Object Implements ICommandChannel.Do
            Select Case command
                Case CommandChannelHelper.Command_ExecuteNonQuerySQL
                    SyncLock fLock
                        Using cmd = Connection().CreateCommand()
                            cmd.CommandText = CStr(args)
                            Return cmd.ExecuteNonQuery()
                        End Using
                    End SyncLock
                Case CommandChannelHelper.Command_ExecuteQuerySQL
                    SyncLock fLock
                        Using cmd = Connection().CreateCommand()
                            cmd.CommandText = CStr(args)
                            Dim rows As New List(Of SelectStatementResultRow)
                            Using reader = cmd.ExecuteReader()
                                While reader.Read()
                                    Dim values(reader.FieldCount - 1) As Object
                                    For i = 0 To reader.FieldCount - 1
                                        values(i) = FromDb(reader.GetValue(i), DBColumnType.Unknown)
                                    Next
                                    rows.Add(New SelectStatementResultRow(values))
                                End While
                            End Using
                            Return New SelectedData(New SelectStatementResult(rows.ToArray()))
                        End Using
                    End SyncLock
                Case CommandChannelHelper.Command_ExecuteScalarSQL
                    SyncLock fLock
                        Using cmd = Connection().CreateCommand()
                            cmd.CommandText = CStr(args)
                            Return FromDb(cmd.ExecuteScalar(), DBColumnType.Unknown)
                        End Using
                    End SyncLock
                Case Else
                    Throw New NotSupportedException("Invalid CommandChannel operation: " & command)
            End Select
        End Function

#End Region

#Region "Values"

        Friend Shared Function Quote(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        ''' <summary>A .NET value in the form it is stored in.</summary>
        Friend Shared Function ToDb(value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
            If value.GetType().IsEnum Then Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
            If TypeOf value Is Guid Then Return CType(value, Guid).ToString("D")
            If TypeOf value Is Date Then Return CDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)
            Return value
        End Function

        ''' <summary>A stored value as the .NET type of the column (Unknown: SQLite's own Long/Double/String/Byte()); DBNull gives Nothing.</summary>
        Friend Shared Function FromDb(value As Object, type As DBColumnType) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
            Dim inv = CultureInfo.InvariantCulture
            Select Case type
                Case DBColumnType.Boolean
                    If TypeOf value Is String Then
                        Dim s = CStr(value)
                        Return s = "1" OrElse String.Equals(s, "True", StringComparison.OrdinalIgnoreCase)
                    End If
                    Return Convert.ToInt64(value, inv) <> 0
                Case DBColumnType.Int32 : Return Convert.ToInt32(value, inv)
                Case DBColumnType.Int64 : Return Convert.ToInt64(value, inv)
                Case DBColumnType.Decimal : Return Convert.ToDecimal(value, inv)
                Case DBColumnType.String : Return Convert.ToString(value, inv)
                Case DBColumnType.DateTime
                    If TypeOf value Is String Then Return Date.Parse(CStr(value), inv, DateTimeStyles.None)
                    Return Convert.ToDateTime(value, inv)
                Case DBColumnType.Guid
                    Return New Guid(Convert.ToString(value, inv))
            End Select
            Return value
        End Function

#End Region

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock fLock
                fConnection.Dispose()
            End SyncLock
        End Sub

        ''' <summary>Turns one statement and its criteria into SQL text, adding every value as a parameter of the command.</summary>
        Private Class SqlBuilder
            Private ReadOnly fCommand As SqliteCommand
            ''' <summary>Identity parameters of earlier inserts of the ModifyData call, by Tag (Nothing for selects).</summary>
            Private ReadOnly fIdentities As Dictionary(Of Object, ParameterValue)
            ''' <summary>Alias of the node an OperandProperty refers to (innermost statement first).</summary>
            Private ReadOnly fAliases As New Stack(Of String)
            ''' <summary>In UPDATE/DELETE: columns of this alias are written as "table"."column".</summary>
            Private fModificationAlias As String
            Private fModificationTable As String

            Public Sub New(command As SqliteCommand, identities As Dictionary(Of Object, ParameterValue))
                fCommand = command
                fIdentities = identities
            End Sub

            Public Function BuildSelect(stmt As SelectStatement) As String
                fAliases.Push(stmt.Alias)
                Dim sb As New StringBuilder("SELECT ")
                If stmt.Operands.Count = 0 Then
                    sb.Append("1")
                Else
                    sb.Append(String.Join(", ", stmt.Operands.Select(Function(o) Expr(o))))
                End If
                sb.Append(" FROM ").Append(FromClause(stmt))
                If stmt.Condition IsNot Nothing Then sb.Append(" WHERE ").Append(Expr(stmt.Condition))
                If stmt.GroupProperties IsNot Nothing AndAlso stmt.GroupProperties.Count > 0 Then
                    sb.Append(" GROUP BY ").Append(String.Join(", ", stmt.GroupProperties.Select(Function(o) Expr(o))))
                End If
                If stmt.GroupCondition IsNot Nothing Then sb.Append(" HAVING ").Append(Expr(stmt.GroupCondition))
                If stmt.SortProperties IsNot Nothing AndAlso stmt.SortProperties.Count > 0 Then
                    sb.Append(" ORDER BY ").Append(String.Join(", ", stmt.SortProperties.Select(Function(s) Expr(s.Property) & If(s.Direction = SortingDirection.Descending, " DESC", " ASC"))))
                End If
                If stmt.TopSelectedRecords > 0 OrElse stmt.SkipSelectedRecords > 0 Then
                    sb.Append(" LIMIT ").Append(If(stmt.TopSelectedRecords > 0, stmt.TopSelectedRecords, -1).ToString(CultureInfo.InvariantCulture))
                    If stmt.SkipSelectedRecords > 0 Then sb.Append(" OFFSET ").Append(stmt.SkipSelectedRecords.ToString(CultureInfo.InvariantCulture))
                End If
                fAliases.Pop()
                Return sb.ToString()
            End Function

            Public Function BuildModification(stmt As ModificationStatement) As String
                fAliases.Push(stmt.Alias)
                fModificationAlias = stmt.Alias
                fModificationTable = stmt.Table.Name
                Dim table = Quote(stmt.Table.Name)
                Dim sql As String
                If TypeOf stmt Is InsertStatement Then
                    If stmt.Operands.Count = 0 Then
                        sql = "INSERT INTO " & table & " DEFAULT VALUES"
                    Else
                        Dim cols As New List(Of String)
                        Dim vals As New List(Of String)
                        For i = 0 To stmt.Operands.Count - 1
                            cols.Add(Quote(ColumnOf(stmt.Operands(i))))
                            vals.Add(Expr(stmt.Parameters(i)))
                        Next
                        sql = "INSERT INTO " & table & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", vals) & ")"
                    End If
                ElseIf TypeOf stmt Is UpdateStatement Then
                    Dim sets As New List(Of String)
                    For i = 0 To stmt.Operands.Count - 1
                        sets.Add(Quote(ColumnOf(stmt.Operands(i))) & " = " & Expr(stmt.Parameters(i)))
                    Next
                    sql = "UPDATE " & table & " SET " & String.Join(", ", sets)
                    If stmt.Condition IsNot Nothing Then sql &= " WHERE " & Expr(stmt.Condition)
                ElseIf TypeOf stmt Is DeleteStatement Then
                    sql = "DELETE FROM " & table
                    If stmt.Condition IsNot Nothing Then sql &= " WHERE " & Expr(stmt.Condition)
                Else
                    Throw New NotSupportedException("Unknown statement " & stmt.GetType().Name)
                End If
                fAliases.Pop()
                Return sql
            End Function

            Private Shared Function ColumnOf(op As CriteriaOperator) As String
                If TypeOf op Is QueryOperand Then Return CType(op, QueryOperand).ColumnName
                If TypeOf op Is OperandProperty Then Return CType(op, OperandProperty).PropertyName
                Throw New NotSupportedException("A modification operand must be a column: " & CriteriaOperator.Text(op))
            End Function

            ''' <summary>"table" alias, then the LEFT/INNER JOINs of the sub-nodes (depth first).</summary>
            Private Function FromClause(node As JoinNode) As String
                Dim sb As New StringBuilder()
                sb.Append(Quote(node.Table.Name)).Append(" ").Append(Quote(node.Alias))
                AppendJoins(sb, node)
                Return sb.ToString()
            End Function

            Private Sub AppendJoins(sb As StringBuilder, node As JoinNode)
                For Each subNode In node.SubNodes
                    sb.Append(" LEFT JOIN ")
                    sb.Append(Quote(subNode.Table.Name)).Append(" ").Append(Quote(subNode.Alias))
                    sb.Append(" ON ").Append(If(subNode.Condition Is Nothing, "1=1", Expr(subNode.Condition)))
                    AppendJoins(sb, subNode)
                Next
            End Sub

            ''' <summary>The column types of the statement's operands, for reading the rows back.</summary>
            Public Function OperandTypes(stmt As SelectStatement) As DBColumnType()
                Dim tables As New Dictionary(Of String, DBTable)(StringComparer.Ordinal)
                CollectTables(stmt, tables)
                Return stmt.Operands.Select(Function(o) OperandType(o, stmt.Alias, tables)).ToArray()
            End Function

            Private Shared Sub CollectTables(node As JoinNode, tables As Dictionary(Of String, DBTable))
                If node.Alias IsNot Nothing AndAlso node.Table IsNot Nothing Then tables(node.Alias) = node.Table
                For Each subNode In node.SubNodes
                    CollectTables(subNode, tables)
                Next
            End Sub

            Private Shared Function OperandType(op As CriteriaOperator, rootAlias As String, tables As Dictionary(Of String, DBTable)) As DBColumnType
                If TypeOf op Is QueryOperand Then
                    Dim q = CType(op, QueryOperand)
                    If q.ColumnType <> DBColumnType.Unknown Then Return q.ColumnType
                    Return ColumnTypeIn(tables, q.NodeAlias, q.ColumnName)
                End If
                If TypeOf op Is OperandProperty Then Return ColumnTypeIn(tables, rootAlias, CType(op, OperandProperty).PropertyName)
                If TypeOf op Is QuerySubQueryContainer Then Return DBColumnType.Boolean
                If TypeOf op Is OperandValue Then
                    Dim v = CType(op, OperandValue).Value
                    If v IsNot Nothing Then Return DBColumn.GetColumnType(v.GetType())
                End If
                Return DBColumnType.Unknown
            End Function

            Private Shared Function ColumnTypeIn(tables As Dictionary(Of String, DBTable), [alias] As String, column As String) As DBColumnType
                Dim table As DBTable = Nothing
                If [alias] Is Nothing OrElse Not tables.TryGetValue([alias], table) Then Return DBColumnType.Unknown
                Dim c = table.GetColumn(column)
                Return If(c Is Nothing, DBColumnType.Unknown, c.ColumnType)
            End Function

            Private Function Param(value As Object) As String
                Dim name = "@p" & fCommand.Parameters.Count.ToString(CultureInfo.InvariantCulture)
                fCommand.Parameters.AddWithValue(name, ToDb(value))
                Return name
            End Function

            Private Function Column([alias] As String, columnName As String) As String
                If fModificationAlias IsNot Nothing AndAlso ([alias] Is Nothing OrElse [alias] = fModificationAlias) Then
                    Return Quote(fModificationTable) & "." & Quote(columnName)
                End If
                If String.IsNullOrEmpty([alias]) Then Return Quote(columnName)
                Return Quote([alias]) & "." & Quote(columnName)
            End Function

            ''' <summary>The value of an OperandValue; a ParameterValue tied to an earlier insert's identity gets the new key.</summary>
            Private Function ValueOf(v As OperandValue) As Object
                Dim pv = TryCast(v, ParameterValue)
                If pv IsNot Nothing AndAlso fIdentities IsNot Nothing AndAlso pv.Tag IsNot Nothing Then
                    Dim identity As ParameterValue = Nothing
                    If fIdentities.TryGetValue(pv.Tag, identity) Then Return identity.Value
                End If
                Return v.Value
            End Function

            ''' <summary>A missing operand or a value that is null.</summary>
            Private Function IsNullValue(op As CriteriaOperator) As Boolean
                Return op Is Nothing OrElse (TypeOf op Is OperandValue AndAlso ValueOf(CType(op, OperandValue)) Is Nothing)
            End Function

            ''' <summary>A criteria operator as an SQL expression.</summary>
            Public Function Expr(op As CriteriaOperator) As String
                If op Is Nothing Then Return "NULL"

                If TypeOf op Is QueryOperand Then
                    Dim q = CType(op, QueryOperand)
                    Return Column(q.NodeAlias, q.ColumnName)
                End If

                If TypeOf op Is OperandProperty Then
                    Return Column(If(fAliases.Count > 0, fAliases.Peek(), Nothing), CType(op, OperandProperty).PropertyName)
                End If

                If TypeOf op Is OperandValue Then
                    Dim value = ValueOf(CType(op, OperandValue))
                    If value Is Nothing Then Return "NULL"
                    Return Param(value)
                End If

                If TypeOf op Is BinaryOperator Then
                    Dim b = CType(op, BinaryOperator)
                    If b.OperatorType = BinaryOperatorType.Equal OrElse b.OperatorType = BinaryOperatorType.NotEqual Then
                        ' Comparing with null is Is Null / Is Not Null.
                        Dim other As CriteriaOperator = Nothing
                        Dim withNull = False
                        If IsNullValue(b.RightOperand) Then
                            other = b.LeftOperand
                            withNull = True
                        ElseIf IsNullValue(b.LeftOperand) Then
                            other = b.RightOperand
                            withNull = True
                        End If
                        If withNull Then Return "(" & Expr(other) & If(b.OperatorType = BinaryOperatorType.Equal, " IS NULL)", " IS NOT NULL)")
                    End If
                    Dim left = Expr(b.LeftOperand)
                    Dim right = Expr(b.RightOperand)
                    ' Only Equal and NotEqual become SQL in this stub; any other binary operator
                    ' (Greater, Less, Like, the arithmetic ones) falls through to the
                    ' NotSupportedException at the end of Expr, unlike DevExpress XPO, whose SQL
                    ' generators translate those operator types.
                    Select Case b.OperatorType
                        Case BinaryOperatorType.Equal : Return "(" & left & " = " & right & ")"
                        Case BinaryOperatorType.NotEqual : Return "(" & left & " <> " & right & ")"
                    End Select
                End If

                If TypeOf op Is GroupOperator Then
                    Dim g = CType(op, GroupOperator)
                    Dim parts = g.Operands.Where(Function(o) o IsNot Nothing).Select(Function(o) Expr(o)).ToList()
                    If parts.Count = 0 Then Return If(g.OperatorType = GroupOperatorType.And, "(1=1)", "(1=0)")
                    Return "(" & String.Join(If(g.OperatorType = GroupOperatorType.And, " AND ", " OR "), parts) & ")"
                End If

                If TypeOf op Is UnaryOperator Then
                    Dim u = CType(op, UnaryOperator)
                    Dim operand = Expr(u.Operand)
                    ' Only Not and IsNull are written out in this stub; Minus, Plus and BitwiseNot
                    ' end in NotSupportedException, whereas DevExpress XPO generates SQL for them.
                    Select Case u.OperatorType
                        Case UnaryOperatorType.Not : Return "(NOT " & operand & ")"
                        Case UnaryOperatorType.IsNull : Return "(" & operand & " IS NULL)"
                    End Select
                End If

                If TypeOf op Is InOperator Then
                    Dim inOp = CType(op, InOperator)
                    If inOp.Operands.Count = 0 Then Return "(1=0)"
                    Return "(" & Expr(inOp.LeftOperand) & " IN (" & String.Join(", ", inOp.Operands.Select(Function(o) Expr(o))) & "))"
                End If

                If TypeOf op Is BetweenOperator Then
                    Dim bt = CType(op, BetweenOperator)
                    Return "(" & Expr(bt.TestExpression) & " BETWEEN " & Expr(bt.BeginExpression) & " AND " & Expr(bt.EndExpression) & ")"
                End If

                If TypeOf op Is FunctionOperator Then Return FunctionExpr(CType(op, FunctionOperator))

                If TypeOf op Is QuerySubQueryContainer Then Return SubQueryExpr(CType(op, QuerySubQueryContainer))

                If TypeOf op Is AggregateOperand Then
                    Throw New NotSupportedException("An AggregateOperand/ContainsOperator needs class metadata; the object layer turns it into a QuerySubQueryContainer: " & op.ToString())
                End If

                Throw New NotSupportedException("Criteria not supported by the SQLite store: " & op.ToString())
            End Function

            Private Function FunctionExpr(f As FunctionOperator) As String
                Dim args = f.Operands.Select(Function(o) Expr(o)).ToList()
                ' Only Lower and Contains are translated in this stub, and every other
                ' FunctionOperatorType (Upper, StartsWith, Len, Iif and the rest) throws, whereas
                ' DevExpress XPO's SQL generators support many of them.
                Select Case f.OperatorType
                    Case FunctionOperatorType.Lower : Return "lower(" & args(0) & ")"
                    Case FunctionOperatorType.Contains : Return "(" & args(0) & " LIKE '%' || " & LikeEscaped(args(1)) & " || '%' ESCAPE '\')"
                End Select
                Throw New NotSupportedException("Function not supported by the SQLite store: " & f.OperatorType.ToString())
            End Function

            ''' <summary>The text expression with LIKE's wildcards and the escape character escaped.</summary>
            Private Shared Function LikeEscaped(text As String) As String
                Return "replace(replace(replace(" & text & ", '\', '\\'), '%', '\%'), '_', '\_')"
            End Function

            Private Function SubQueryExpr(sq As QuerySubQueryContainer) As String
                If sq.Node Is Nothing Then
                    ' Aggregate over the current group of the outer statement.
                    Dim arg = If(sq.AggregateProperty Is Nothing, "*", Expr(sq.AggregateProperty))
                    Return "(count(" & arg & ") > 0)"
                End If
                ' With a node, the sub-query is always an EXISTS test in this stub and the
                ' container's AggregateType is ignored, unlike DevExpress XPO, which builds a
                ' scalar sub-select for the named aggregate.
                Dim node = sq.Node
                fAliases.Push(node.Alias)
                Dim saveAlias = fModificationAlias
                ' Inside the sub-query its own alias is a real alias; the outer statement's columns keep their form.
                If fModificationAlias = node.Alias Then fModificationAlias = Nothing
                Dim sb As New StringBuilder("SELECT 1 FROM ")
                sb.Append(FromClause(node))
                If node.Condition IsNot Nothing Then sb.Append(" WHERE ").Append(Expr(node.Condition))
                fModificationAlias = saveAlias
                fAliases.Pop()
                Return "EXISTS(" & sb.ToString() & ")"
            End Function
        End Class
    End Class

End Namespace
