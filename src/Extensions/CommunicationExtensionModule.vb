Imports System.ServiceModel
Imports Expand.Communication
Imports Expand.Core
Imports Expand.Data.Objects
Imports Expand.Security
Imports Expand.Extensions
Imports Expand.Data
Namespace Extensions
Public Module CommunicationExtensionModule

    <Runtime.CompilerServices.Extension>
    Public Sub SetClientMaxObjectGraph(Of T As Class)(Client As ClientBase(Of T))
        ' Walks each operation of the client's contract and raises the data contract serializer's
        ' MaxItemsInObjectGraph to Integer.MaxValue. Operations that lack that behavior are left
        ' unchanged.
        For Each operation In Client.ChannelFactory.Endpoint.Contract.Operations
            Dim fBehavior As System.ServiceModel.Description.DataContractSerializerOperationBehavior = operation.Behaviors.Find(Of  _
            System.ServiceModel.Description.DataContractSerializerOperationBehavior)()
            If (fBehavior IsNot Nothing) Then
                fBehavior.MaxItemsInObjectGraph = Integer.MaxValue
            End If
        Next
    End Sub

    <System.Runtime.CompilerServices.Extension>
    Public Function IsValidItem(Item As ICommunicationObject) As Boolean
        Try
            If Item IsNot Nothing AndAlso ((Item.State = CommunicationState.Opened) Or (Item.State = CommunicationState.Opening) Or (Item.State = CommunicationState.Created)) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            xError($"IsValidItem {ex.ToFullMessage}")
            Return False
        End Try
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetLicense(setting As Expand.Core.Setting.IServerSiteSetting) As Expand.Core.Licensing.License
        ' When LicenseData is Nothing, the null-conditional call passes Nothing on to
        ' GetLicenseObject instead of throwing here.
        Return Expand.Core.Licensing.LicenseHelper.GetLicenseObject(setting.LicenseData?.ToBase64Bytes)
    End Function

    <System.Runtime.CompilerServices.Extension> _
    Public Function ToCommObj(obj As Expand.Communication.IBaseService) As ICommunicationObject
        ' Returns Nothing when the service object is not an ICommunicationObject. CloseOrAbort
        ' returns early on Nothing and IsValidItem reports False for it.
        Return TryCast(obj, ICommunicationObject)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Sub CloseOrAbort(obj As ICommunicationObject, Optional Dispose As Boolean = False)
        ' Nothing, or an object that is already Closed, returns at once, so Dispose is not
        ' attempted in that case either.
        If obj Is Nothing OrElse obj.State = CommunicationState.Closed Then Return

        Dim fClosed As Boolean = False
        Try
            ' A faulted object is never closed here; it goes straight to Abort in the Finally
            ' block.
            If Not obj.State = CommunicationState.Faulted Then
                obj.Close()
                fClosed = True
            End If
        Catch ex As CommunicationException
        Catch ex As TimeoutException
        Catch ex As Exception
        Finally
            If Not fClosed Then
                Try
                    obj.Abort()
                Catch ex As Exception
                End Try
            End If
            If Dispose Then
                Try
                    ' The cast and the Dispose call sit inside the same Try, so an object that is
                    ' not IDisposable is simply skipped.
                    DirectCast(obj, IDisposable).Dispose()
                Catch ex As Exception
                End Try
            End If
        End Try

    End Sub

    <Runtime.CompilerServices.Extension>
    Public Function Allowed(Item As SecurityItem) As Boolean
        ' Evaluated for the current client's user id, so the answer depends on who is logged in.
        ' Value below works the same way.
        Return DataExtensions.Allowed(Item, CommunicationModule.CurrentBmsClient.CurrentUserID)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function ToExpandEmailAddress(User As User, Optional UseENSAddress As Boolean = False) As Communication.EmailAddress
        If User Is Nothing Then Return Nothing
        Dim fDisplayName As String = ""
        If Not String.IsNullOrEmpty(User?.Fullname) Then fDisplayName = User.Fullname
        If UseENSAddress AndAlso Not String.IsNullOrEmpty(User.EmailAddressENS) Then
            Return New EmailAddress(fDisplayName, User.EmailAddressENS.Trim)
        ElseIf Not String.IsNullOrEmpty(User.EmailAddress) Then
            Return New EmailAddress(fDisplayName, User.EmailAddress.Trim)
        End If
        Return Nothing
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Value(Item As SecurityItem) As Integer
        Return DataExtensions.Value(Item, CommunicationModule.CurrentBmsClient.CurrentUserID)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToAwaitingUserInfo(Activity As UserActivity) As Services.AwaitingUserInfo
        Dim fInfo As New Services.AwaitingUserInfo
        fInfo.ActivityID = Activity.ID
        ' When there is no creator, UserID becomes -1 and the other creator fields stay Nothing.
        fInfo.UserID = If(Activity.CreatedBy?.ID, -1)
        fInfo.Username = Activity.CreatedBy?.Username
        fInfo.Fullname = Activity.CreatedBy?.Fullname
        fInfo.Mobile = Activity.CreatedBy?.Mobile
        fInfo.EmailAddress = Activity.CreatedBy?.EmailAddress
        fInfo.DisplayName = Activity.CreatedBy?.DisplayName
        fInfo.DealerTradingName = Activity.CreatedBy?.Dealer?.TradingName
        fInfo.Note = Activity.ActivityNote
        fInfo.CreatedOn = Activity.CreatedOn
        Return fInfo
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function SetAwaitingUser(obj As BaseObject, Reason As String) As Services.AwaitingUsersResult
        ' An object that does not implement IActivitiesObject throws here and in
        ' ClearAwaitingUser. GetAwaitingUsers returns an empty result for such objects instead.
        If Not GetType(IActivitiesObject).IsAssignableFrom(obj.GetType) Then
            Throw New InvalidOperationException("SetAwaiting must be used with an object that implements IActivitiesObject")
        End If
        Return CommunicationModule.CurrentBmsClient.SetAwaitingUser(obj.GetType, obj.GetID, Reason, 0)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ClearAwaitingUser(obj As BaseObject, AllAwaitingUsers As Boolean) As Services.AwaitingUsersResult
        If Not GetType(IActivitiesObject).IsAssignableFrom(obj.GetType) Then
            Throw New InvalidOperationException("ClearAwaiting must be used with an object that implements IActivitiesObject")
        End If
        Return CommunicationModule.CurrentBmsClient.ClearAwaitingUser(obj.GetType, obj.GetID, AllAwaitingUsers, 0)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function GetAwaitingUsers(obj As BaseObject) As Services.AwaitingUsersResult
        If Not GetType(IActivitiesObject).IsAssignableFrom(obj.GetType) Then Return New Services.AwaitingUsersResult
        Return CommunicationModule.CurrentBmsClient.GetAwaitingUsers(obj.GetType, obj.GetID, 0)
    End Function

End Module
End Namespace
