Imports Expand.Data

Namespace Communication
    ''' <summary>
    ''' Wraps an XPO select statement with paging state. Setting Skip rewrites the statement's top
    ''' and skip counts to fetch one page of at most PageAmount rows.
    ''' </summary>
    <Serializable>
    Public Class ExpandSelectStatementV3
        Private fActualTopSelectedRecords As Integer
        Private fSkip As Integer
        Private fSelectStatement As DevExpress.Xpo.DB.SelectStatement

        Public Shared PageAmount As Integer = 5000
        Public Sub New(ByVal selectStatement As DevExpress.Xpo.DB.SelectStatement, resultIndex As Integer, Optional ByVal Skip As Integer = 0)
            fSelectStatement = selectStatement
            ' SelectStatement is assigned first because the Skip setter rewrites it.
            Me.Skip = Skip
            Me.ResultIndex = resultIndex
        End Sub
        Public Property ActualTopSelectedRecords As Integer
            Get
                Return fActualTopSelectedRecords
            End Get
            Set(ByVal value As Integer)
                fActualTopSelectedRecords = value
            End Set
        End Property

        Public Property Skip As Integer
            Get
                Return fSkip
            End Get
            Set(ByVal value As Integer)
                fSkip = value
                ' With no statement the comparison yields Nothing and is not taken, so only the
                ' field is set. Paging applies only when the statement has more than two operands.
                If SelectStatement?.Operands.Count > 2 Then
                    ' A Skip of 0 marks the first page and records the caller's limit, which later
                    ' pages rely on. Setting 0 again recaptures TopSelectedRecords, which by then
                    ' holds a page size.
                    If value = 0 Then ActualTopSelectedRecords = SelectStatement.TopSelectedRecords
                    ' With PageAmount 5000 and a limit of 12000, Skip 0 gives 5000 and Skip 10000
                    ' gives 2000. A limit of 0 means no limit and gives 5000.
                    Dim topSelectedRecords As Integer = If(PageAmount < ActualTopSelectedRecords - Skip, PageAmount, If(ActualTopSelectedRecords = 0, PageAmount, ActualTopSelectedRecords - Skip))
                    SelectStatement.TopSelectedRecords = topSelectedRecords
                    SelectStatement.SkipSelectedRecords = Skip
                    ' With no ordering or grouping, a sort on the first primary-key column keeps
                    ' skipped pages consistent between requests.
                    If SelectStatement.SortProperties.Count = 0 AndAlso SelectStatement.GroupCondition Is Nothing AndAlso If(SelectStatement.GroupProperties?.Count, 0) = 0 Then
                        SelectStatement.SortProperties.Add(New DevExpress.Xpo.DB.SortingColumn(New DevExpress.Xpo.DB.QueryOperand(SelectStatement.Table.PrimaryKey.Columns(0), SelectStatement.Alias), DevExpress.Xpo.DB.SortingDirection.Ascending))
                    End If
                End If
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Property SelectStatement As DevExpress.Xpo.DB.SelectStatement
            Get
                Return fSelectStatement
            End Get
            Set(ByVal value As DevExpress.Xpo.DB.SelectStatement)
                fSelectStatement = value
            End Set
        End Property

        Public Property ResultIndex As Integer

        Public Overloads Shared Widening Operator CType(ByVal s As ExpandSelectStatementV3) As DevExpress.Xpo.DB.SelectStatement
            Return s.SelectStatement
        End Operator
    End Class
End Namespace
