Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>A dealer's membership of a dealer group.</summary>
    <Persistent("tblDealerGroupMembership")>
    Public Class DealerGroupMembership
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' Each row joins one dealer to one group, so a dealer in several groups needs one row per
        ''' group.
        ''' </summary>
        Public Property Dealer As Dealer
        Public Property DealerGroup As DealerGroup

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            ''' <summary>
            ''' Yields the path "DealerGroup" from the root, or "X.DealerGroup" when the class is
            ''' built with the name "X". As a plain operand, it ends the path at the group
            ''' reference.
            ''' </summary>
            Public ReadOnly Property DealerGroup As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(DealerGroup)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
