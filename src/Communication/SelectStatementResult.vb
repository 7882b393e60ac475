' Wraps an XPO SelectStatement so that a large query can be fetched page by page, and carries the
' paged results back. Setting Skip on ExpandSelectStatement rewrites the statement's top and skip
' counts for the next page. When Skip is set to 0, the caller's original row limit is also saved.
' The server answers with result objects. ExpandSelectedDataV3.HasMorePages then compares the page
' it got against that saved limit to decide whether to send another request with a larger Skip.
Imports DevExpress.Xpo.DB

Namespace Communication
 
<Serializable()> _
<Obsolete("Use v3")>
Public Class ExpandSelectStatement
    Dim fActualTopSelectedRecords As Integer

    ''' <summary>
    ''' SelectStatement is assigned before Skip because the Skip setter reads and rewrites the
    ''' statement. In the reverse order, the statement would be left unpaged.
    ''' </summary>
    Public Sub New(selectStatement As SelectStatement, Optional Skip As Integer = 0)
        Me.SelectStatement = selectStatement
        Me.Skip = Skip
    End Sub

    ''' <summary>
    ''' Page size in rows, shared by every instance. The Skip setter caps each page's
    ''' TopSelectedRecords at this value.
    ''' </summary>
    Public Shared PageAmount As Integer = 5000
    ''' <summary>
    ''' The row limit the caller first asked for. It is copied from TopSelectedRecords when Skip is
    ''' set to 0, and 0 means no limit.
    ''' </summary>
    Public Property ActualTopSelectedRecords As Integer
        Get
            Return fActualTopSelectedRecords
        End Get
        Set(value As Integer)
            fActualTopSelectedRecords = value
        End Set
    End Property

    Dim fSkip As Integer
    Property Skip As Integer
        Get
            Return fSkip
        End Get
        Set(value As Integer)
            fSkip = value
            ' Paging applies only when the statement exists and has more than two operands. If
            ' SelectStatement is Nothing, the null-conditional comparison has no value, so the
            ' block is skipped.
            If SelectStatement?.Operands.Count > 2 Then
                ' Skip must be set to 0 first. This is the only place the original limit is saved,
                ' and the next line overwrites TopSelectedRecords with a page size.
                If value = 0 Then ActualTopSelectedRecords = SelectStatement.TopSelectedRecords
                ' Takes PageAmount or the rows still wanted, whichever is smaller, or PageAmount
                ' when there is no limit. With PageAmount 5000 and a limit of 12000, Skip 0 gives
                ' 5000 and Skip 10000 gives 2000. With limit 0 and Skip 5000, 0 - 5000 is
                ' negative, so PageAmount is chosen.
                SelectStatement.TopSelectedRecords = If(PageAmount < ActualTopSelectedRecords - Skip, PageAmount, If(ActualTopSelectedRecords = 0, PageAmount, ActualTopSelectedRecords - Skip))
                SelectStatement.SkipSelectedRecords = Skip
                ' Skip/top paging needs a stable row order. An unsorted, ungrouped statement
                ' therefore gets an ascending sort on the first primary-key column, while
                ' statements that already sort or group keep their own order.
                If SelectStatement.SortProperties.Count = 0 AndAlso (SelectStatement.GroupCondition Is Nothing) Then
                    If If(SelectStatement.GroupProperties?.Count, 0) = 0 Then
                        SelectStatement.SortProperties.Add(New SortingColumn(New QueryOperand(DirectCast(SelectStatement.Table.PrimaryKey, DBTableMultiColumnGadget).Columns(0), SelectStatement.Alias), SortingDirection.Ascending))
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Leaves SelectStatement as Nothing, so a later Skip assignment only stores the value.
    ''' </summary>
    Sub New()

    End Sub


    Dim fSelectStatement As SelectStatement
    Property SelectStatement As SelectStatement
        Get
            Return fSelectStatement
        End Get
        Set(value As SelectStatement)
            fSelectStatement = value
        End Set
    End Property

End Class

''' <summary>
''' Result of one page: its rows, the Skip they started at, and whether more pages follow.
''' </summary>
<Serializable()> _
<Obsolete("Use v3")>
Public Class ExpandSelectStatementResult
    Inherits SelectStatementResult

    Dim fHasMorePages As Boolean
    Property HasMorePages As Boolean
        Get
            Return fHasMorePages
        End Get
        Set(value As Boolean)
            fHasMorePages = value
        End Set
    End Property

    Dim fNotProcessed As Boolean
    Public Property NotProcessed As Boolean
        Get
            Return fNotProcessed
        End Get
        Set(value As Boolean)
            fNotProcessed = value
        End Set
    End Property


    Dim fSkip As Integer
    Property Skip As Integer
        Get
            Return fSkip
        End Get
        Set(value As Integer)
            fSkip = value
        End Set
    End Property

    Dim fTotalResultRowCount As Integer
    Property TotalResultRowCount As Integer
        Get
            Return fTotalResultRowCount
        End Get
        Set(value As Integer)
            fTotalResultRowCount = value
        End Set
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' TotalResultRowCount is set from the rows of this page's result set, not of the whole query.
    ''' </summary>
    Sub New(Skip As Integer, resultSet As SelectStatementResult, HasMorePages As Boolean)
        Me.fTotalResultRowCount = resultSet.Rows.Count
        Me.fSkip = Skip
        Me.fHasMorePages = HasMorePages
        Me.Rows = resultSet.Rows
    End Sub

End Class



<Serializable()> _
<Obsolete("Use v3")>
Public Class ExpandSelectedData
    Inherits SelectedData


    Sub New()

    End Sub

    ''' <summary>
    ''' Passes straight through to MyBase.ResultSet, so both names read and write the same storage.
    ''' </summary>
    Shadows Property ResultSet() As SelectStatementResult()
        Get
            Return MyBase.ResultSet
        End Get
        Set(ByVal value As SelectStatementResult())
            MyBase.ResultSet = value
        End Set
    End Property


    ''' <summary>
    ''' The typed array is stored and also handed to the base ResultSet, so code reading either sees
    ''' these results. A later assignment to ExpandResultSet does not update ResultSet.
    ''' </summary>
    Sub New(Results() As ExpandSelectStatementResult)
        Me.fExpandResultSet = Results
        Me.ResultSet = Me.fExpandResultSet
    End Sub

    Dim fExpandResultSet() As ExpandSelectStatementResult
    Property ExpandResultSet As ExpandSelectStatementResult()
        Get
            Return fExpandResultSet
        End Get
        Set(value As ExpandSelectStatementResult())
            fExpandResultSet = value
        End Set
    End Property

End Class

''' <summary>
''' Results go straight to the base SelectedData, and the paging decision is made by HasMorePages.
''' </summary>
<Serializable> _
Public Class ExpandSelectedDataV3
    Inherits SelectedData


    Sub New()

    End Sub

    Sub New(Results() As SelectStatementResult)
        MyBase.New(Results)
    End Sub


    Dim _ProcessedUpUntil As Integer
    Public Property ProcessedUpUntil As Integer
        Get
            Return _ProcessedUpUntil
        End Get
        Set(value As Integer)
            _ProcessedUpUntil = value
        End Set
    End Property

    ''' <summary>
    ''' True only when all three hold: the statement asked for a full page (TopSelectedRecords
    ''' equals PageAmount), that many rows came back, and Skip plus those rows has not reached the
    ''' original limit. With a page of 5000 and a limit of 12000, Skip 5000 with 5000 rows sums to
    ''' 10000, so the result is true. A limit of 10000 gives false, and a limit of 0 makes any full
    ''' page true.
    ''' </summary>
    Public Shadows Function HasMorePages(ByVal SelectStatement As ExpandSelectStatementV3, StatementResult As SelectStatementResult) As Boolean
        ' Both arguments are required. A missing one raises InvalidOperationException with a
        ' message naming the argument.
        If SelectStatement Is Nothing Then Throw New InvalidOperationException("HasMorePages SelectStatement was null")
        If StatementResult Is Nothing Then Throw New InvalidOperationException("HasMorePages StatementResult was null")
        Dim actualStatementSkip As Integer = SelectStatement.Skip
        Dim actualSelectStatementRowCount As Integer = StatementResult.Rows.Length
        Dim actualStatementRowCountSum As Integer = actualStatementSkip + actualSelectStatementRowCount
        Dim totalActualTopSelectedRecords As Integer = SelectStatement.ActualTopSelectedRecords
        Dim statementTopSelectedRecords As Integer = SelectStatement.SelectStatement.TopSelectedRecords
        Dim pageAmount As Integer = ExpandSelectStatementV3.PageAmount
        Return statementTopSelectedRecords = pageAmount AndAlso actualSelectStatementRowCount = statementTopSelectedRecords AndAlso actualStatementRowCountSum <> totalActualTopSelectedRecords
    End Function


End Class


End Namespace
