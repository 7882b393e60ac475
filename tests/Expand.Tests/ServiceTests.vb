Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports Expand.Communication
Imports Expand.Communication.Services
Imports Expand.Data
Imports Expand.Data.Objects
Imports Expand.Extensions
Imports Newtonsoft.Json.Linq
Imports Dumbster = netDumbster.smtp
Imports Xunit

''' <summary>
''' BmsService's operations for a signed-in user (TestSite.AsUser) on a started site: locks,
''' awaiting users, data, the Telstra import, sale status notifications, announcements, licence
''' usage and the user info cache. AsUser is process-wide, so they run with the SiteStart tests.
''' </summary>
<Collection("SiteStart")>
Public Class ServiceTests

    Private Const Pw As String = "Secret#123"
    Private Shared ReadOnly SaleType As String = GetType(Sale).FullName

    ''' <summary>
    ''' Starts the site's server before returning, because the service reaches the database through
    ''' the running site. The caller disposes the site through its Using block.
    ''' </summary>
    Private Shared Function StartedSite() As TestSite
        Dim t As New TestSite
        t.Server.AutoStart()
        Return t
    End Function

    ''' <summary>
    ''' Builds objects in a new session, commits them, and returns the ID of the object the lambda
    ''' returns. The ID is read after CommitChanges, once the store has given the object its key.
    ''' Everything else the lambda creates in the same session (dealers, statuses, settings) is
    ''' committed with it, and only the integer outlives the disposed session.
    ''' </summary>
    Private Shared Function Create(Of T As BaseObject)(site As TestSite, make As Func(Of Session, T)) As Integer
        Using s = site.NewSession()
            Dim o = make(s)
            s.CommitChanges()
            Return o.ID
        End Using
    End Function

    ''' <summary>
    ''' Loads the object by key in its own session, applies the change and commits it. The service
    ''' under test therefore sees the change in the store rather than in a cached object.
    ''' </summary>
    Private Shared Sub Edit(Of T As BaseObject)(site As TestSite, id As Integer, change As Action(Of T))
        Using s = site.NewSession()
            change(s.GetObjectByKey(Of T)(id))
            s.CommitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Builds a raw select over the table that XPO maps User to, with the alias N0. The column
    ''' order sets the Values indexes the tests read: 0 is ID, 1 is Username and 2 is Fullname. The
    ''' session is only used to look up the mapping; the table object is used after the session is
    ''' disposed.
    ''' </summary>
    Private Shared Function UserSelect(t As TestSite) As SelectStatement
        Dim table As DBTable
        Using session = t.NewSession()
            table = session.GetClassInfo(GetType(User)).Table
        End Using
        Dim statement As New SelectStatement(table, "N0")
        For Each column In {"ID", "Username", "Fullname"}
            statement.Operands.Add(New QueryOperand(column, "N0"))
        Next
        Return statement
    End Function

    ''' <summary>
    ''' The lock belongs to whoever took it first. Another user's attempts to take or release it do
    ''' not fail; they answer with the current owner. Only the owner's release clears the lock.
    ''' </summary>
    <Fact>
    Public Sub LockIsTakenRefusedToAnotherUserAndReleasedByItsOwner()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw), bob = t.AddUser("bob", Pw)
            Dim saleId = Create(t, Function(s) New Sale(s))
            Using t.AsUser(ann, "ann")
                Dim taken = t.Bms.SetObjectLock(SaleType, saleId, True)
                Assert.True(taken.IsLocked)
                Assert.Equal(ann, taken.LockedByUserId)
            End Using
            Using t.AsUser(bob, "bob")
                ' Both calls report the first user as owner, so neither taking nor releasing by
                ' another user changes who holds the lock.
                Assert.Equal(ann, t.Bms.SetObjectLock(SaleType, saleId, True).LockedByUserId)
                Assert.Equal(ann, t.Bms.SetObjectLock(SaleType, saleId, False).LockedByUserId)
                Dim seen = t.Bms.IsObjectLocked(SaleType, saleId)
                Assert.True(seen.IsLocked)
                Assert.Equal(ann, seen.LockedByUserId)
                ' Only one sale exists, so its key plus 99 matches no sale and the answer reports
                ' ObjectNotFound instead of a lock state.
                Assert.True(t.Bms.SetObjectLock(SaleType, saleId + 99, True).ObjectNotFound)
            End Using
            Using t.AsUser(ann, "ann")
                Assert.False(t.Bms.SetObjectLock(SaleType, saleId, False).IsLocked)
            End Using
            Using t.AsUser(bob, "bob")
                Assert.False(t.Bms.IsObjectLocked(SaleType, saleId).IsLocked)
            End Using
        End Using
    End Sub

    ''' <summary>A lock older than five minutes is stale: IsObjectLocked drops it and another user may take it.</summary>
    <Fact>
    Public Sub StaleLockIsDroppedAndTakenOver()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw), bob = t.AddUser("bob", Pw)
            Dim saleId = Create(t, Function(s) New Sale(s))
            ' The lock is written straight onto the sale six minutes in the past, one minute
            ' beyond the five-minute limit, so no running service ever held it.
            Edit(Of Sale)(t, saleId, Sub(x) x.SetLock(ann, Date.Now.AddMinutes(-6)))
            Using t.AsUser(bob, "bob")
                ' The stale lock is dropped by this query, so the later SetObjectLock call is
                ' checked separately.
                Assert.False(t.Bms.IsObjectLocked(SaleType, saleId).IsLocked)
                ' The stale lock is written again because the previous call dropped it. This makes
                ' the next line take over a stale lock rather than a free one.
                Edit(Of Sale)(t, saleId, Sub(x) x.SetLock(ann, Date.Now.AddMinutes(-6)))
                Assert.Equal(bob, t.Bms.SetObjectLock(SaleType, saleId, True).LockedByUserId)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AwaitingUsersAreRecordedListedAndCleared()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw), bob = t.AddUser("bob", Pw)
            Dim saleId = Create(t, Function(s) New Sale(s))
            Using t.AsUser(ann, "ann")
                ' Each call records the caller's note and answers with the whole current list of
                ' awaiting users for that object.
                Assert.Equal({"first"}, t.Bms.SetAwaitingUser(SaleType, saleId, "first").Users.Select(Function(u) u.Note))
                ' A second call updates the user's own record.
                Assert.Equal({"again"}, t.Bms.SetAwaitingUser(SaleType, saleId, "again").Users.Select(Function(u) u.Note))
            End Using
            Using t.AsUser(bob, "bob")
                t.Bms.SetAwaitingUser(SaleType, saleId, "me too")
                Dim waiting = t.Bms.GetAwaitingUsers(SaleType, saleId).Users
                ' The order of the list is not part of the contract, so names are sorted before
                ' comparing.
                Assert.Equal({"ann", "bob"}, waiting.Select(Function(u) u.Username).OrderBy(Function(n) n))
                ' With False, only the caller's record is removed, and the remaining list comes
                ' back.
                Assert.Equal({"ann"}, t.Bms.ClearAwaitingUser(SaleType, saleId, False).Users.Select(Function(u) u.Username))
                t.Bms.SetAwaitingUser(SaleType, saleId, "back")
                ' After this, bob's second wait is gone, so only the first user's record remains
                ' at the next check.
                t.Bms.SetObjectLock(SaleType, saleId, True) ' taking the lock ends the wait
                Assert.Equal({"ann"}, t.Bms.GetAwaitingUsers(SaleType, saleId).Users.Select(Function(u) u.Username))
            End Using
            Using t.AsUser(ann, "ann")
                ' The first user's record, the last one left, is removed, so both the answer and a
                ' fresh lookup are empty.
                Assert.Empty(t.Bms.ClearAwaitingUser(SaleType, saleId, True).Users)
                Assert.Empty(t.Bms.GetAwaitingUsers(SaleType, saleId).Users)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Five users (the first plus four more) are read back through repeated calls. Each call asks
    ''' for the next page by raising Skip.
    ''' </summary>
    <Fact>
    Public Sub SelectDataV3PagesThroughTheSiteStore()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw)
            For i = 1 To 4
                t.AddUser("user" & i, Pw)
            Next
            ' PageAmount is a process-wide static. It is saved and restored in the Finally block
            ' so other tests keep the normal page size.
            Dim saved = ExpandSelectStatementV3.PageAmount
            ' With pages of two, the five users arrive as pages of 2, 2 and 1 rows. Skip goes 0,
            ' 2, 4, and HasMorePages ends the loop after the short last page.
            ExpandSelectStatementV3.PageAmount = 2
            Try
                Using t.AsUser(ann, "ann")
                    Dim statement As New ExpandSelectStatementV3(UserSelect(t), 0)
                    Dim names As New List(Of String)
                    Do
                        ' A second statement (index 1) goes with every call. ProcessedUpUntil of 1
                        ' shows both were answered, though only ResultSet(0) is read.
                        Dim answer = t.Bms.SelectDataV3(statement, New ExpandSelectStatementV3(UserSelect(t), 1))
                        Assert.Equal(1, answer.ProcessedUpUntil)
                        Dim page = answer.ResultSet(0)
                        ' Values(1) is Username, following the column order set in UserSelect.
                        names.AddRange(page.Rows.Select(Function(r) CStr(r.Values(1))))
                        If Not answer.HasMorePages(statement, page) Then Exit Do
                        statement.Skip += page.Rows.Length
                    Loop While names.Count < 10
                    Assert.Equal({"ann", "user1", "user2", "user3", "user4"}, names)
                End Using
            Finally
                ExpandSelectStatementV3.PageAmount = saved
            End Try
        End Using
    End Sub

    ''' <summary>SelectDataV3 stops once 50,000 values are selected; ProcessedUpUntil says how far it answered.</summary>
    <Fact>
    Public Sub SelectDataV3StopsAfterFiftyThousandValues()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw)
            Using t.AsUser(ann, "ann")
                t.Bms.ExecuteNonQuery("CREATE TABLE tblWide (ID INTEGER PRIMARY KEY, Name TEXT)")
                ' The recursive query inserts 25,001 rows, with IDs 1 to 25,001 and the name 'x',
                ' through the service's command channel.
                t.Bms.ExecuteNonQuery("WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 25001) INSERT INTO tblWide SELECT i, 'x' FROM n")
                ' No XPO class maps this table, so its DBTable and primary key are described by
                ' hand.
                Dim wide As New SelectStatement(New DBTable("tblWide") With {.PrimaryKey = New DBPrimaryKey("ID")}, "N0")
                wide.Operands.Add(New QueryOperand("ID", "N0"))
                wide.Operands.Add(New QueryOperand("Name", "N0"))
                ' Each row carries two values, so 25,001 rows give 50,002 values, which is past
                ' the 50,000 limit. The service answers the first statement in full and stops
                ' before the second. As a result, ProcessedUpUntil is 0 and only one result set
                ' comes back.
                Dim answer = t.Bms.SelectDataV3(New ExpandSelectStatementV3(wide, 0), New ExpandSelectStatementV3(UserSelect(t), 1))
                Assert.Equal(0, answer.ProcessedUpUntil)
                Assert.Equal(25001, answer.ResultSet.Single().Rows.Length)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ModifyDataLegacyInsertReturnsTheNewKey()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw)
            ' IdentityColumn and IdentityColumnType mark ID as the store-generated key. The single
            ' entry in the returned Identities is the new row's ID, which is read back through XPO
            ' to check the stored username.
            Dim insert As New InsertStatement(UserSelect(t).Table, "N0") With {
                .IdentityColumn = "ID", .IdentityColumnType = DBColumnType.Int32, .IdentityParameter = New ParameterValue(1)}
            insert.Operands.Add(New QueryOperand("Username", "N0"))
            insert.Parameters.Add(New OperandValue("zoe"))
            Using t.AsUser(ann, "ann")
                Dim newId = CInt(t.Bms.ModifyDataLegacy(insert).Identities.Single().Value)
                Using session = t.NewSession()
                    Assert.Equal("zoe", session.GetObjectByKey(Of User)(newId).Username)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>The byte[] path: compressed statements in, compressed results out.</summary>
    <Fact>
    Public Sub CompressedModifyAndSelectGoThroughTheService()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw)
            ' The condition limits the update to the first user's row by ID.
            Dim update As New UpdateStatement(UserSelect(t).Table, "N0") With {
                .Condition = New BinaryOperator(New QueryOperand("ID", "N0"), New OperandValue(ann), BinaryOperatorType.Equal)}
            update.Operands.Add(New QueryOperand("Fullname", "N0"))
            update.Parameters.Add(New OperandValue("Ann Renamed"))
            Using t.AsUser(ann, "ann")
                ' The statements travel as CompressedSerialiser bytes. The select's answer comes
                ' back as bytes too and is decompressed as SelectedData.
                t.Bms.ModifyData(True, CompressedSerialiser.Compress(New List(Of ModificationStatement) From {update}))
                Dim bytes = t.Bms.SelectData(True, CompressedSerialiser.Compress(New List(Of SelectStatement) From {UserSelect(t)}))
                Dim row = CompressedSerialiser.Decompress(Of SelectedData)(bytes).ResultSet(0).Rows.Single()
                ' Values(2) is Fullname in the UserSelect column order. Single holds because this
                ' site has only one user.
                Assert.Equal("Ann Renamed", row.Values(2))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SchemaAndCommandChannelWorkOnTheSiteStore()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw)
            Dim widgets As New DBTable("tblWidget") With {.PrimaryKey = New DBPrimaryKey("ID")}
            ' ID is an identity column, so the insert below supplies only Name, and the store
            ' numbers the two rows.
            widgets.Columns.Add(New DBColumn("ID", True, Nothing, 0, DBColumnType.Int32) With {.IsIdentity = True})
            widgets.Columns.Add(New DBColumn("Name", False, Nothing, 100, DBColumnType.String))
            Using t.AsUser(ann, "ann")
                ' The site store reports DatabaseAndSchema, which is why UpdateSchema is allowed
                ' to create the table.
                Assert.Equal(AutoCreateOption.DatabaseAndSchema, t.Bms.GetAutoCreateOption())
                ' With True, the first call reports that the table was missing. With False, the
                ' second reports SchemaExists, which shows the first call created it.
                Assert.Equal(UpdateSchemaResult.FirstTableNotExists, t.Bms.UpdateSchema(True, widgets))
                Assert.Equal(UpdateSchemaResult.SchemaExists, t.Bms.UpdateSchema(False, widgets))
                ' ExecuteNonQuery answers with the number of rows affected, here the two inserted
                ' values.
                Assert.Equal(2, t.Bms.ExecuteNonQuery("INSERT INTO tblWidget (Name) VALUES ('a'), ('b')"))
                ' Convert.ToInt64 makes the comparison hold whatever integer type the scalar comes
                ' back as.
                Assert.Equal(2L, Convert.ToInt64(t.Bms.ExecuteScalar("SELECT COUNT(*) FROM tblWidget")))
                Dim rows = t.Bms.ExecuteQuery("SELECT Name FROM tblWidget ORDER BY Name").ResultSet(0).Rows
                Assert.Equal({"a", "b"}, rows.Select(Function(r) CStr(r.Values(0))))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TelstraInvoiceImportNotesTheSaleAndUnlocksTheInvoice()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw)
            Dim saleId = Create(t, Function(s) New Sale(s))
            Dim invoiceId = Create(t, Function(s) New SupplierCommissionInvoice(s))
            ' The invoice's attachment names the file inv-1.csv. The import locates the file
            ' through this record and the folder built below.
            Edit(Of SupplierCommissionInvoice)(t, invoiceId, Sub(i) i.InvoiceAttachment = New Attachment(i.Session) With {
                .LinkType = AttachmentType.SupplierCommissionInvoice, .LinkID = invoiceId, .FileLocation = "inv-1.csv", .Name = "inv 1", .FileExtension = ".csv"})
            ' The file must sit under the site's DataStoragePath, in attachments, then the
            ' attachment type's number, then the invoice ID.
            Dim folder = Path.Combine(t.Site.GetSetting().DataStoragePath, "attachments", CInt(AttachmentType.SupplierCommissionInvoice).ToString, invoiceId.ToString)
            Directory.CreateDirectory(folder)
            ' After the header, the first row names the created sale and the second names sale
            ' 999, which does not exist. Only the matching sale is expected to receive a note.
            File.WriteAllLines(Path.Combine(folder, "inv-1.csv"), {"sale id,amount,description", $"{saleId},12.50,March commission", "999,1.00,nobody"})

            Using t.AsUser(ann, "ann")
                ' The call returns before the import finishes, so the outcome is polled below.
                t.Bms.ProcessTelstraInvoiceImport(invoiceId)
            End Using

            ' Each poll opens a fresh session so it reads the committed state, not a cached
            ' invoice.
            Assert.True(TestSite.WaitFor(Function()
                Using s = t.NewSession()
                    Return s.GetObjectByKey(Of SupplierCommissionInvoice)(invoiceId).ImportSucceeded
                End Using
            End Function))
            Using s = t.NewSession()
                Dim invoice = s.GetObjectByKey(Of SupplierCommissionInvoice)(invoiceId)
                ' Once the import succeeds, the invoice no longer shows the import in progress and
                ' holds no lock.
                Assert.False(invoice.ImportInProgress)
                Assert.Null(invoice.LockedBy)
                Dim note = s.GetObjectByKey(Of Sale)(saleId).Notes.Single()
                ' The note text starts with a prefix carrying the file name and ends with the
                ' row's description column.
                Assert.StartsWith("Telstra invoice inv-1.csv:", note.Notes)
                Assert.EndsWith("March commission", note.Notes)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A status notification reaches the dealer users its flags name and the account manager,
    ''' with a reminder note for each, and one mail to them from the current user. A sale that
    ''' cannot be processed (no sale with that id) is reported as a fault.
    ''' </summary>
    <Fact>
    Public Sub SaleStatusChangeRemindsAndMailsTheNotifiedUsers()
        ' The SMTP server listens on loopback at the site's SmtpPort and is disposed with the
        ' site.
        Using t = StartedSite(), smtp = Dumbster.Configuration.Configure().WithAddress(IPAddress.Loopback).WithPort(t.SmtpPort).Build()
            Dim ann = t.AddUser("ann", Pw, email:="ann@example.com")
            Dim principal = t.AddUser("pat", Pw, email:="pat@example.com")
            Dim coordinator = t.AddUser("cora", Pw, email:="cora@example.com")
            Dim manager = t.AddUser("max", Pw, email:="max@example.com")
            Dim partnerAccounts = t.AddUser("paula", Pw, email:="paula@example.com")
            ' The whole graph is built in one session and committed by Create. It includes a
            ' support dealer holding the manager and an accounts officer, and a dealer with that
            ' manager as account manager, a principal and a sales coordinator. It also includes
            ' the Won status, its notification and the sale.
            Dim saleId = Create(t, Function(s)
                Dim u As Func(Of Integer, User) = Function(id) s.GetObjectByKey(Of User)(id)
                Dim support As New Dealer(s) With {.TradingName = "Support"}
                u(manager).Dealer = support
                u(partnerAccounts).Dealer = support
                u(partnerAccounts).IsAccountsOfficer = True
                Dim acme As New Dealer(s) With {.TradingName = "Acme", .AccountManager = u(manager)}
                u(principal).Dealer = acme
                u(principal).IsDealerPrincipal = True
                u(coordinator).Dealer = acme
                u(coordinator).IsSalesCoordinator = True
                Dim won As New SaleStatus(s) With {.Title = "Won"}
                ' Only ToDealerPrincipal and ToPartnerSupportManager are set, so the coordinator
                ' and the accounts officer are expected to get nothing. The placeholders fill from
                ' the sale, giving text like "Sale 1 of Acme is Won".
                Dim notification As New SaleStatusNotification(s) With {.SaleStatus = won, .ToDealerPrincipal = True,
                    .ToPartnerSupportManager = True, .SetReminder = True, .ReminderDays = 3, .Message = "Sale {SaleId} of {Dealer} is {Status}"}
                Return New Sale(s) With {.Dealer = acme, .Status = won}
            End Function)

            Using t.AsUser(ann, "ann")
                t.Bms.ProcessSaleStatusChange(saleId, 0)
                ' A sale key that matches nothing makes the service throw a FaultException instead
                ' of returning quietly.
                Assert.Throws(Of FaultException)(Sub() t.Bms.ProcessSaleStatusChange(saleId + 99, 0)) ' no such sale
            End Using

            Using s = t.NewSession()
                Dim notes = s.GetObjectByKey(Of Sale)(saleId).Notes
                ' One reminder note goes to each notified user: the principal and the account
                ' manager. The IDs are sorted before comparing.
                Assert.Equal({principal, manager}, notes.Select(Function(n) n.ReminderFor.ID).OrderBy(Function(i) i))
                Assert.All(notes, Sub(n)
                    Assert.Equal($"Sale {saleId} of Acme is Won", n.Notes)
                    ' ReminderDue is today plus ReminderDays (3), compared by date only so the
                    ' time of day does not matter.
                    Assert.Equal(Now.AddDays(3).Date, n.ReminderDue.Value.Date)
                End Sub)
            End Using
            ' The mail is sent after the call returns, so the test waits for the SMTP server to
            ' receive it.
            Assert.True(TestSite.WaitFor(Function() smtp.ReceivedEmailCount > 0))
            ' The raw message data is parsed with MimeKit to read its headers.
            Dim mail = MimeKit.MimeMessage.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes(smtp.ReceivedEmail.Single().Data)))
            ' Both recipients are on one message's To list, and the sender is the signed-in user.
            Assert.Equal({"max@example.com", "pat@example.com"}, mail.To.Mailboxes.Select(Function(a) a.Address).OrderBy(Function(a) a))
            Assert.Equal("ann@example.com", mail.From.Mailboxes.Single().Address)
            Assert.Equal($"Sale {saleId} status changed to Won", mail.Subject)
        End Using
    End Sub

    ''' <summary>
    ''' The announcement goes (Bcc) to active users of active dealers in its visibility, narrowed by
    ''' its filter (user, dealer, group, category, manufacturer); users who ignore announcements get
    ''' the important ones only. A second broadcast is refused. (The message carries the PDF, which
    ''' netDumbster drops under Mono: the queued row is checked.)
    ''' </summary>
    <Theory>
    <InlineData("", False, "ann,eve")>
    <InlineData("", True, "ann,carl,eve")>
    <InlineData("U:eve", False, "eve")>
    <InlineData("D:acme", True, "ann,carl")>
    <InlineData("DG:group", False, "ann")>
    <InlineData("DC:category", False, "eve")>
    <InlineData("DV:maker", False, "ann")>
    Public Sub AnnouncementIsBroadcastToTheUsersItTargets(filter As String, important As Boolean, expected As String)
        ' In the default case, only ann and eve qualify. bob is not a sales person, carl ignores
        ' non-important announcements, dan is inactive, and fay's dealer status is not active.
        ' Marking the announcement important adds carl. Each filter then narrows the list to its
        ' user, dealer, group, category or manufacturer.
        Using t = StartedSite()
            Dim names = {"ann", "bob", "carl", "dan", "eve", "fay"}
            ' The map starts with user IDs by name and later gains the acme, group, category and
            ' maker IDs. This lets a filter such as "D:acme" be turned into a key.
            Dim refs = names.ToDictionary(Function(n) n, Function(n) t.AddUser(n, Pw, email:=n & "@example.com"))
            Dim announcementId = Create(t, Function(s)
                Dim u = names.ToDictionary(Function(n) n, Function(n) s.GetObjectByKey(Of User)(refs(n)))
                Dim active As New DealerStatus(s) With {.IsActive = True}
                ' eve's dealer differs from acme only in holding a category. The group membership
                ' and the manufacturer link are given to acme alone.
                Dim acme As New Dealer(s) With {.Status = active}, beta As New Dealer(s) With {.Status = active, .Category = New DealerCategory(s)}
                Dim membership As New DealerGroupMembership(s) With {.Dealer = acme, .DealerGroup = New DealerGroup(s)}
                Dim vendor As New DealerVendor(s) With {.Dealer = acme, .Manufacturer = New Manufacturer(s)}
                For Each user In u.Values
                    user.Dealer = acme : user.IsSalesPerson = True
                Next
                u("bob").IsSalesPerson = False : u("bob").IsAccountsOfficer = True
                u("carl").IgnoreBroadcastAnnouncements = True
                u("dan").Inactive = True
                u("eve").Dealer = beta
                ' fay's dealer gets a status whose IsActive is not set, which keeps her out of
                ' every case.
                u("fay").Dealer = New Dealer(s) With {.Status = New DealerStatus(s)}
                ' This commit inside the lambda gives the dealer, group, category and manufacturer
                ' their IDs before they are read into the map. Create commits again for the
                ' setting and the announcement.
                s.CommitChanges()
                refs("acme") = acme.ID : refs("group") = membership.DealerGroup.ID
                refs("category") = beta.Category.ID : refs("maker") = vendor.Manufacturer.ID
                Dim setting As New Setting(s) With {.AnnouncementText = "Read this."}
                Return New Announcement(s) With {.Title = "News", .AnnouncedBy = u("ann"), .IsImportant = important,
                    .UserVisibility = AnnouncementUserVisibilityEnum.SalesPerson,
                    .FilterData = If(filter = "", "", filter.Split(":"c)(0) & ":" & refs(filter.Split(":"c)(1)))}
            End Function)
            Using t.AsUser(refs("ann"), "ann")
                Assert.Equal(BroadcastResultEnum.SubmittedToEmailQueue, t.Bms.BroadcastAnnouncementViaEmail(announcementId))
                ' Once an announcement is broadcast, it is marked as such, and any later attempt
                ' is refused.
                Assert.Equal(BroadcastResultEnum.AlreadyBroadcast, t.Bms.BroadcastAnnouncementViaEmail(announcementId))
            End Using
            Using s = t.NewSession()
                ' The queued EmailMessageItem row is read instead of the SMTP server. Single shows
                ' that all recipients share one message, addressed by Bcc.
                Dim mail = New XPCollection(Of EmailMessageItem)(s, Nothing).Single().GetEmailMessage()
                Assert.Equal(expected.Split(","c).Select(Function(n) n & "@example.com"), mail.Bcc.Select(Function(a) a.Address).OrderBy(Function(a) a))
                Assert.Equal("News", mail.Subject)
                Assert.Equal($"Announcement{announcementId}.pdf", mail.Attachments.Single().Name)
            End Using
        End Using
    End Sub

    ''' <summary>An announcement whose mail cannot be queued is reported as an error and can be sent again.</summary>
    <Fact>
    Public Sub AnnouncementThatCannotBeQueuedIsNotMarkedBroadcast()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw, email:="ann@example.com")
            Dim announcementId = Create(t, Function(s)
                Dim setting As New Setting(s) With {.AnnouncementText = "Read this."}
                Return New Announcement(s) With {.Title = "News", .AnnouncedBy = s.GetObjectByKey(Of User)(ann)}
            End Function)
            Using s = t.NewSession()
                ' The queue starts empty, so any later row would come from the broadcast.
                Assert.Empty(New XPCollection(Of EmailMessageItem)(s, Nothing))
            End Using
            Using t.AsUser(ann, "ann")
                ' The trigger makes every insert into the mail table fail. The broadcast therefore
                ' answers ErrorOccurred, and the announcement stays unmarked, which is why it is
                ' accepted once the trigger is dropped.
                t.Bms.ExecuteNonQuery("CREATE TRIGGER MailStoreDown BEFORE INSERT ON tblEmailMessageItem BEGIN SELECT RAISE(FAIL, 'mail store down'); END")
                Assert.Equal(BroadcastResultEnum.ErrorOccurred, t.Bms.BroadcastAnnouncementViaEmail(announcementId))
                t.Bms.ExecuteNonQuery("DROP TRIGGER MailStoreDown")
                Assert.Equal(BroadcastResultEnum.SubmittedToEmailQueue, t.Bms.BroadcastAnnouncementViaEmail(announcementId))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LicenseUsageCountsActiveUsersSignedInUsersAndActiveDealers()
        Using t = StartedSite()
            ' The third argument gives ann the hardware key used to sign in below.
            Dim ann = t.AddUser("ann", Pw, "HW-ANN")
            t.AddUser("bob", Pw)
            ' The third user is made inactive, which leaves two active users: ann and bob.
            Edit(Of User)(t, t.AddUser("old", Pw), Sub(u) u.Inactive = True)
            ' Of three dealers, two share a status with IsActive set and one has a status without
            ' it, so the dealer count expected is 2. The returned ID is not needed.
            Create(t, Function(s)
                Dim active As New DealerStatus(s) With {.IsActive = True}
                Dim closed As New Dealer(s) With {.Status = New DealerStatus(s)}
                Dim other As New Dealer(s) With {.Status = active}
                Return New Dealer(s) With {.Status = active}
            End Function)
            Using s = t.NewSession()
                ' ann signs in with her hardware key, making her the one connected user, while bob
                ' never signs in.
                AuthHelper.AuthenticateUser(s, "ann", Pw, "HW-ANN", 0)
            End Using
            Using t.AsUser(ann, "ann")
                Dim usage = t.Bms.GetUserLicenseUsage()
                Assert.Equal({2, 1}, {usage.ActiveUsers, usage.ConnectedUsers})
                Assert.Equal(2, t.Bms.GetDealerLicenseUsage())
            End Using
        End Using
    End Sub

    <ServiceContract>
    Public Interface IEcho
        <OperationContract>
        Function Echo(text As String) As String
    End Interface

    ''' <summary>
    ''' WCF requires single-instance mode when the host is given a ready service object, as
    ''' ServiceHostEx is here.
    ''' </summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
    Public Class EchoService
        Implements IEcho
        Public Function Echo(text As String) As String Implements IEcho.Echo
            Return text
        End Function
    End Class

    ''' <summary>A ServiceHostEx (as the status API and the site's WCF host are) has the shared error handler on each dispatcher once open.</summary>
    <Fact>
    Public Sub ServiceHostExPutsTheErrorHandlerOnItsDispatchers()
        Dim host As New ServiceHostEx(New EchoService)
        ' A new GUID in the pipe address keeps each run's endpoint from clashing with another
        ' host.
        host.AddServiceEndpoint(GetType(IEcho), BindingHelper.CreateNamedPipeBinding(Nothing), "net.pipe://localhost/expand-test-" & Guid.NewGuid.ToString("N"))
        ' Channel dispatchers exist only after Open, so the error handlers are checked after this
        ' call.
        host.Open()
        Try
            Assert.NotEmpty(host.ChannelDispatchers)
            Assert.All(host.ChannelDispatchers, Sub(d) Assert.Contains(CType(d, Dispatcher.ChannelDispatcher).ErrorHandlers, Function(h) TypeOf h Is ServiceErrorHandler))
        Finally
            ' Abort tears the host down without waiting for a graceful close, and it runs even
            ' when an assertion fails.
            host.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the Fullname property from the JSON text that the user-info calls return.
    ''' </summary>
    Private Shared Function Fullname(json As String) As String
        Return JObject.Parse(json)("Fullname").ToString
    End Function

    ''' <summary>GetMainUserInfo keeps a user's info until ResetMainUserInfo reloads it (also as the first call; the older CoreService too).</summary>
    <Fact>
    Public Sub MainUserInfoIsCachedUntilReset()
        Using t = StartedSite()
            Dim ann = t.AddUser("ann", Pw)
            Create(t, Function(s) New Setting(s))
            Using t.AsUser(ann, "ann")
                ' The first call goes through a CoreService built over the site's service. "ann
                ' Test" is the full name the added user starts with.
                Assert.Equal("ann Test", Fullname(New CoreService(t.Service).GetMainUserInfo(ann)))
                Assert.Equal("ann Test", Fullname(t.Bms.ResetMainUserInfo(ann)))
                Assert.Equal("ann Test", Fullname(t.Bms.GetMainUserInfo(ann)))
                ' The rename is committed straight to the store, bypassing the service.
                Edit(Of User)(t, ann, Sub(u) u.Fullname = "Ann Renamed")
                ' The cached info still shows the old name because nothing has reset it.
                Assert.Equal("ann Test", Fullname(t.Bms.GetMainUserInfo(ann)))
                ' ResetMainUserInfo reloads from the store and returns the new info, which later
                ' calls to GetMainUserInfo then return.
                Assert.Equal("Ann Renamed", Fullname(t.Bms.ResetMainUserInfo(ann)))
                Assert.Equal("Ann Renamed", Fullname(t.Bms.GetMainUserInfo(ann)))
            End Using
        End Using
    End Sub

End Class
