Imports System.ServiceModel
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports Expand
Imports Expand.Communication
Imports Expand.Data.Objects
Imports Xunit

''' <summary>
''' BmsService's data operations and the client's paging, cache and serialised statements.
''' </summary>
Public Class DataTests

    ''' <summary>SELECT ID, Username, Fullname FROM tblUser N0, optionally with a TOP.</summary>
    Private Shared Function UserSelect(t As TestSite, Optional top As Integer = 0) As SelectStatement
        ' Only the table metadata is needed here. The session resolves User's class info and is
        ' disposed at once, while the DBTable it returned stays usable for building the statement.
        Dim table As DBTable
        Using session = t.NewSession()
            table = session.GetClassInfo(GetType(User)).Table
        End Using
        ' A TopSelectedRecords of 0 puts no limit on the rows, as the paging theory shows: top 0
        ' expects all 7 users.
        Dim statement As New SelectStatement(table, "N0") With {.TopSelectedRecords = top}
        ' Keep the column order ID, Username, Fullname, because callers read Values(1) as the user
        ' name.
        statement.Operands.Add(New QueryOperand("ID", "N0"))
        statement.Operands.Add(New QueryOperand("Username", "N0"))
        statement.Operands.Add(New QueryOperand("Fullname", "N0"))
        Return statement
    End Function

    <Fact>
    Public Sub DataOperationsRefuseACallWithoutCredentials()
        Using t As New TestSite
            ' The same user id is the target of every refused call and is then used to check that
            ' the refused lock left no trace.
            Dim id = t.AddUser("ann", "Secret#123")
            Dim typeName = GetType(User).FullName
            ' Each lambda calls a different data operation, and every one must fail on the missing
            ' credentials before it does any work.
            Dim calls As New List(Of Action) From {
                Sub() t.Bms.SetObjectLock(typeName, id, True),
                Sub() t.Bms.IsObjectLocked(typeName, id),
                Sub() t.Bms.SetAwaitingUser(typeName, id, "waiting"),
                Sub() t.Bms.SelectDataV3(New ExpandSelectStatementV3(UserSelect(t), 0)),
                Sub() t.Bms.ModifyDataLegacy(),
                Sub() t.Bms.ProcessTelstraInvoiceImport(1)}
            For Each c In calls
                ' xUnit's Assert.Throws requires exactly FaultException, so a derived fault type
                ' would fail here as well as a missing one.
                Dim refused = Assert.Throws(Of FaultException)(c)
                Assert.Contains("no database credentials were provided", refused.Message)
            Next
            ' A fresh session reads the stored row, so a null LockedBy shows that the refused
            ' SetObjectLock wrote nothing.
            Using session = t.NewSession()
                Assert.Null(session.GetObjectByKey(Of User)(id).LockedBy)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The client (BmsClient.SelectDataV3) pages a statement: each page is at most PageAmount rows,
    ''' and it asks again with Skip moved on while HasMorePages says so. The rows got must be the
    ''' statement's own TOP (all rows when it has none).
    ''' </summary>
    <Theory>
    <InlineData(5, 5)>
    <InlineData(4, 4)>
    <InlineData(0, 7)>
    Public Sub PagedSelectReturnsTheRowsOfTheStatementsTop(top As Integer, expected As Integer)
        Using t As New TestSite
            For i = 1 To 7
                t.AddUser("user" & i, "Secret#123")
            Next
            ' PageAmount is shared by the whole process. It is saved here and restored in Finally
            ' so that other tests get the normal page size even when an assertion fails.
            Dim saved = ExpandSelectStatementV3.PageAmount
            ' Pages of 2 force several round trips. For 7 users with no TOP the pages hold 2, 2, 2
            ' and 1 rows. With TOP 5 they hold 2, 2 and 1.
            ExpandSelectStatementV3.PageAmount = 2
            Try
                Dim statement As New ExpandSelectStatementV3(UserSelect(t, top), 0)
                Dim rows As New List(Of SelectStatementResultRow)
                Do
                    ' The statement is run straight against the datastore, as the client does for
                    ' each page. Its current Skip decides which rows come back.
                    Dim page = t.Service.Datastore.SelectData(statement.SelectStatement).ResultSet(0)
                    Assert.True(page.Rows.Length <= 2)
                    rows.AddRange(page.Rows)
                    ' HasMorePages decides from the statement and the page just returned. While it
                    ' answers yes, Skip is moved past the rows received so far.
                    If Not New ExpandSelectedDataV3().HasMorePages(statement, page) Then Exit Do
                    statement.Skip += page.Rows.Length
                Loop While rows.Count < 20
                ' The expected list runs user1 to userN in order, so a page that repeats, skips or
                ' passes the TOP fails the test.
                Assert.Equal(Enumerable.Range(1, expected).Select(Function(i) "user" & i), rows.Select(Function(r) CStr(r.Values(1))))
            Finally
                ExpandSelectStatementV3.PageAmount = saved
            End Try
        End Using
    End Sub

    Private Shared Function TableSelect(tableName As String, Optional condition As CriteriaOperator = Nothing) As SelectStatement
        ' Only the table name and key are set, because the cache works on statements and needs no
        ' live database.
        Dim table As New DBTable(tableName) With {.PrimaryKey = New DBPrimaryKey("ID")}
        ' A Nothing condition gives a statement without a WHERE clause. Each different condition
        ' makes a different statement for the cache.
        Dim statement As New SelectStatement(table, "N0") With {.Condition = condition}
        statement.Operands.Add(New QueryOperand("ID", "N0"))
        Return statement
    End Function

    <Fact>
    Public Sub CacheAnswersTheSameStatementOnCachedTablesOnly()
        Using cache As New CacheSelectStatementManager
            ' The same result object is stored and then compared with Assert.Same, which proves
            ' the cache hands back that instance.
            Dim result As New SelectStatementResult(New SelectStatementResultRow({1}))
            cache.SetCacheResult(TableSelect("tblUser"), result)
            Assert.Same(result, cache.GetCacheResult(TableSelect("tblUser")))
            ' Same table, but with a condition added, so it is a different statement and has no
            ' cached answer.
            Assert.Null(cache.GetCacheResult(TableSelect("tblUser", New BinaryOperator(New QueryOperand("ID", "N0"), New OperandValue(1), BinaryOperatorType.Equal))))

            ' tblNote is not one of the cached tables, so storing a result for it keeps nothing.
            cache.SetCacheResult(TableSelect("tblNote"), result)
            Assert.False(cache.IsCachedTable("tblNote"))
            Assert.Null(cache.GetCacheResult(TableSelect("tblNote")))
        End Using
    End Sub

    <Fact>
    Public Sub ClearCacheDropsTheNamedTablesOrEverything()
        Using cache As New CacheSelectStatementManager
            ' Two separate result objects let Assert.Same tell the two tables' entries apart.
            Dim users As New SelectStatementResult(), dealers As New SelectStatementResult()
            cache.SetCacheResult(TableSelect("tblUser"), users)
            cache.SetCacheResult(TableSelect("tblDealer"), dealers)

            ' Clearing by name drops only that table's entries, and the dealer entry survives.
            cache.ClearCache("tblUser")
            Assert.Null(cache.GetCacheResult(TableSelect("tblUser")))
            Assert.Same(dealers, cache.GetCacheResult(TableSelect("tblDealer")))
            ' A table that was cleared can be cached again.
            cache.SetCacheResult(TableSelect("tblUser"), users)
            Assert.Same(users, cache.GetCacheResult(TableSelect("tblUser")))

            ' With no names given, ClearCache drops the entries of every table.
            cache.ClearCache()
            Assert.Null(cache.GetCacheResult(TableSelect("tblUser")))
            Assert.Null(cache.GetCacheResult(TableSelect("tblDealer")))
        End Using
    End Sub

    <Fact>
    Public Sub CacheKeepsEveryStatementCachedAtOnceOnOneTable()
        Using cache As New CacheSelectStatementManager
            Dim result As New SelectStatementResult()
            ' 40000 statements that differ only in the ID value they compare, all on one table.
            Dim statements = Enumerable.Range(1, 40000).Select(Function(i) TableSelect("tblUser", New BinaryOperator(New QueryOperand("ID", "N0"), New OperandValue(i), BinaryOperatorType.Equal))).ToList
            ' The results are stored from many threads at once. If any entry is lost to a race, or
            ' pushed out by the others on the same table, the check below fails.
            Threading.Tasks.Parallel.ForEach(statements, Sub(s) cache.SetCacheResult(s, result))
            Assert.All(statements, Sub(s) Assert.Same(result, cache.GetCacheResult(s)))
        End Using
    End Sub

    ''' <summary>
    ''' What SelectData(Compress:=False, bytes) carries: the statements one way, the SelectedData
    ''' back (ServiceTests covers the compressed form through the service).
    ''' </summary>
    <Fact>
    Public Sub SerialisedSelectStatementsRunAsSent()
        Using t As New TestSite
            t.AddUser("ann", "Secret#123")
            t.AddUser("bob", "Secret#123")
            Dim statement = UserSelect(t)
            ' The condition matches just one of the two users, so the answer shows the WHERE
            ' clause survived the round trip.
            statement.Condition = New BinaryOperator(New QueryOperand("Username", "N0"), New OperandValue("bob"), BinaryOperatorType.Equal)
            Dim sent As New List(Of SelectStatement) From {statement}

            ' The list goes through Serialise and Deserialise as a request would. Matching
            ' ToString text shows the statement arrived unchanged.
            Dim received = CompressedSerialiser.Deserialise(Of List(Of SelectStatement))(CompressedSerialiser.Serialise(Of List(Of SelectStatement))(sent))
            Assert.Equal(statement.ToString(), received.Single().ToString())

            ' The received statements are run, and their SelectedData is round-tripped as well, as
            ' the reply would be.
            Dim answer = CompressedSerialiser.Deserialise(Of SelectedData)(CompressedSerialiser.Serialise(Of SelectedData)(t.Service.Datastore.SelectData(received.ToArray())))
            Assert.Equal("bob", answer.ResultSet(0).Rows.Single().Values(1))
        End Using
    End Sub

    <Fact>
    Public Sub CompressedBytesUnzipToTheBytesGiven()
        ' Repeated text so there is something to compress. The content itself is not checked
        ' beyond equality.
        Dim data = Text.Encoding.UTF8.GetBytes("a message body, a message body, a message body")
        ' Compress must produce a plain GZip stream that the framework's GZipStream can read back.
        Using unzip As New IO.Compression.GZipStream(New IO.MemoryStream(CompressedSerialiser.Compress(data)), IO.Compression.CompressionMode.Decompress), copy As New IO.MemoryStream
            unzip.CopyTo(copy)
            Assert.Equal(data, copy.ToArray())
        End Using
    End Sub
End Class
