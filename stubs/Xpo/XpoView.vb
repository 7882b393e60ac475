' Stand-in for DevExpress XPO (not served by any registry): XPView and ViewRecord, written from the
' callers in src (the announcement recipients of CoreService and BmsService): a view over the objects of a class
' matching Criteria, one record per object with the values of the added property expressions.
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    Public Class XPView
        Implements IEnumerable(Of ViewRecord), IDisposable

        Private ReadOnly fSession As Session
        Private ReadOnly fClassInfo As XPClassInfo
        Private ReadOnly fProperties As New List(Of CriteriaOperator)
        Private fCriteria As CriteriaOperator
        Private fRecords As List(Of ViewRecord)

        ''' <summary>properties: property names separated by ";" (may be empty; AddProperty adds more).</summary>
        Public Sub New(session As Session, objType As Type, properties As String, criteria As CriteriaOperator)
            fSession = session
            fClassInfo = session.GetClassInfo(objType)
            fCriteria = criteria
            If Not String.IsNullOrEmpty(properties) Then
                For Each name In properties.Split(";"c)
                    If name.Trim().Length > 0 Then fProperties.Add(New OperandProperty(name.Trim()))
                Next
            End If
        End Sub

        Public Sub AddProperty(expression As CriteriaOperator)
            fProperties.Add(expression)
            fRecords = Nothing
        End Sub

        Public Property Criteria As CriteriaOperator
            Get
                Return fCriteria
            End Get
            Set(value As CriteriaOperator)
                fCriteria = value
                fRecords = Nothing
            End Set
        End Property

        Private Function GetRecords() As List(Of ViewRecord)
            If fRecords Is Nothing Then
                Dim list As New List(Of ViewRecord)
                For Each obj In fSession.GetObjectsInternal(fClassInfo, fCriteria, False)
                    list.Add(New ViewRecord(fProperties.ToArray(), fProperties.Select(Function(p) XpoEvaluator.Evaluate(p, obj)).ToArray()))
                Next
                fRecords = list
            End If
            Return fRecords
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ViewRecord) Implements IEnumerable(Of ViewRecord).GetEnumerator
            Return GetRecords().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            fRecords = Nothing
        End Sub
    End Class

    ''' <summary>One row of an XPView: the values of its property expressions.</summary>
    Public Class ViewRecord
        Private ReadOnly fProperties As CriteriaOperator()
        Private ReadOnly fValues As Object()

        Friend Sub New(properties As CriteriaOperator(), values As Object())
            fProperties = properties
            fValues = values
        End Sub

        ''' <summary>The value of the view property equal to expression (e.g. User.Fields.EmailAddress).</summary>
        Default Public ReadOnly Property Item(expression As CriteriaOperator) As Object
            Get
                For i = 0 To fProperties.Length - 1
                    If Object.Equals(fProperties(i), expression) Then Return fValues(i)
                Next
                Throw New ArgumentException("The view has no property " & If(expression Is Nothing, "(null)", expression.ToString()) & ".")
            End Get
        End Property
    End Class

End Namespace
