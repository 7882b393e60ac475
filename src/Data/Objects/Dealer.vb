Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' A dealer (partner company): its users, its status, category, groups and the manufacturers it
    ''' sells for, and the partner-support user who manages its account.
    ''' </summary>
    <Persistent("tblDealer")>
    Partial Public Class Dealer
        Inherits BaseObject

        ''' <summary>
        ''' XPO loads and creates dealers through this constructor, and the dealer and its
        ''' collections are read and saved in the session it is given.
        ''' </summary>
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property TradingName As String
        Public Property Status As DealerStatus
        Public Property Category As DealerCategory
        ''' <summary>The partner-support user managing the dealer; the users of that user's dealer are the partner support staff.</summary>
        Public Property AccountManager As User

        ''' <summary>
        ''' The association name "Dealer" pairs this collection with the dealer reference on the
        ''' User side. The name passed to GetCollection must match the property name, and NameOf
        ''' keeps it matching after a rename.
        ''' </summary>
        <Association("Dealer")>
        Public ReadOnly Property Users As XPCollection(Of User)
            Get
                Return GetCollection(Of User)(NameOf(Users))
            End Get
        End Property

        <Association("Dealer")>
        Public ReadOnly Property Notes As XPCollection(Of Note)
            Get
                Return GetCollection(Of Note)(NameOf(Notes))
            End Get
        End Property

        ''' <summary>The dealer's group memberships.</summary>
        <Association("Dealer")>
        Public ReadOnly Property DealerGroups As XPCollection(Of DealerGroupMembership)
            Get
                Return GetCollection(Of DealerGroupMembership)(NameOf(DealerGroups))
            End Get
        End Property

        ''' <summary>The manufacturers the dealer sells for.</summary>
        <Association("Dealer")>
        Public ReadOnly Property Vendors As XPCollection(Of DealerVendor)
            Get
                Return GetCollection(Of DealerVendor)(NameOf(Vendors))
            End Get
        End Property

        ''' <summary>
        ''' Builds criteria paths for dealer queries. The parameterless constructor starts at the
        ''' root. The named constructor prefixes every member, so GetNestedName turns "Status" into
        ''' "Status" at the root or "X.Status" when the class is built with the name "X".
        ''' </summary>
        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            ''' <summary>
            ''' Returns the status's own FieldsClass so the path can go on; for example,
            ''' Dealer.Fields.Status.IsActive yields the property path "Status.IsActive".
            ''' </summary>
            Public ReadOnly Property Status As DealerStatus.FieldsClass
                Get
                    Return New DealerStatus.FieldsClass(GetNestedName(NameOf(Status)))
                End Get
            End Property
            Public ReadOnly Property Category As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(Category)))
                End Get
            End Property
            ''' <summary>
            ''' The collection members return plain operands, so the path stops at the collection's
            ''' name and any condition on its elements must be built on that operand.
            ''' </summary>
            Public ReadOnly Property DealerGroups As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(DealerGroups)))
                End Get
            End Property
            Public ReadOnly Property Vendors As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(Vendors)))
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Shadows the base Fields so that Dealer.Fields hands out this class's members, with paths
        ''' rooted at the dealer itself.
        ''' </summary>
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
