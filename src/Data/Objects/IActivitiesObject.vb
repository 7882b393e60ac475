Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' An object that keeps a list of user activities (users waiting for its edit lock, with their
    ''' note). The activity points back at it through its link property (UserActivity.GetObjectLinkField).
    ''' </summary>
    Public Interface IActivitiesObject
        ReadOnly Property Activities As XPCollection(Of UserActivity)
    End Interface
End Namespace
