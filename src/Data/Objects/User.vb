Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' A BMS user: sign-in name, password and auth-token hashes (salted with GUID), contact details,
    ''' the dealer the user works for and the roles used to pick recipients of notifications.
    ''' </summary>
    <Persistent("tblUser")>
    Public Class User
        Inherits BaseObject

        ''' <summary>
        ''' Binds the user to the XPO session that loads and saves it; the salt is not set here but
        ''' in AfterConstruction, so a user loaded from the database keeps its stored GUID.
        ''' </summary>
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Username As String
        Public Property Fullname As String
        Public Property EmailAddress As String
        ''' <summary>The address used for ENS mail when asked for.</summary>
        Public Property EmailAddressENS As String
        Public Property Mobile As String
        Public Property Phone As String
        Public Property Position As String

        Public Property Dealer As Dealer

        ''' <summary>The salt of the password and token hashes; made when the user is created.</summary>
        Public Property GUID As Guid
        Public Property PasswordHash As String
        ''' <summary>The hash of the last auth token sent; valid for 15 minutes from TokenCreatedOn.</summary>
        Public Property TokenHash As String
        Public Property TokenCreatedOn As Date

        Public Property Inactive As Boolean
        Public Property IgnoreBroadcastAnnouncements As Boolean
        Public Property IsSalesPerson As Boolean
        Public Property IsTechnician As Boolean
        Public Property IsAccountsOfficer As Boolean
        Public Property IsSalesCoordinator As Boolean
        Public Property IsDealerPrincipal As Boolean
        ''' <summary>A super user is allowed every security item.</summary>
        Public Property IsSuperUser As Boolean

        ''' <summary>The name shown for the user: the full name, or the user name when that is empty.</summary>
        Public ReadOnly Property DisplayName As String
            Get
                ' String.IsNullOrEmpty treats a Fullname of only spaces as present, so such a name
                ' is returned as is; with Fullname empty and Username "jsmith" the result is
                ' "jsmith".
                Return If(String.IsNullOrEmpty(Fullname), Username, Fullname)
            End Get
        End Property

        ''' <summary>Notes about the user (Note.User).</summary>
        <Association("User")>
        Public ReadOnly Property Notes As XPCollection(Of Note)
            Get
                ' The name passed must be the property's own name for XPO to bind this collection
                ' to the "User" association; NameOf keeps the two in step if the property is
                ' renamed.
                Return GetCollection(Of Note)(NameOf(Notes))
            End Get
        End Property

        ''' <summary>
        ''' XPO runs this for a newly created object, not for one loaded from storage, so each new
        ''' user gets its own salt once.
        ''' </summary>
        Protected Overrides Sub AfterConstruction()
            MyBase.AfterConstruction()
            ' Giving an existing user a new GUID would stop its stored PasswordHash and TokenHash
            ' from matching, since both are salted with it.
            GUID = Guid.NewGuid()
        End Sub

        ''' <summary>
        ''' Gives typed criteria operands for queries on users. Built with a property name, it hands
        ''' nested names to its operands through GetNestedName, so the same fields can be reached
        ''' through a property of another type.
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
            ''' Operands exist only for the properties below; criteria on any other user property
            ''' must name it as text.
            ''' </summary>
            Public ReadOnly Property Username As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(Username)))
                End Get
            End Property
            Public ReadOnly Property Fullname As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(Fullname)))
                End Get
            End Property
            Public ReadOnly Property EmailAddress As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(EmailAddress)))
                End Get
            End Property
            Public ReadOnly Property Inactive As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(Inactive)))
                End Get
            End Property
            Public ReadOnly Property IgnoreBroadcastAnnouncements As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IgnoreBroadcastAnnouncements)))
                End Get
            End Property
            Public ReadOnly Property IsSalesPerson As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IsSalesPerson)))
                End Get
            End Property
            Public ReadOnly Property IsTechnician As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IsTechnician)))
                End Get
            End Property
            Public ReadOnly Property IsAccountsOfficer As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IsAccountsOfficer)))
                End Get
            End Property
            Public ReadOnly Property IsSalesCoordinator As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IsSalesCoordinator)))
                End Get
            End Property
            Public ReadOnly Property IsDealerPrincipal As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IsDealerPrincipal)))
                End Get
            End Property
            ''' <summary>
            ''' Passes this user's nested name for Dealer into the dealer's own FieldsClass, so
            ''' dealer fields can be used in criteria on users.
            ''' </summary>
            Public ReadOnly Property Dealer As Dealer.FieldsClass
                Get
                    Return New Dealer.FieldsClass(GetNestedName(NameOf(Dealer)))
                End Get
            End Property
        End Class
        ''' <summary>
        ''' The shared root instance, made with no property name, so its operands name the user's
        ''' properties directly; each getter builds a new OperandProperty on every call.
        ''' </summary>
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
