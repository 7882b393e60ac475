Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' Something a user does on an object that keeps activities (IActivitiesObject), e.g. waiting
    ''' for the object's edit lock (ActivityTypeAwaitingLock) with a note why. The activity points at
    ''' its object through the link property of the object's type.
    ''' </summary>
    <Persistent("tblUserActivity")>
    Public Class UserActivity
        Inherits BaseObject

        ''' <summary>The activity of a user waiting for an object's edit lock.</summary>
        Public Const ActivityTypeAwaitingLock As String = "AwaitingLock"

        ''' <summary>The properties that link an activity to its object, one per type of object.</summary>
        Private Shared ReadOnly LinkPropertyNames As String() = {NameOf(Sale)}

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property ActivityType As String
        Public Property ActivityNote As String

        ''' <summary>The sale the activity is about.</summary>
        Public Property Sale As Sale

        ''' <summary>A property of UserActivity that links an activity to an object of LinkType.</summary>
        Public Class LinkField
            Public Sub New(propertyName As String, linkType As Type)
                Me.PropertyName = propertyName
                Me.LinkType = linkType
            End Sub
            Public ReadOnly Property PropertyName As String
            Public ReadOnly Property LinkType As Type
        End Class

        ''' <summary>The link property for objects of the given type; Nothing when activities cannot link to that type.</summary>
        Public Shared Function GetObjectLinkField(type As Type) As LinkField
            If type Is Nothing Then Return Nothing
            For Each name In LinkPropertyNames
                Dim prop = GetType(UserActivity).GetProperty(name)
                If prop.PropertyType.IsAssignableFrom(type) Then Return New LinkField(prop.Name, prop.PropertyType)
            Next
            Return Nothing
        End Function

        ''' <summary>The object of the given type this activity is linked to; Nothing when none.</summary>
        Public Function GetLinkValue(type As Type) As BaseObject
            Dim field = GetObjectLinkField(type)
            If field Is Nothing Then Return Nothing
            Return TryCast(GetType(UserActivity).GetProperty(field.PropertyName).GetValue(Me), BaseObject)
        End Function

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property ActivityType As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(ActivityType)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
