Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' A client machine registered with the site (RegisterClient). It may connect once a user has
    ''' authorised it, unless its access is denied.
    ''' </summary>
    <Persistent("tblUserHardware")>
    Public Class UserHardware
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property HardwareKey As String
        Public Property IPAddress As String
        Public Property WindowsComputerName As String
        Public Property WindowsUsername As String
        Public Property Description As String
        Public Property Fullname As String
        ''' <summary>The user who signed in when the machine was registered.</summary>
        Public Property ConnectedBy As User
        ''' <summary>The user who authorised the machine; Nothing while it waits for authorisation.</summary>
        Public Property AuthorisedBy As User
        Public Property IsAccessDenied As Boolean

        Public ReadOnly Property IsAuthorised As Boolean
            Get
                Return AuthorisedBy IsNot Nothing
            End Get
        End Property

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property HardwareKey As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(HardwareKey)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
