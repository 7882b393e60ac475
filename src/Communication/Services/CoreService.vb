Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Helpers
Imports Expand.Communication.Exceptions
Imports Expand.Data
Imports Expand.Data.Importer
Imports Expand.Data.Objects
Imports Expand.Extensions
Imports System.IO
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.Reflection
Imports System.Threading
Imports Newtonsoft.Json
Imports Expand.Communication.SignalR
Imports Expand.Core.CommonModule
Imports Expand.Core.Licensing
Imports Expand.Security.Authentication
Imports Expand.Validation.ValidationModule

Namespace Communication.Services
    ''' <summary>
    ''' With InstanceContextMode.Single and ConcurrencyMode.Multiple, one instance of this class
    ''' serves every call, and calls run on several threads at once. The cached fields fDataLayer,
    ''' UserManager and fLicense are therefore shared by all callers.
    ''' UseSynchronizationContext:=False keeps calls from being marshalled onto a captured
    ''' synchronization context. IncludeExceptionDetailInFaults sends exception details back inside
    ''' the faults that callers receive.
    ''' </summary>
    <ServiceBehavior(AddressFilterMode:=AddressFilterMode.Any, IncludeExceptionDetailInFaults:=True, ConcurrencyMode:=ConcurrencyMode.Multiple, InstanceContextMode:=InstanceContextMode.Single, UseSynchronizationContext:=False)>
Public Class CoreService
    Inherits ServerObjectBase
    Implements ICoreService, Expand.Data.ISessionCreator, IDisposable

    ''' <summary>
    ''' The constructor only hands the site service to the base class. The data layer is not built
    ''' here; it is created the first time the DataLayer property is read.
    ''' </summary>
    Sub New(ServerSiteService As ServerSiteService)
        MyBase.New(ServerSiteService)
    End Sub

    ''' <summary>
    ''' Created once, on the first read of DataLayer. After that it is shared by every UnitOfWork
    ''' and ExpandSession this instance creates. It always points at Site.Datastore.
    ''' </summary>
    Private fDataLayer As ThreadSafeDataLayer
    ''' <summary>
    ''' Assigned only inside the DataLayer getter, together with fDataLayer, so it stays Nothing
    ''' until DataLayer has been read at least once. This is why the methods that use it read
    ''' DataLayer first and discard the value.
    ''' </summary>
    Private UserManager As UserInfoCacheManager
    Private ReadOnly fDataLayerLock As New Object

    ''' <summary>
    ''' Every read takes fDataLayerLock, even after creation. This ensures that two concurrent first
    ''' calls cannot build two data layers, and that no caller sees fDataLayer set while UserManager
    ''' is still Nothing.
    ''' </summary>
    Private ReadOnly Property DataLayer() As ThreadSafeDataLayer
        Get
            SyncLock fDataLayerLock
                If fDataLayer Is Nothing Then
                    fDataLayer = DatalayerHelper.GetDataLayer(Of BaseObject)(Site.Datastore)
                    UserManager = New UserInfoCacheManager(fDataLayer)
                End If
                Return fDataLayer
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Gives ISessionCreator callers the same lazily built, shared data layer instead of a separate
    ''' one.
    ''' </summary>
    Private ReadOnly Property ISessionCreator_DataLayer As ThreadSafeDataLayer Implements ISessionCreator.DataLayer
        Get
            Return DataLayer
        End Get
    End Property

    ''' <summary>
    ''' A call passes only when the WCF security context carries a primary identity whose name
    ''' decodes to an ExpandLoginIdentity with a UserId other than -1. The value -1 is the id
    ''' CreateBmsSystemSession uses, so callers cannot act as the system user. Any failure,
    ''' including the two rejections below, reaches the caller wrapped by ServerError under the
    ''' DemandBmsUser name.
    ''' </summary>
    Private Sub DemandBmsUser()
        Try
            Dim startTime As DateTime = Now
            If ServiceSecurityContext.Current IsNot Nothing AndAlso ServiceSecurityContext.Current.PrimaryIdentity IsNot Nothing Then
                Dim li = ExpandLoginIdentity.Decode(ServiceSecurityContext.Current.PrimaryIdentity.Name)
                If li.UserId = -1 Then
                    Throw ServerError("Operation", New Exception("Connection not authorised, database credentials MUST be provided to perform this operation"))
                End If
            Else
                Throw ServerError("Operation", New Exception("Connection not authorised, no database credentials were provided"))
            End If
            ' Logs how long the check took, in milliseconds.
            xInfo("DemandBmsUser: " & Now.Subtract(startTime).TotalMilliseconds, "DemandBmsUser")
        Catch ex As Exception
            Throw ServerError("DemandBmsUser", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the call carries no security context or primary identity. Methods that
    ''' read .UserId from the result run DemandBmsUser first, which has already rejected that case.
    ''' </summary>
    Private Function GetIdentity() As ExpandLoginIdentity
        If ServiceSecurityContext.Current IsNot Nothing AndAlso ServiceSecurityContext.Current.PrimaryIdentity IsNot Nothing Then
            Return ExpandLoginIdentity.Decode(ServiceSecurityContext.Current.PrimaryIdentity.Name)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the user manager's entry for userId, serialised to JSON with Json.NET.
    ''' </summary>
    Public Function GetMainUserInfo(userId As Integer) As String Implements ICoreService.GetMainUserInfo
        DemandBmsUser()
        Try
            Dim layer = DataLayer ' makes UserManager when this is the first call
            Return JsonConvert.SerializeObject(UserManager.GetUser(userId))
        Catch ex As Exception
            Throw ServerError("GetMainUserInfo", ex)
        End Try
    End Function

    ''' <summary>
    ''' Drops the cached entry for userId, asks the manager for that user again, and returns the
    ''' result as JSON.
    ''' </summary>
    Public Function ResetMainUserInfo(userId As Integer) As String Implements ICoreService.ResetMainUserInfo
        DemandBmsUser()
        Try
            Dim layer = DataLayer ' makes UserManager when this is the first call
            UserManager.RemoveUser(userId)
            Return JsonConvert.SerializeObject(UserManager.GetUser(userId))
        Catch ex As Exception
            Throw ServerError("ResetMainUserInfo", ex)
        End Try
    End Function

    ''' <summary>
    ''' Blocks the calling WCF thread for the given number of milliseconds, with no credential
    ''' check. With sleep = 1500 and an English culture it returns "done after 1,500ms", because N0
    ''' inserts group separators and drops decimals.
    ''' </summary>
    Public Function DoLongRunningThing(sleep As Integer) As String Implements ICoreService.DoLongRunningThing
        Thread.Sleep(sleep)
        Return $"done after {sleep:N0}ms"
    End Function

    ''' <summary>
    ''' Sends one email for the whole announcement: a PDF copy is attached and every eligible
    ''' recipient is placed in Bcc. An announcement that already has LastBroadcastedOn is not sent
    ''' again. LastBroadcastedOn is stamped only after SendEmailInternal reports success, so a
    ''' failed send leaves the announcement ready to be broadcast again.
    ''' </summary>
    Public Function BroadcastAnnouncementViaEmail(AnnouncementId As Integer) As BroadcastResultEnum Implements ICoreService.BroadcastAnnouncementViaEmail
        DemandBmsUser()
        Try
            Using uow As New DevExpress.Xpo.UnitOfWork(DataLayer)
                Dim theAnnouncement As Announcement = uow.GetObjectByKey(Of Announcement)(AnnouncementId)
                If theAnnouncement.LastBroadcastedOn IsNot Nothing Then
                    Return BroadcastResultEnum.AlreadyBroadcast
                End If
                Dim email As New EmailMessage
                email.From = theAnnouncement.AnnouncedBy.ToExpandEmailAddress(False)
                ' The announcement is rendered as a PDF into an in-memory stream and attached as
                ' Announcement{ID}.pdf. For example, ID 42 gives Announcement42.pdf.
                Using pdf As Stream = New MemoryStream
                    theAnnouncement.ExportToPDF(pdf)
                    email.Attachments.Add(New EmailAttachment(pdf, $"Announcement{theAnnouncement.ID}.pdf"))
                End Using
                email.Subject = theAnnouncement.Title
                ' FindObject with no criteria takes the first Setting row. The body starts with
                ' its AnnouncementText.
                Dim theSetting As Setting = uow.FindObject(Of Setting)(Nothing)
                email.Body &= theSetting.AnnouncementText
                ' Important announcements get high mail priority and have
                ' AnnouncementImportantText appended after a line break.
                If theAnnouncement.IsImportant Then
                    email.Priority = MailPriority.High
                    email.Body &= Environment.NewLine
                    email.Body &= theSetting.AnnouncementImportantText
                End If
                ' Each AnnouncementRecipient row builds its own criteria, starting again from
                ' Nothing. Every row requires an active user whose dealer status is active. Rows
                ' for announcements that are not important also exclude users who set
                ' IgnoreBroadcastAnnouncements. Type "A", or any code not listed below, adds no
                ' further condition, so it reaches every user who passes those common rules.
                For Each recipient As AnnouncementRecipient In theAnnouncement.Recipients
                    Dim cr As CriteriaOperator = Nothing
                    ' The criteria given to the constructor is replaced by the one assigned
                    ' further down, before the view is enumerated. Only the three added properties
                    ' are read from each row.
                    Using sessionView As XPView = New XPView(uow, GetType(Objects.User), String.Empty, User.Fields.Inactive = False)
                        sessionView.AddProperty(User.Fields.Username)
                        sessionView.AddProperty(User.Fields.Fullname)
                        sessionView.AddProperty(User.Fields.EmailAddress)
                        If Not theAnnouncement.IsImportant Then
                            cr = cr.AddWith(User.Fields.IgnoreBroadcastAnnouncements = False)
                        End If
                        cr = cr.AddWith(User.Fields.Inactive = False)
                        ' Codes D and U use recipient.Id, as a dealer ID and a user ID
                        ' respectively. The codes S, T, C, O and P select users by a role flag:
                        ' sales person, technician, accounts officer, sales coordinator and dealer
                        ' principal.
                        If Not recipient.Type = "A" Then
                            If recipient.Type = "D" Then
                                cr = cr.AddWith(User.Fields.Dealer.ID = recipient.Id)
                            ElseIf recipient.Type = "S" Then
                                cr = cr.AddWith(User.Fields.IsSalesPerson = True)
                            ElseIf recipient.Type = "U" Then
                                cr = cr.AddWith(User.Fields.ID = recipient.Id)
                            ElseIf recipient.Type = "T" Then
                                cr = cr.AddWith(User.Fields.IsTechnician = True)
                            ElseIf recipient.Type = "C" Then
                                cr = cr.AddWith(User.Fields.IsAccountsOfficer = True)
                            ElseIf recipient.Type = "O" Then
                                cr = cr.AddWith(User.Fields.IsSalesCoordinator = True)
                            ElseIf recipient.Type = "P" Then
                                cr = cr.AddWith(User.Fields.IsDealerPrincipal = True)
                            End If

                        End If
                        cr = cr.AddWith(User.Fields.Dealer.Status.IsActive = True)
                        sessionView.Criteria = cr
                        ' Rows with an address that fails IsValidEmail are skipped. An address
                        ' already in Bcc is not added twice, so a user matched by both a "D" row
                        ' and an "S" row gets one copy. The comparison is ordinary string
                        ' equality, so addresses that differ only in case count as different.
                        For Each record As ViewRecord In sessionView
                            If IsValidEmail(record(User.Fields.EmailAddress)) Then
                                If Not email.Bcc.Any(Function(bcc)
                                                         Return bcc.EmailAddress = CStr(record(User.Fields.EmailAddress))
                                                     End Function) Then
                                    email.Bcc.Add(New EmailAddress(record(User.Fields.Fullname), record(User.Fields.EmailAddress)))
                                End If
                            End If
                        Next
                    End Using
                Next
                ' A failed send returns ErrorOccurred before LastBroadcastedOn is set, so the
                ' AlreadyBroadcast guard does not block a retry.
                If Not SendEmailInternal(email) Then Return BroadcastResultEnum.ErrorOccurred
                theAnnouncement.LastBroadcastedOn = Now
                theAnnouncement.Save(True, False, False)
                Return BroadcastResultEnum.SubmittedToEmailQueue
            End Using
        Catch ex As Exception
            Throw ServerError("BroadcastAnnouncementViaEmail", ex)
        End Try
    End Function
    ''' <summary>
    ''' Needs no credentials. An update is offered only when the server's current client version is
    ''' strictly greater than the caller's. An equal or newer caller gets Nothing. The file name is
    ''' "BMS-Client-", then GetVersion of the server's client version, then ".exe".
    ''' </summary>
    Public Function CheckVersion(VersionNumber As Long) As ClientUpdateInfo Implements ICoreService.CheckVersion
        If Site.GetClientCurrentVersion > VersionNumber Then
            Return New ClientUpdateInfo With {.BaseDownloadUrl = Site.GetDownloadBaseUrl, .FileName = "BMS-Client-" & GetVersion(Site.GetClientCurrentVersion) & ".exe", .Description = String.Empty, .VersionNumber = Site.GetClientCurrentVersion}
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Looks up the object by type name and ID, then deletes its awaiting-lock activities: only the
    ''' caller's, unless AllWaitingUsers is set. It returns the refreshed list from
    ''' GetAwaitingUsers. If the object is missing, does not implement IActivitiesObject, or
    ''' UserActivity has no link field for the type, nothing is changed and an empty result is
    ''' returned.
    ''' </summary>
    Public Function ClearAwaitingUser(DataTypeName As String, ID As Integer, AllWaitingUsers As Boolean) As AwaitingUsersResult Implements ICoreService.ClearAwaitingUser
        DemandBmsUser()
        Dim result As New AwaitingUsersResult
        Try
            Using session As ExpandSession = CreateCurrentUserSession()
                ' The type name is resolved only within the assembly that defines BaseObject, so
                ' it must be the full name of a type in that assembly.
                Dim theType As Type = GetType(BaseObject).Assembly.GetType(DataTypeName)
                Dim obj As BaseObject = TryCast(session.This.GetObjectByKey(session.This.GetClassInfo(theType), ID), BaseObject)
                Dim objLinkField As String = UserActivity.GetObjectLinkField(theType)?.PropertyName
                If obj IsNot Nothing AndAlso TypeOf obj Is IActivitiesObject AndAlso objLinkField IsNot Nothing Then
                    Dim currentIdentity As ExpandLoginIdentity = GetIdentity()
                    Dim activities = DirectCast(obj, IActivitiesObject).Activities.Where(Function(a) a.ActivityType = UserActivity.ActivityTypeAwaitingLock).ToList
                    If Not AllWaitingUsers Then
                        activities = activities.Where(Function(a) a.CreatedBy.ID = currentIdentity.UserId).ToList
                    End If
                    For Each act In activities
                        act.Delete()
                    Next
                    ' Changes are committed before GetAwaitingUsers runs. That method opens its
                    ' own session, and it must read the list after the deletions.
                    session.CommitChanges()
                    result = GetAwaitingUsers(DataTypeName, ID)
                End If
                Return result
            End Using
        Catch ex As Exception
            Throw ServerError("ClearAwaitingUser", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a session for any user ID on the shared data layer. No identity check is made here.
    ''' </summary>
    Public Function CreateSession(UserId As Integer) As ExpandSession Implements ISessionCreator.CreateSession
        Return New ExpandSession(UserId, Me.DataLayer)
    End Function

    Public Function CreateSession() As ExpandSession Implements ISessionCreator.CreateSession
        Return CreateBmsSystemSession()
    End Function

    ''' <summary>
    ''' UserId -1 marks the system session. DemandBmsUser rejects that same value when it comes from
    ''' a caller.
    ''' </summary>
    Public Function CreateBmsSystemSession() As ExpandSession
        Return New ExpandSession(-1, Me.DataLayer)
    End Function
    ''' <summary>
    ''' Uses the caller's decoded identity and returns Nothing when its UserId is 0 or below, which
    ''' includes the -1 system id.
    ''' </summary>
    Public Function CreateCurrentUserSession() As ExpandSession

        If GetIdentity.UserId > 0 Then
            Return New ExpandSession(GetIdentity.UserId, Me.DataLayer)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The SQL text goes unchanged to the site datastore through CommandChannelHelper.
    ''' DemandBmsUser is the only check made before it runs. ExecuteQuery and ExecuteScalar below
    ''' follow the same pattern.
    ''' </summary>
    Public Function ExecuteNonQuery(sql As String) As Integer Implements ICoreService.ExecuteNonQuery
        DemandBmsUser()
        Try
            Return CommandChannelHelper.ExecuteNonQuery(Site.Datastore, sql)
        Catch ex As Exception
            Throw ServerError("ExecuteNonQuery", ex)
        End Try
    End Function
    Public Function ExecuteQuery(sql As String) As SelectedData Implements ICoreService.ExecuteQuery
        DemandBmsUser()
        Try
            Return CommandChannelHelper.ExecuteQuery(Site.Datastore, sql)

        Catch ex As Exception
            Throw ServerError("ExecuteQuery", ex)
        End Try
    End Function

    Public Function ExecuteScalar(sql As String) As Object Implements ICoreService.ExecuteScalar
        DemandBmsUser()
        Try
            Return CommandChannelHelper.ExecuteScalar(Site.Datastore, sql)
        Catch ex As Exception
            Throw ServerError("ExecuteScalar", ex)
        End Try
    End Function

    ''' <summary>
    ''' Works from the identity string passed in, not from the security context, and runs no
    ''' DemandBmsUser check. An invalid string raises AuthFailureException directly, without
    ''' ServerError wrapping. A valid one evicts the user's cached info and then disconnects the
    ''' session identified by user, hardware key and session id.
    ''' </summary>
    Public Sub FinaliseSession(ExpandIdentity As String) Implements ICoreService.FinaliseSession
        Dim li As ExpandLoginIdentity
        If ExpandLoginIdentity.IsValid(ExpandIdentity) Then
            li = ExpandLoginIdentity.Decode(ExpandIdentity)
        Else
            Throw New AuthFailureException(AuthenticateUserResult.AuthenticateUserStatusEnum.ExpandIdentityNotValid)
        End If
        Dim layer = DataLayer ' makes UserManager when this is the first call
        UserManager.RemoveUser(li.UserId)
        Using uow As New DevExpress.Xpo.UnitOfWork(DataLayer)
            AuthHelper.DisconnectUser(uow, li.UserId, li.HardwareKey, li.SessionId)
        End Using
    End Sub

    ''' <summary>
    ''' Reports the datastore's AutoCreateOption. The ServerError name here is "AutoCreateOption"
    ''' rather than the method name.
    ''' </summary>
    Public Function GetAutoCreateOption() As AutoCreateOption Implements ICoreService.GetAutoCreateOption
        DemandBmsUser()
        Try
            Return Site.Datastore.AutoCreateOption
        Catch ex As Exception
            Throw ServerError("AutoCreateOption", ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists the awaiting-lock activities attached to the object, keeping only those whose linked
    ''' object has the same ID as the object itself. Each one is converted with ToAwaitingUserInfo.
    ''' A missing object, or one that does not implement IActivitiesObject, yields an empty list.
    ''' </summary>
    Public Function GetAwaitingUsers(DataTypeName As String, ID As Integer) As AwaitingUsersResult Implements ICoreService.GetAwaitingUsers
        DemandBmsUser()
        Dim result As New AwaitingUsersResult
        Try
            Using session As ExpandSession = CreateCurrentUserSession()
                Dim theType As Type = GetType(BaseObject).Assembly.GetType(DataTypeName)
                Dim obj As BaseObject = TryCast(session.This.GetObjectByKey(session.This.GetClassInfo(theType), ID), BaseObject)
                If obj IsNot Nothing AndAlso TypeOf obj Is IActivitiesObject Then
                    Dim currentIdentity As ExpandLoginIdentity = GetIdentity()
                    Dim awaitingUsers = DirectCast(obj, IActivitiesObject).Activities.Where(Function(a) a.ActivityType = UserActivity.ActivityTypeAwaitingLock AndAlso (a.GetLinkValue(theType)?.GetID() = obj.GetID())).ToList
                    For Each au In awaitingUsers
                        result.Users.Add(au.ToAwaitingUserInfo)

                    Next
                End If
                session.CommitChanges()
                Return result
            End Using
        Catch ex As Exception
            Throw ServerError("GetAwaitingUsers", ex)
        End Try


    End Function

    ''' <summary>
    ''' Returns the server's local clock, so clients can compare their own time with the server's.
    ''' </summary>
    Public Function GetCurrentDate() As Date Implements ICoreService.GetCurrentDate
        Try
            Return DateTime.Now
        Catch ex As Exception
            Throw ServerError("GetCurrentDate", ex)
        End Try
    End Function

    ''' <summary>
    ''' Needs no DemandBmsUser and reads the security context directly. The UserSession GUID is
    ''' evaluated for the caller's UserId. Any result that is not a Guid, such as Nothing when no
    ''' session row matches, becomes Guid.Empty.
    ''' </summary>
    Public Function GetCurrentSessionGuid() As Guid Implements ICoreService.GetCurrentSessionGuid
        Using uow As New UnitOfWork(DataLayer)
            Dim li As ExpandLoginIdentity = ExpandLoginIdentity.Decode(ServiceSecurityContext.Current.PrimaryIdentity.Name)
            Dim sessionGuid As Object = uow.Evaluate(Of UserSession)(UserSession.Fields.GUID, UserSession.Fields.UserId = li.UserId)
            If TypeOf sessionGuid Is Guid Then
                Return DirectCast(sessionGuid, Guid)
            End If
            Return Guid.Empty
        End Using
    End Function

    ''' <summary>
    ''' Returns the UTC offset of the server's local time zone at the current moment, which includes
    ''' any daylight-saving shift then in force.
    ''' </summary>
    Public Function GetCurrentUtcOffset() As TimeSpan Implements ICoreService.GetCurrentUtcOffset
        Try
            Return Date.Now.GetUtcOffset
        Catch ex As Exception
            Throw ServerError("GetCurrentUtcOffset", ex)
        End Try
    End Function

    Public Function GetDealerLicenseUsage() As Integer Implements ICoreService.GetDealerLicenseUsage
        DemandBmsUser()
        Try
            Using uow As New DevExpress.Xpo.UnitOfWork(DataLayer)
                Return AuthHelper.GetDealerUsage(uow)
            End Using
        Catch ex As Exception
            Throw ServerError("GetDealerLicenseUsage", ex)
        End Try
    End Function

    ''' <summary>
    ''' Joins DataStoragePath with the folder part of the relative path, creates that folder if it
    ''' does not exist, and returns the full file path. For example, "invoices/a.pdf" with a storage
    ''' path of D:\Store gives D:\Store\invoices\a.pdf after creating D:\Store\invoices. The result
    ''' is assigned to the function name rather than returned.
    ''' </summary>
    Public Function GetFilePath(ByVal relativeStoragePath As String) As String
        Try
            Dim dsp As String = Path.Combine(Site.GetSetting().DataStoragePath, Path.GetDirectoryName(relativeStoragePath))
            If Not Directory.Exists(dsp) Then
                Directory.CreateDirectory(dsp)
            End If
            GetFilePath = Path.Combine(dsp, Path.GetFileName(relativeStoragePath))
        Catch ex As Exception
            Throw ServerError("GetFilePath", ex)
        End Try
    End Function

    ''' <summary>
    ''' Built from the site setting's LicenseData on the first GetLicense call and then kept for as
    ''' long as this single service instance lives. A license change in the settings is not picked
    ''' up by an instance that has already cached one.
    ''' </summary>
    Private fLicense As License
    Public Function GetLicense() As License Implements ICoreService.GetLicense
        If fLicense Is Nothing Then fLicense = LicenseHelper.GetLicenseObject(Site.GetSetting.LicenseData.ToBase64Bytes)
        Return fLicense
    End Function

    ''' <summary>
    ''' Returns the version of the assembly that contains this service.
    ''' </summary>
    Public Function GetServerVersion() As String Implements ICoreService.GetServerVersion
        Try
            Return Assembly.GetExecutingAssembly.GetName.Version.ToString
        Catch ex As Exception
            Throw ServerError("GetServerVersion", ex)
        End Try
    End Function

    ''' <summary>
    ''' Used as the source name when the import continuation below logs errors.
    ''' </summary>
    Public Overrides Function GetServiceName() As String
        Return "CoreService"
    End Function

    ''' <summary>
    ''' Returns the user's ID, or -1 when no user matches. Unlike RegisterClient and ResetPassword,
    ''' the username is compared directly, without lowering either side.
    ''' </summary>
    Public Function GetUserId(ByVal UserName As String) As Integer Implements ICoreService.GetUserId
        DemandBmsUser()
        Try
            Using uow As New UnitOfWork(DataLayer)
                Dim usr As Objects.User = uow.FindObject(Of Objects.User)(Objects.User.Fields.Username = UserName)
                If usr IsNot Nothing Then
                    Return usr.ID
                Else
                    Return -1
                End If
            End Using
        Catch ex As Exception
            Throw ServerError("GetUserId", ex)
        End Try
    End Function

    Public Function GetUserLicenseUsage() As UserUsageInfo Implements ICoreService.GetUserLicenseUsage
        DemandBmsUser()
        Try
            Using uow As New UnitOfWork(DataLayer)
                Return AuthHelper.GetUserUsage(uow)
            End Using
        Catch ex As Exception
            Throw ServerError("GetUserLicenseUsage", ex)
        End Try
    End Function

    ''' <summary>
    ''' Needs no credentials. The flags are checked in order. Unknown hardware is NotRegistered.
    ''' Hardware that is not authorised is Registered, even when access is denied. Authorised
    ''' hardware is Authorised unless access is denied, in which case it is Banned.
    ''' </summary>
    Public Function GetClientStatus(HardwareID As String) As SiteClientStatusEnum Implements ICoreService.GetClientStatus
        Using uow As New UnitOfWork(DataLayer)
            Dim clientHardware As UserHardware = uow.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = HardwareID)
            If clientHardware Is Nothing Then
                Return SiteClientStatusEnum.NotRegistered
            ElseIf Not clientHardware.IsAuthorised Then
                Return SiteClientStatusEnum.Registered
            ElseIf Not clientHardware.IsAccessDenied Then
                Return SiteClientStatusEnum.Authorised
            Else
                Return SiteClientStatusEnum.Banned
            End If
        End Using
    End Function

    ''' <summary>
    ''' Locks expire after five minutes. For example, a lock taken 6 minutes ago is released and
    ''' saved here and reported as not locked, while one taken 4 minutes ago is reported with its
    ''' owner and time. A lock exactly 5 minutes old still counts as held, matching the &lt;= 5 rule
    ''' in SetObjectLock. A missing object returns a default result that is not locked.
    ''' </summary>
    Public Function IsObjectLocked(DataTypeName As String, ID As Integer) As LockObjectResult Implements ICoreService.IsObjectLocked
        DemandBmsUser()
        Try
            Using uow As New UnitOfWork(DataLayer)
                Dim theType As Type = GetType(BaseObject).Assembly.GetType(DataTypeName)
                Dim obj As BaseObject = TryCast(uow.GetObjectByKey(uow.GetClassInfo(theType), ID), BaseObject)
                Dim result As New LockObjectResult
                If obj IsNot Nothing AndAlso obj.LockedBy IsNot Nothing Then
                    If Now.Subtract(obj.LockedOn.Value).TotalMinutes > 5 Then
                        obj.ReleaseLock()
                        obj.Save(True, False, False)
                    Else
                        result.IsLocked = True
                        result.LockedByUserId = obj.LockedBy.ID
                        result.LockedOn = obj.LockedOn
                    End If
                End If
                Return result
            End Using
        Catch ex As Exception
            Throw ServerError("IsObjectLocked", ex)
        End Try
    End Function

    ''' <summary>
    ''' Compress selects the encoding for both directions. A compressed request gets a compressed
    ''' ModificationResult back, and a plain serialised request gets a plain serialised result.
    ''' </summary>
    Public Function ModifyData(Compress As Boolean, dmlStatementsData As Byte()) As Byte() Implements ICoreService.ModifyData
        DemandBmsUser()
        Try
            If (Compress) Then
                Return CompressedSerialiser.Compress(Site.Datastore.ModifyData(CompressedSerialiser.Decompress(Of List(Of ModificationStatement))(dmlStatementsData).ToArray))
            Else
                Return CompressedSerialiser.Serialise(Of ModificationResult)(Site.Datastore.ModifyData(CompressedSerialiser.Deserialise(Of List(Of ModificationStatement))(dmlStatementsData).ToArray))
            End If
        Catch ex As Exception
            Throw ServerError("ModifyData", ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the statements against the datastore up to three times. After each failure it waits a
    ''' random 100–399 ms (Random.Next excludes its upper bound). For example, three failures leave
    ''' attempts at 3, the loop ends, and the last exception is rethrown wrapped by ServerError. A
    ''' success on the second try returns that result.
    ''' </summary>
    Public Function ModifyDataLegacy(ParamArray dmlStatements() As ModificationStatement) As ModificationResult Implements ICoreService.ModifyDataLegacy
        DemandBmsUser()
        Try

            Dim startTime As DateTime = Now
            Dim attempts As Integer = 0
            Dim success As Boolean = False
            Dim res As ModificationResult = Nothing
            Dim exError As Exception = Nothing
            Do
                Try
                    res = Site.Datastore.ModifyData(dmlStatements)
                    ' Clearing the stored error matters: if a retry succeeds, the earlier failure
                    ' must not be rethrown after the loop.
                    exError = Nothing
                    xInfo("SvrModifyData: " & Now.Subtract(startTime).TotalMilliseconds, "ModifyDataLegacy")
                    success = True
                Catch ex As Exception
                    xInfo("Error Updating User/Session from auth: " & ex.Message, "ModifyDataLegacy")
                    attempts += 1
                    Thread.Sleep(New Random().Next(100, 400))
                    exError = ex
                End Try
            Loop Until success Or attempts > 2
            If exError IsNot Nothing Then Throw exError
            Return res
        Catch ex As Exception
            Throw ServerError("ModifyDataLegacy", ex)
        End Try
    End Function

    ''' <summary>
    ''' Needs no credentials and does no work. A call that completes shows the channel is still up.
    ''' </summary>
    Public Sub Ping() Implements ICoreService.Ping
        'with this, people will be able to know when connection is lost without requiring connection test for eg on every data retrieval
    End Sub
    ''' <summary>
    ''' Handles each notification defined on the sale's current status. It gathers users from the
    ''' sale's dealer whose roles match the notification's flags, the accounts officers of the
    ''' account manager's dealer when ToPartnerSupportAccounts is set, and the account manager when
    ''' ToPartnerSupportManager is set. It then creates any reminder notes and sends one email for
    ''' that notification. A saleId of 0 or below, or a sale without a dealer, ends the call without
    ''' changes.
    ''' </summary>
    Public Sub ProcessSaleStatusChange(saleId As Integer, saleStatusFrom As Integer) Implements ICoreService.ProcessSaleStatusChange
        DemandBmsUser()
        Try
            If saleId <= 0 Then
                Return
            End If
            Dim iid As ExpandLoginIdentity = GetIdentity()
            Using session As ExpandSession = CreateCurrentUserSession()
                Dim theSale = session.GetObjectByKey(Of Sale)(saleId)
                If theSale.Dealer Is Nothing Then
                    Return
                End If
                For Each notification In theSale.Status.Notifications
                    Dim notifyTo As New List(Of User)
                    notifyTo.AddRange(theSale.Dealer.Users.Where(Function(u)
                                                                     If notification.ToDealerAccountsOfficer And u.IsAccountsOfficer Then
                                                                         Return True
                                                                     ElseIf notification.ToDealerPrincipal And u.IsDealerPrincipal Then
                                                                         Return True
                                                                     ElseIf notification.ToDealerSalesCoordinator And u.IsSalesCoordinator Then
                                                                         Return True
                                                                     Else
                                                                         Return False
                                                                     End If
                                                                 End Function))
                    notifyTo.AddRange(theSale.Dealer.AccountManager.Dealer.Users.Where(Function(u)
                                                                                           If notification.ToPartnerSupportAccounts And u.IsAccountsOfficer Then
                                                                                               Return True
                                                                                           Else
                                                                                               Return False
                                                                                           End If
                                                                                       End Function))
                    If notification.ToPartnerSupportManager Then
                        notifyTo.Add(theSale.Dealer.AccountManager)
                    End If
                    If notification.ToSalesPerson Then
                    End If
                    ' Reminders need both SetReminder and a positive ReminderDays. Each gathered
                    ' user gets their own note, due ReminderDays days after processing; for
                    ' example, 3 makes it due three days from now.
                    If notification.SetReminder And notification.ReminderDays > 0 Then
                        For Each notifyUser In notifyTo
                            Dim reminderNote As New Note(session)
                            reminderNote.Notes = notification.GetProcessedMessage(theSale)
                            reminderNote.ReminderAction = "Follow up sale"
                            reminderNote.ReminderDue = Now.AddDays(notification.ReminderDays)
                            reminderNote.ReminderFor = notifyUser
                            theSale.Notes.Add(reminderNote)
                            reminderNote.Save()
                        Next
                    End If
                    ' All gathered users with a non-empty address go into To on a single message,
                    ' sent in the name of the session's current user. The send result is not
                    ' checked, so the notes are committed whether or not the mail went out.
                    Dim em As New EmailMessage
                    For Each notifyUser In notifyTo
                        If notifyUser.EmailAddress IsNot Nothing AndAlso notifyUser.EmailAddress <> String.Empty Then
                            em.To.Add(New EmailAddress(notifyUser.Fullname, notifyUser.EmailAddress))
                        End If
                    Next
                    em.Subject = $"Sale {theSale.ID} status changed to {theSale.Status.Title}"
                    em.Body = notification.GetProcessedMessage(theSale)
                    em.IsBodyHtml = False
                    em.From = New EmailAddress(session.GetCurrentUser.Fullname, session.GetCurrentUser.EmailAddress)
                    SendEmailInternal(em)
                    ' Committing inside the loop means each earlier notification's notes are
                    ' already saved if a later notification throws.
                    session.CommitChanges()
                Next
            End Using
        Catch ex As Exception
            Throw ServerError("ProcessSaleStatusChange", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts an invoice import and returns before the import finishes. The session is not in a
    ''' Using block because the continuation must use it after this method returns. Every early
    ''' return disposes it by hand, and the continuation disposes it at the end. Before the import
    ''' starts, the invoice is marked ImportInProgress and locked to the current user, and that
    ''' state is committed.
    ''' </summary>
    Public Sub ProcessTelstraInvoiceImport(ByVal invoiceId As Integer) Implements ICoreService.ProcessTelstraInvoiceImport
        DemandBmsUser()
        Try
            If invoiceId <= 0 Then
                Return
            End If
            Dim session = CreateCurrentUserSession()
            Dim invoice = session.GetObjectByKey(Of SupplierCommissionInvoice)(invoiceId)
            If invoice Is Nothing Then
                session.Dispose()
                Return
            End If
            Dim imp As New ExpandTelstraInvoiceImporter(session)
            Dim log As New List(Of ImportLogTelstraInvoice)
            Dim errors As New List(Of String)
            ' The handlers are attached before LoadFiles and the import start, so events raised
            ' while processing are captured.
            AddHandler imp.ExceptionOccurred, Sub(o, e)
                                                  errors.Add(e.Message & " Exception was: " & e.Exception.ToFullMessage)
                                              End Sub
            AddHandler imp.ProgressUpdate, Sub(o, e)
                                               If e.Log IsNot Nothing Then
                                                   log.Add(DirectCast(e.Log, ImportLogTelstraInvoice))
                                               Else
                                                   errors.Add(e.Message)
                                               End If
                                           End Sub
            If invoice.InvoiceAttachment Is Nothing Then
                session.Dispose()
                Return
            End If
            Dim fi As New AttachmentFileInfo(invoice.InvoiceAttachment)
            invoice.ImportInProgress = True
            invoice.SetLock(session.UserId, Now)
            session.CommitChanges()
            ' GetFilePath maps the attachment's relative path into the data storage folder,
            ' creating the folder if needed.
            imp.LoadFiles(GetFilePath(fi.GetRelativePath))
            ' The continuation runs whether or not the import failed. A faulted task is logged
            ' first. The invoice's flags are then reset, with ImportSucceeded true only when the
            ' task had no exception, and the lock is released and committed. The session is
            ' disposed on both the success and the error path.
            imp.ProcessImportAsync.ContinueWith(Sub(t)
                                                    If t.Exception IsNot Nothing Then
                                                        ServerSiteService.LogError(GetServiceName, "Error in ProcessTelstraInvoiceImport: " & t.Exception.ToFullMessage, t.Exception)
                                                    End If
                                                    Try
                                                        invoice.ImportInProgress = False
                                                        invoice.ImportSucceeded = t.Exception Is Nothing
                                                        invoice.ReleaseLock()
                                                        session.CommitChanges()
                                                        session.Dispose()
                                                    Catch ex As Exception
                                                        ServerSiteService.LogError(GetServiceName, "Error in ProcessTelstraInvoiceImport: " & ex.ToFullMessage, ex)
                                                        session.Dispose()
                                                    End Try
                                                End Sub)
        Catch ex As Exception
            Throw ServerError("ProcessTelstraInvoiceImport", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs no prior credentials, because the username and password are checked here. HardwareID,
    ''' WindowsUsername, IPAddress, Username and Password must be non-empty; the other fields may be
    ''' blank. The username is matched case-insensitively by lowering both sides. Known hardware
    ''' returns its status without changes, and IsAuthorised is checked before IsAccessDenied.
    ''' </summary>
    Public Function RegisterClient(HardwareID As String, WindowsUsername As String, WindowsComputerName As String, IPAddress As String, Fullname As String, Description As String, Username As String, Password As String) As RegisterClientResultEnum Implements ICoreService.RegisterClient
        If String.IsNullOrEmpty(HardwareID) Then
            Return RegisterClientResultEnum.DataMissing
        ElseIf String.IsNullOrEmpty(WindowsUsername) Then
            Return RegisterClientResultEnum.DataMissing
        ElseIf String.IsNullOrEmpty(IPAddress) Then
            Return RegisterClientResultEnum.DataMissing
        ElseIf String.IsNullOrEmpty(Username) Then
            Return RegisterClientResultEnum.DataMissing
        ElseIf String.IsNullOrEmpty(Password) Then
            Return RegisterClientResultEnum.DataMissing
        End If
        Using uow As New UnitOfWork(DataLayer)
            Dim usr As User = uow.FindObject(Of User)(New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, User.Fields.Username), New OperandValue(Username.ToLower), BinaryOperatorType.Equal))
            If usr Is Nothing OrElse Not ValidateUserPassword(usr, Password) Then
                Return RegisterClientResultEnum.LoginFailure
            End If
            Dim clientHardware As UserHardware = Nothing
            clientHardware = uow.FindObject(Of UserHardware)(UserHardware.Fields.HardwareKey = HardwareID)
            If clientHardware IsNot Nothing Then
                If clientHardware.IsAuthorised Then
                    Return RegisterClientResultEnum.Authorised
                ElseIf clientHardware.IsAccessDenied Then
                    Return RegisterClientResultEnum.Denied
                Else
                    Return RegisterClientResultEnum.Registered
                End If
            Else
                clientHardware = New UserHardware(uow)
                With clientHardware
                    .IPAddress = IPAddress
                    .WindowsComputerName = WindowsComputerName
                    .WindowsUsername = WindowsUsername
                    .HardwareKey = HardwareID
                    .ConnectedBy = usr
                    .Description = Description
                    .Fullname = Fullname
                End With
                ' Without a Setting row, SystemUserMissing is returned and the new hardware is
                ' never saved. With auto-authorisation on, the hardware is authorised by the user
                ' named exactly "bms.system", and that user must exist. Otherwise the hardware is
                ' saved only as Registered.
                Dim theSetting As Setting = uow.FindObject(Of Setting)(Nothing)
                If theSetting Is Nothing Then
                    Return RegisterClientResultEnum.SystemUserMissing
                ElseIf theSetting.AutoAuthoriseClientHardware Then
                    Dim bmsUser As User = uow.FindObject(Of User)(New BinaryOperator(User.Fields.Username, New OperandValue("bms.system"), BinaryOperatorType.Equal))
                    If bmsUser Is Nothing Then Return RegisterClientResultEnum.SystemUserMissing
                    clientHardware.AuthorisedBy = bmsUser
                    clientHardware.Save(True, False, False)
                    Return RegisterClientResultEnum.Authorised
                Else
                    clientHardware.Save(True, False, False)
                    Return RegisterClientResultEnum.Registered
                End If
            End If
        End Using
    End Function

    ''' <summary>
    ''' Needs no session credentials; the token is what proves identity. The username is matched
    ''' case-insensitively. Invalid and expired tokens return specific failures, and every other
    ''' token result goes on to the strength check. A strong password is hashed with the user's
    ''' GUID, and any other strength result is returned with FailedPasswordInvalid.
    ''' </summary>
    Public Function ResetPassword(Username As String, Password As String, Token As String) As ResetPasswordResultInfo Implements ICoreService.ResetPassword
        Try
            Using uow As New UnitOfWork(DataLayer)
                Dim usr As User = uow.FindObject(Of User)(New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, User.Fields.Username), New OperandValue(Username.ToLower), BinaryOperatorType.Equal))
                If usr Is Nothing Then Return New ResetPasswordResultInfo(ResetPasswordResultEnum.FailedInvalidUser)
                Select Case ValidateToken(usr, Token)
                    Case AuthenticationTokenModule.ValidateTokenResultEnum.InvalidToken
                        Return New ResetPasswordResultInfo(ResetPasswordResultEnum.FailedTokenInvalid)
                    Case AuthenticationTokenModule.ValidateTokenResultEnum.ExpiredToken
                        Return New ResetPasswordResultInfo(ResetPasswordResultEnum.FailedTokenExpired)

                    Case Else
                        Dim ps = ValidatePasswordStrength(Username, Password)
                        If ps = PasswordStrengthResultEnum.Ok Then
                            usr.PasswordHash = HashPassword(usr.GUID, Password)
                            usr.Save(True, False, False)
                            Return New ResetPasswordResultInfo(ResetPasswordResultEnum.Success)
                        Else
                            Return New ResetPasswordResultInfo(ResetPasswordResultEnum.FailedPasswordInvalid, ps)
                        End If

                End Select
            End Using
        Catch ex As Exception
            Throw ServerError("SendUserAuthToken", ex)
        End Try
    End Function

    ''' <summary>
    ''' Works like ModifyData: Compress governs both how the statements are read and how the
    ''' SelectedData reply is encoded.
    ''' </summary>
    Public Function SelectData(Compress As Boolean, selectsData() As Byte) As Byte() Implements ICoreService.SelectData
        DemandBmsUser()
        Try
            Dim selList As List(Of SelectStatement)
            If Compress Then
                selList = CompressedSerialiser.Decompress(Of List(Of SelectStatement))(selectsData)
            Else
                selList = CompressedSerialiser.Deserialise(Of List(Of SelectStatement))(selectsData)
            End If
            Dim res As SelectedData = Site.Datastore.SelectData(selList.ToArray)
            Dim outP As Byte()
            If Compress Then
                outP = CompressedSerialiser.Compress(res)
            Else
                outP = CompressedSerialiser.Serialise(Of SelectedData)(res)
            End If
            Return outP

        Catch ex As Exception
            Throw ServerError("SelectData", ex)
        End Try
    End Function

    ''' <summary>
    ''' Limits the work per call to about 50,000 cells, counted as rows times the number of operands
    ''' in each statement. The limit is checked before each statement, so the statement that crosses
    ''' it is still returned in full. Later statements get NotProcessed placeholders, which keep
    ''' their positions. For example, a first result of 30,000 rows with 2 operands gives 60,000, so
    ''' every statement after it is marked NotProcessed.
    ''' </summary>
    Public Function SelectDataLegacy(ParamArray selects() As ExpandSelectStatement) As ExpandSelectedData Implements ICoreService.SelectDataLegacy
        DemandBmsUser()
        Try
            Dim startTime As DateTime = Now
            Dim liRes As New List(Of ExpandSelectStatementResult)
            Dim maxFetchThreshold As Integer = 50000
            Dim totalFetchCount As Integer = 0
            For i As Integer = 0 To selects.Length - 1
                If totalFetchCount > maxFetchThreshold Then
                    liRes.Add(New ExpandSelectStatementResult With {.NotProcessed = True})
                Else
                    ' Only the first result set of each statement is used.
                    Dim selres As SelectStatementResult = Site.Datastore.SelectData(selects(i).SelectStatement).ResultSet(0)
                    Dim fullyLoadedOutOfMemory As Boolean = False
                    Dim skip As Integer = selects(i).Skip
                    Dim countLoaded As Integer = selres.Rows.Length
                    Dim currentRowIndexSum As Integer = skip + countLoaded
                    Dim actualTopSelected As Integer = selects(i).ActualTopSelectedRecords
                    Dim topSelected As Integer = selects(i).SelectStatement.TopSelectedRecords
                    ' Flags a statement that asked for exactly PageAmount rows and got a full page
                    ' back, while skip plus rows loaded differs from ActualTopSelectedRecords.
                    ' With page size N, for example, skip 0, N rows loaded and an actual top of 3N
                    ' gives 0 + N ≠ 3N, so the flag is set.
                    If topSelected = ExpandSelectStatement.PageAmount AndAlso countLoaded = topSelected AndAlso currentRowIndexSum <> actualTopSelected Then
                        fullyLoadedOutOfMemory = True
                    End If
                    liRes.Add(New ExpandSelectStatementResult(selects(i).Skip, New SelectStatementResult(selres.Rows), fullyLoadedOutOfMemory))
                    totalFetchCount += selres.Rows.Count * selects(i).SelectStatement.Operands.Count
                    selres = Nothing
                End If
            Next
            Dim esr As New ExpandSelectedData(liRes.ToArray)
            xInfo($"{Date.Now.ToString("HH:mm:ss")} - SvrSelectData: {Now.Subtract(startTime).TotalMilliseconds}", "SelectDataLegacy")
            Return esr
        Catch ex As Exception
            Throw ServerError("SelectDataLegacy", ex)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same 50,000-cell limit as SelectDataLegacy, but stops the loop instead of adding
    ''' placeholders. ProcessedUpUntil records the index of the last statement run, so the caller
    ''' can resend from the next one. For example, if the first of three statements yields 60,000
    ''' cells, results holds one entry and ProcessedUpUntil is 0.
    ''' </summary>
    Public Function SelectDataV3(ParamArray selects() As ExpandSelectStatementV3) As ExpandSelectedDataV3 Implements ICoreService.SelectDataV3
        DemandBmsUser()
        Try
            Dim startTime As DateTime = Now
            Dim maxFetchThreshold As Integer = 50000
            Dim totalFetchCount As Integer = 0
            Dim results As New List(Of SelectStatementResult)

            Dim res As New ExpandSelectedDataV3
            For i As Integer = 0 To selects.Length - 1
                If totalFetchCount > maxFetchThreshold Then
                    Exit For
                End If

                Dim selectResult As SelectStatementResult = Site.Datastore.SelectData(selects(i).SelectStatement).ResultSet(0)
                results.Add(selectResult)
                res.ProcessedUpUntil = i
                totalFetchCount += selectResult.Rows.Count * selects(i).SelectStatement.Operands.Count
                selectResult = Nothing
            Next


            Dim esr As New ExpandSelectedDataV3(results.ToArray) With {.ProcessedUpUntil = res.ProcessedUpUntil}
            xInfo($"{Date.Now.ToString("HH:mm:ss")} - SvrSelectData: {Now.Subtract(startTime).TotalMilliseconds}", "SelectDataV3")
            Return esr
        Catch ex As Exception
            Throw ServerError("SelectDataLegacy", ex)
        End Try
    End Function

    ''' <summary>
    ''' DemandBmsUser runs outside the Try block, so missing credentials still throw. Any failure
    ''' after that is logged and returned as False. The message is decompressed, stamped with the
    ''' caller's UserId, and sent through SmtpHelper using the site's email settings.
    ''' </summary>
    Public Function SendEmail(EmailData As Byte()) As Boolean Implements ICoreService.SendEmail
        DemandBmsUser()
        Try
            Dim setting As Expand.Core.Setting.MemoryServerSiteSetting = Site.GetSetting
            Dim eml As EmailMessage = CompressedSerialiser.Decompress(Of EmailMessage)(EmailData)
            eml.UserId = GetIdentity?.UserId
            SmtpHelper.SendEmail(setting.Email, eml)
            Return True
        Catch ex As Exception
            LogError("Error in SendEmail: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends messages built on the server, such as announcements and sale notifications, in the
    ''' same way as SendEmail. Because it also runs DemandBmsUser, it needs a caller security
    ''' context with a real user.
    ''' </summary>
    Public Function SendEmailInternal(Email As EmailMessage) As Boolean
        DemandBmsUser()
        Try
            Dim setting As Expand.Core.Setting.MemoryServerSiteSetting = Site.GetSetting
            Email.UserId = GetIdentity?.UserId
            SmtpHelper.SendEmail(setting.Email, Email)
            Return True
        Catch ex As Exception
            LogError("Error in SendEmail: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs no credentials. The user found by case-insensitive username is passed straight on, and
    ''' it is Nothing when no username matches.
    ''' </summary>
    Public Function SendUserAuthToken(Username As String) As SendUserAuthTokenResultInfo Implements ICoreService.SendUserAuthToken
        Try
            Using uow As New UnitOfWork(DataLayer)
                Return AuthenticationTokenModule.SendUserAuthToken(uow.FindObject(Of User)(New BinaryOperator(New FunctionOperator(FunctionOperatorType.Lower, User.Fields.Username), New OperandValue(Username.ToLower), BinaryOperatorType.Equal)))
            End Using
        Catch ex As Exception
            Throw ServerError("SendUserAuthToken", ex)
        End Try
    End Function

    ''' <summary>
    ''' Leaves the caller with exactly one awaiting-lock activity on the object, whose note is
    ''' Reason. One is created if none exists; otherwise the first is updated and any extras are
    ''' removed and deleted. The full list of awaiting users is returned. Objects that are missing,
    ''' not IActivitiesObject, or without a link field leave the result empty and commit nothing.
    ''' </summary>
    Public Function SetAwaitingUser(DataTypeName As String, ID As Integer, Reason As String) As AwaitingUsersResult Implements ICoreService.SetAwaitingUser
        DemandBmsUser()
        Dim result As New AwaitingUsersResult
        Try
            Using session As ExpandSession = CreateCurrentUserSession()
                Dim theType As Type = GetType(BaseObject).Assembly.GetType(DataTypeName)
                Dim obj As BaseObject = TryCast(session.This.GetObjectByKey(session.This.GetClassInfo(theType), ID), BaseObject)
                Dim objLinkField As String = UserActivity.GetObjectLinkField(theType)?.PropertyName
                If obj IsNot Nothing AndAlso TypeOf obj Is IActivitiesObject AndAlso objLinkField IsNot Nothing Then
                    Dim currentIdentity As ExpandLoginIdentity = GetIdentity()
                    Dim activitiesObject As IActivitiesObject = obj
                    ' Narrows the Activities collection to awaiting-lock entries before it is
                    ' read.
                    activitiesObject.Activities.Filter = UserActivity.Fields.ActivityType = UserActivity.ActivityTypeAwaitingLock.ToOperandValue
                    Dim activelyAwaiting = activitiesObject.Activities.Where(Function(a) a.ActivityType = UserActivity.ActivityTypeAwaitingLock).ToList
                    ' The null-conditional means an activity with no CreatedBy never counts as the
                    ' caller's.
                    Dim awaitingUsers = activelyAwaiting.Where(Function(a) a.CreatedBy?.ID = currentIdentity.UserId).ToList
                    If awaitingUsers.Count = 0 Then
                        Dim awaitingActivity As New UserActivity(session)
                        awaitingActivity.ActivityType = UserActivity.ActivityTypeAwaitingLock
                        awaitingActivity.ActivityNote = Reason
                        activelyAwaiting.Add(awaitingActivity)
                        activitiesObject.Activities.Add(awaitingActivity)
                    Else
                        awaitingUsers(0).ActivityNote = Reason
                    End If
                    ' For example, if the caller has three entries, the first keeps the new Reason
                    ' and entries 1 and 2 are removed from both lists and deleted.
                    If awaitingUsers.Count > 1 Then
                        For i As Integer = 1 To awaitingUsers.Count - 1
                            activelyAwaiting.Remove(awaitingUsers(i))
                            activitiesObject.Activities.Remove(awaitingUsers(i))
                            awaitingUsers(i).Delete()
                        Next
                    End If
                    ' The list is read again from the collection, so the result includes the
                    ' activity just added and leaves out the ones just deleted.
                    activelyAwaiting = activitiesObject.Activities.Where(Function(a) a.ActivityType = UserActivity.ActivityTypeAwaitingLock).ToList
                    For Each au In activelyAwaiting
                        result.Users.Add(au.ToAwaitingUserInfo)
                    Next
                    session.CommitChanges()
                End If
                Return result
            End Using
        Catch ex As Exception
            Throw ServerError("SetAwaitingUser", ex)
        End Try
    End Function

    ''' <summary>
    ''' Locking is refused only when another user holds a lock taken within the last five minutes. A
    ''' free lock, the caller's own lock, or a stale lock passes to the caller with a new timestamp,
    ''' and the caller's own awaiting entries are deleted. For example, if user 7 locked 3 minutes
    ''' ago, user 9 gets IsLocked with LockedByUserId 7; at 6 minutes, user 9 takes over. Unlocking
    ''' works only for the owner or on a free object.
    ''' </summary>
    Public Function SetObjectLock(DataTypeName As String, ID As Integer, LockObject As Boolean) As LockObjectResult Implements ICoreService.SetObjectLock
        DemandBmsUser()
        Try
            Using uow As New UnitOfWork(DataLayer)
                Dim theType As Type = GetType(BaseObject).Assembly.GetType(DataTypeName)
                Dim obj As BaseObject = TryCast(uow.GetObjectByKey(uow.GetClassInfo(theType), ID), BaseObject)
                Dim result As New LockObjectResult
                If obj IsNot Nothing Then
                    Dim currentIdentity As ExpandLoginIdentity = GetIdentity()
                    If LockObject Then
                        If obj.LockedBy IsNot Nothing AndAlso obj.LockedBy.ID <> currentIdentity.UserId AndAlso obj.LockedOn IsNot Nothing AndAlso Now.Subtract(obj.LockedOn.Value).TotalMinutes <= 5 Then
                            'do nothing -> already locked
                        Else
                            obj.LockedBy = uow.GetObjectByKey(Of User)(currentIdentity.UserId)
                            obj.LockedOn = Now
                            If TypeOf obj Is IActivitiesObject Then
                                Dim acts = DirectCast(obj, IActivitiesObject).Activities.Where(Function(a) a.CreatedBy.ID = currentIdentity.UserId AndAlso a.ActivityType = UserActivity.ActivityTypeAwaitingLock).ToList
                                For Each act In acts
                                    act.Delete()
                                Next
                            End If
                        End If
                    Else
                        If obj.LockedBy Is Nothing OrElse obj.LockedBy.ID = currentIdentity.UserId Then
                            obj.LockedBy = Nothing
                            obj.LockedOn = Nothing
                        Else
                            'do nothing. Only lock owner can release lock
                        End If
                    End If
                    ' The result shows the state after the change, whoever holds the lock.
                    ' LockedByUserId is 0 when the object is unlocked.
                    result.IsLocked = obj.LockedBy IsNot Nothing
                    result.LockedByUserId = If(obj.LockedBy?.ID, 0)
                    result.LockedOn = obj.LockedOn
                Else
                    ' A missing object is reported through these flags rather than thrown. The
                    ' commit below still runs, but there is nothing to save.
                    result.ErrorOccurred = True
                    result.ObjectNotFound = True
                End If
                uow.CommitChanges()
                Return result
            End Using
        Catch ex As Exception
            Throw ServerError("SetObjectLock", ex)
        End Try
    End Function

    ''' <summary>
    ''' Hands the table definitions directly to the datastore's UpdateSchema once the caller has
    ''' passed DemandBmsUser.
    ''' </summary>
    Public Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ParamArray tables() As DBTable) As UpdateSchemaResult Implements ICoreService.UpdateSchema
        DemandBmsUser()
        Try
            Return Site.Datastore.UpdateSchema(dontCreateIfFirstTableNotExist, tables)
        Catch ex As Exception
            Throw ServerError("UpdateSchema", ex)
        End Try
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call and never cleared.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub


    ''' <summary>
    ''' Calls Dispose(True) only; there is no finalizer, and GC.SuppressFinalize is not called.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
End Namespace
