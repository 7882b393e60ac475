Imports DevExpress.Xpo.DB
''' <summary>
''' Caches XPO select results in memory, per table and keyed by the statement's text, but only for
''' the table names in CachedTables. Entries expire 15 minutes after they are stored.
''' </summary>
Public Class CacheSelectStatementManager
    Implements IDisposable

#Region "members"
    Private disposedValue As Boolean
    ''' <summary>
    ''' Maps each table name to a synchronized Hashtable, which in turn maps statement text to a
    ''' SelectStatementCacheResult. The CachedResults property creates this table on first use.
    ''' </summary>
    Private fCachedResults As Hashtable
    Private fCachedTables As List(Of String)

#End Region

    ''' <summary>
    ''' Maps each cached table name to a Hashtable of lock objects keyed by statement text. The
    ''' constructor fills it, so the outer table never needs to add entries while readers use it.
    ''' </summary>
    Private SyncLockData As New Hashtable
    Public Sub New()
        ' Each name in CachedTables gets its own lock table here. A name outside that list never
        ' gets one, which is why GetLock checks IsCachedTable first.
        For Each fCachedTable In CachedTables
            SyncLockData.Add(fCachedTable, New Hashtable)
        Next
    End Sub

    Public Function IsCachedTable(tableName As String) As Boolean
        ' The match uses the default string comparer, so it is exact and case-sensitive. "tblUser"
        ' is cached but "tbluser" is not.
        Return CachedTables.Contains(tableName)
    End Function

    ''' <summary>
    ''' Gives one shared lock object per distinct statement text within a table. Two threads running
    ''' the same SQL wait for each other, while different statements on the same table run in
    ''' parallel. Tables outside the cached list get Nothing.
    ''' </summary>
    Public Function GetLock(selectstatement As DevExpress.Xpo.DB.SelectStatement) As Object
        Dim sql = selectstatement.ToString
        Dim fTableName = selectstatement.Table.Name
        If Not IsCachedTable(fTableName) Then Return Nothing
        Dim fTableLock As Hashtable = CType(SyncLockData(fTableName), Hashtable)
        ' The per-table lock table is locked on itself so the check and the add happen together.
        ' As a result, only one lock object is created per statement text.
        SyncLock fTableLock
            If Not fTableLock.Contains(sql) Then fTableLock.Add(sql, New Object)
        End SyncLock
        Return fTableLock(sql)
    End Function

    ''' <summary>
    '''   clear the cache data for the specified table names or all data when tableNames is null or empty.
    ''' </summary>
    ''' <param name = "tableNames">A list of table names for which to clear cached data.</param>
    Public Sub ClearCache(ParamArray TableNames As String())
        ' The whole clear runs under the results table's lock. GetTableCachedResults takes the
        ' same lock when it adds a table, so no table can be added halfway through a clear.
        SyncLock CachedResults
            ' When called with no arguments, as Dispose does, the results of every table are
            ' dropped. The lock objects in SyncLockData stay in place.
            If TableNames Is Nothing OrElse TableNames.Length = 0 Then
                CachedResults.Clear()
                Return
            End If

            For Each tableName In TableNames
                If CachedResults.ContainsKey(tableName) Then
                    SyncLock CachedResults(tableName)
                        ' The table's inner Hashtable is replaced, not emptied. A thread that
                        ' already holds the old reference keeps working on a detached table.
                        CachedResults(tableName) = Hashtable.Synchronized(New Hashtable)
                    End SyncLock
                End If

                If SyncLockData.Contains(tableName) Then
                    SyncLock SyncLockData(tableName)
                        ' GetLock hands out fresh lock objects after this. A thread still holding
                        ' an old lock object does not block a thread that takes the new one.
                        SyncLockData(tableName) = New Hashtable
                    End SyncLock
                End If
            Next
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Cached results are cleared and the reference is dropped. Because CachedResults
        ' re-creates its table on demand, a later call still works, just on an empty cache.
        ClearCache()
        fCachedResults = Nothing
    End Sub

    ''' <summary>
    ''' Its caller already holds the statement lock. Monitor locks are reentrant, so taking the same
    ''' object again here does not block. A miss returns Nothing.
    ''' </summary>
    Private Function GetTableStatementCachedResult(selectStatement As SelectStatement) As SelectStatementCacheResult
        Dim fTableName = selectStatement.Table.Name

        SyncLock GetLock(selectStatement)

            Dim fTableCache As Hashtable = GetTableCachedResults(fTableName)
            ' The key is the statement's full ToString, so two statements whose text differs in
            ' any way are stored as separate entries.
            If fTableCache.Contains(selectStatement.ToString) Then Return CType(fTableCache(selectStatement.ToString()), SelectStatementCacheResult)
            Return Nothing
        End SyncLock

    End Function

    ''' <summary>
    '''   return cached result.
    ''' </summary>
    ''' <param name = "SelectStatement">item to retrieve cached data.</param>
    ''' <returns>cached data.</returns>
    ''' <remarks>
    '''   also the function return nothing if the cached data has expired.
    ''' </remarks>
    Public Function GetCacheResult(SelectStatement As SelectStatement) As SelectStatementResult
        Dim fTableName = SelectStatement.Table.Name
        ' Tables that are not cached return Nothing before any logging or locking, and the caller
        ' treats that as a miss.
        If Not CachedTables.Contains(fTableName) Then Return Nothing

        Dim start As Date = DateTime.Now
        xInfo($"DL Cache, Check {fTableName} {SelectStatement.ToString().Replace(Environment.NewLine, " ")}")

        SyncLock GetLock(SelectStatement)
            Dim fStatementCache = GetTableStatementCachedResult(SelectStatement)
            If fStatementCache Is Nothing Then Return Nothing

            ' Age is measured from when SetCacheResult stored the entry. For example, an entry
            ' stored at 10:00 and read at 10:16 is 16 minutes old, so it is removed and Nothing is
            ' returned, which forces a reload.
            If DateTime.Now.Subtract(fStatementCache.CachedOn).TotalMinutes > 15 Then
                xInfo($"DL Cache, Found {SelectStatement.Table.Name}, has expired, removing")
                GetTableCachedResults(fTableName).Remove(SelectStatement.ToString)
                Return Nothing
            End If
            xInfo($"DL Cache, Found {SelectStatement.Table.Name} {SelectStatement.ToString().Replace(Environment.NewLine, " ")}, took {DateTime.Now.Subtract(start).TotalMilliseconds}ms", DateTime.Now.Subtract(start).TotalMilliseconds)

            Return fStatementCache.Result
        End SyncLock

    End Function

    ''' <summary>
    '''   add the value to the cache.
    ''' </summary>
    ''' <param name = "selectStatement">statement to cache.</param>
    ''' <param name = "result">load result to cache.</param>
    Public Sub SetCacheResult(selectStatement As SelectStatement, result As SelectStatementResult)
        Dim fTableName = selectStatement.Table.Name
        If Not IsCachedTable(fTableName) Then Return

        SyncLock GetLock(selectStatement)
            xInfo($"DL Cache, Setting Cache {fTableName}")
            Dim fTableCache As Hashtable = GetTableCachedResults(fTableName)
            ' Any existing entry for the same text is overwritten by a new
            ' SelectStatementCacheResult, which restarts its 15-minute lifetime.
            If Not fTableCache.ContainsKey(selectStatement.ToString) Then fTableCache.Add(selectStatement.ToString, Nothing)
            fTableCache(selectStatement.ToString) = New SelectStatementCacheResult(selectStatement.ToString, result)
        End SyncLock
    End Sub

#Region "methods"
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
        End If
        disposedValue = True
    End Sub

    ''' <summary>
    '''   return cached result.
    ''' </summary>
    ''' <param name = "tableName">table name</param>
    ''' <returns>HashTable (SelectStatementCacheResult), synchronized: statements of one table are cached under different locks.</returns>
    Private Function GetTableCachedResults(tableName As String) As Hashtable
        ' The first check runs without a lock so the common path skips locking. The second check
        ' inside the lock stops two threads from both adding the same table.
        If Not CachedResults.Contains(tableName) Then
            SyncLock CachedResults
                If Not CachedResults.Contains(tableName) Then CachedResults.Add(tableName, Hashtable.Synchronized(New Hashtable))
            End SyncLock
        End If
        Return CType(CachedResults(tableName), Hashtable)
    End Function

#End Region

#Region "properties"
    ''' <summary>
    '''   gets the cache results.
    ''' </summary>
    Private ReadOnly Property CachedResults As Hashtable
        Get
            If fCachedResults Is Nothing Then fCachedResults = New Hashtable
            Return fCachedResults
        End Get
    End Property

    ''' <summary>
    ''' The list is built on first read. Only statements against these exact table names are ever
    ''' cached.
    ''' </summary>
    Private ReadOnly Property CachedTables As List(Of String)
        Get
            If fCachedTables Is Nothing Then

                fCachedTables = New List(Of String) _
                                                            From {"tblUser", "tblDealer",
                                                            "tblUserRoleObjectAccess", "tblUserRole", "tblUserAssociatedDealer", "tblUserAssociatedDealerCategory", "tblUserDealerVisible",
                                                            "tblUserRolePermission",
                                                            "tblDealerGroup", "tblDealerCategory", "tblDealerBand", "tblDealerBandAssignment", "tblDealerBandCategory", "tblDealerBandRate", "tblDealerBandRatePattern", "tblDealerGroupMembership",
                                                            "tblDealerStatus", "tblDealerStatusState",
                                                            "tblAnnouncementCategory",
                                                            "tblSuburb",
                                                            "tblSaleCategory", "tblSaleStatus", "tblSalePaymentStatus", "tblSaleStatusCategory",
                                                            "tblSettings"
                                                            }


            End If
            Return fCachedTables
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Holds one cached entry. CachedOn is read-only and set at construction, and GetCacheResult
    ''' measures expiry from it.
    ''' </summary>
    Private Class SelectStatementCacheResult

        Public Sub New(selectStatement As String, result As SelectStatementResult)
            Me.SelectStatement = selectStatement
            Me.Result = result
            _CachedOn = DateTime.Now
        End Sub

        Public ReadOnly Property CachedOn As DateTime
        Public Property Result As SelectStatementResult

        Public Property SelectStatement As String
    End Class

End Class
