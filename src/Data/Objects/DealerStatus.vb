Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>A dealer's status; users of dealers whose status is not active get no announcements.</summary>
    <Persistent("tblDealerStatus")>
    Public Class DealerStatus
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' Stored flag that criteria read through Fields.IsActive; reached from a dealer as
        ''' Dealer.Fields.Status.IsActive, it becomes the path "Status.IsActive".
        ''' </summary>
        Public Property IsActive As Boolean

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            ''' <summary>
            ''' Dealer.FieldsClass calls this with its nested name for Status, so every member built
            ''' here carries that prefix.
            ''' </summary>
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property IsActive As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IsActive)))
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Root instance: DealerStatus.Fields.IsActive is just "IsActive", for queries on the
        ''' status table itself.
        ''' </summary>
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
