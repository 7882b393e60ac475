Imports System.Runtime.Serialization

Namespace Data
    ''' <summary>
    ''' How many users the site's licence is used by (AuthHelper.GetUserUsage).
    ''' </summary>
    <DataContract>
    Public Class UserUsageInfo
        ''' <summary>
        ''' Users that are not inactive.
        ''' </summary>
        <DataMember>
        Public Property ActiveUsers As Integer
        ''' <summary>
        ''' Users with a recorded session (signed in).
        ''' </summary>
        <DataMember>
        Public Property ConnectedUsers As Integer
    End Class
End Namespace
