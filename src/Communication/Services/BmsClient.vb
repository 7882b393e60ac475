' Acts as the client side of a WCF service contract, IBmsService, and also as an XPO data store.
' Most public operations lease a channel from the pool inherited from RemoteObjectBase, forward
' their arguments and return the server's answer. On any exception they pass the error and a retry
' counter to HandleOperationException, then call themselves again with the counter raised by one,
' so any limit on attempts lies in that handler. SelectData, ModifyData and UpdateSchema carry
' session traffic to the server; a per-client select cache answers repeated reads, and each write
' clears the tables it touches. File transfers run as begin, chunk and end calls linked by a Guid
' key or token. UpdateSale copies part and revenue data from the server into a sale, and OnReady
' resolves the user id and session once the base object is ready.
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Helpers
Imports DevExpress.Xpo.Metadata
Imports Expand.Core
Imports Expand.Core.Setting
Imports Expand.Data
Imports Expand.Data.Objects
Imports Expand.Pritetro
Imports Expand.Security
Imports System.ServiceModel.Description
Imports System.IdentityModel.Selectors
Imports System.ServiceModel.Security
Imports Expand.Extensions

Namespace Communication.Services


Public Class BmsClient
    Inherits RemoteObjectBase(Of IBmsService)
    Implements IBmsClient

    ''' <summary>
    ''' Created on first access through CacheManager and disposed in OnDisposing. SelectDataV2 and
    ''' SelectDataV3 fill it with complete results looked up by SelectStatement, and ModifyData
    ''' clears it table by table before each write batch.
    ''' </summary>
    Private fCacheManager As CacheSelectStatementManager
    ''' <summary>
    ''' Set during the second pass of OnReady from the server's GetCurrentSessionGuid, once the
    ''' credentials carry a user id.
    ''' </summary>
    Private fCurrentSessionGuid As Guid
    ''' <summary>
    ''' Filled by OnReady from the server when the credentials arrive without a user id.
    ''' CreateSession, ToString and the superuser check in UpdateSchema all read it through
    ''' CurrentUserID, so before OnReady it is 0.
    ''' </summary>
    Private fCurrentUserID As Integer
    ''' <summary>
    ''' Built on first access of the DataLayer property and released in OnDisposing. Every session
    ''' from the parameterless CreateSession shares this one layer.
    ''' </summary>
    Private fDataLayer As ThreadSafeDataLayer
    Private fDict As XPDictionary
    ''' <summary>
    ''' Cache for ServerVersion. It stays Nothing until the first successful call, and after that
    ''' the server is never asked again for the life of this client.
    ''' </summary>
    Private fServerVersion As Version
    Private fSetting As Expand.Data.Objects.Setting
    Private IsDisposing As Boolean = False

    ''' <summary>
    ''' Hands only the site setting to the base. Unlike the credential overload below, it leaves
    ''' EmailModule's mailer hook as it was.
    ''' </summary>
    Public Sub New(ByVal RemoteHostSetting As IRemoteSiteSetting)
        MyBase.New(RemoteHostSetting)

    End Sub

    Public Sub New(ByVal RemoteHostSetting As IRemoteSiteSetting, ByVal Username As String, ByVal Password As String, Optional ByVal HardwareKey As String = Nothing)
        MyBase.New(RemoteHostSetting, Username, Password, HardwareKey)
        ' Registers this instance with EmailModule, so code that asks that module for a mailer
        ' gets this client. Its SendEmail then forwards the message to the server. The lambda
        ' captures Me, so the hook keeps pointing at this client until something else replaces it.
        EmailModule.OnGetMailer = Function() Me
    End Sub

    ''' <summary>
    ''' The lease-call-retry shape here repeats through the file. The retry call sits inside the
    ''' Catch, which is inside the Using, so the failed lease is still held while the next attempt
    ''' leases another channel, and it is only released when the retry returns.
    ''' </summary>
    Public Function DealerExists(Database As String, Optional ByVal RetryCount As Integer = 0) As Boolean Implements IBmsClientPritetro.DealerExists
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.Exists(Database)
            Catch ex As Exception
                ' If HandleOperationException returns instead of rethrowing, the same request goes
                ' out again with RetryCount + 1. The counter is the only state that carries over
                ' between attempts.
                HandleOperationException(ex, RetryCount)
                Return DealerExists(Database, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Each call is a fresh round trip; the lookups the server returns are not kept on the client.
    ''' </summary>
    Public Function GetLookups(Database As String, Optional RetryCount As Integer = 0) As Pritetro.PRITETROLookups Implements IBmsClientPritetro.GetLookups
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.GetLookups(Database)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetLookups(Database, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The whole Vendors array is sent in one call, and a retry resends the same array object.
    ''' </summary>
    Public Function SetDealerVendors(Database As String, Vendors() As Integer, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientPritetro.SetDealerVendors
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.SetVendor(Database, Vendors)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return SetDealerVendors(Database, Vendors, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The integer the server returns is passed back unchanged to the caller.
    ''' </summary>
    Public Function UpdateClient(Database As String, TbsClient As Pritetro.Client, Optional RetryCount As Integer = 0) As Integer Implements IBmsClientPritetro.UpdateClient
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.UpdateClient(Database, TbsClient)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return UpdateClient(Database, TbsClient, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Works on a copy of the sale inside a nested unit of work, so every change made here reaches
    ''' the sale's own session only at the CommitChanges near the end. If an exception escapes
    ''' before that point, the parent session keeps its earlier state. Server data comes through
    ''' GetSiteParts and GetSaleData, which carry their own retry counters.
    ''' </summary>
    Public Sub UpdateSale(Sale As Sale, Optional RetryCount As Integer = 0) Implements IBmsClientPritetro.UpdateSale
        ' BeginNestedUnitOfWork makes a child of the sale's session. Objects have to be fetched
        ' into it with GetNestedObject before they are edited, and the next line does that.
        Dim Session = Sale.Session.BeginNestedUnitOfWork
        Dim AttachedSale = Session.GetNestedObject(Of Sale)(Sale)
        ' Without a client link and a nonzero site, nothing is read, changed or committed, and the
        ' method simply returns.
        If AttachedSale.PRITETROClientLink IsNot Nothing AndAlso AttachedSale.PRITETROSite <> 0 Then
            ' Only the first Setting row is used. Its TBSVendor is the key of the vendor whose
            ' materials get rebuilt, and its TBSAllowImportPartsPrices decides whether new parts
            ' take the server's prices.
            Dim Setting = AttachedSale.ISession.Query(Of Expand.Data.Objects.Setting).FirstOrDefault
            ' GetObjectByKey gives Nothing when no vendor has that key. In that case the material
            ' rebuild below is skipped, but the sale data step still runs.
            Dim Vendor = AttachedSale.Session.GetObjectByKey(Of Vendor)(Setting.TBSVendor)
            If Vendor IsNot Nothing Then
                'delete material parts and recreate
                AttachedSale.Materials.Filter = New BinaryOperator(Material.Fields.Vendor.ID, New OperandValue(Vendor.ID), BinaryOperatorType.Equal)
                ' Walking from the last index down keeps the remaining indexes valid even when a
                ' deleted item drops out of the filtered collection.
                For index = AttachedSale.Materials.Count - 1 To 0 Step -1
                    ' A reference check on the vendor guards the delete on top of the filter.
                    If AttachedSale.Materials(index).Vendor Is Vendor Then
                        AttachedSale.Materials(index).Delete(False)
                    End If
                Next
                ' Removing the filter restores the full collection before the new materials are
                ' added.
                AttachedSale.Materials.Filter = Nothing
                ' The client link's tool FolderLocation is what gets sent as the database name,
                ' together with the sale's site number. The returned array is copied into a list
                ' before the loop.
                Dim parts = New List(Of Pritetro.PartInfo)(GetSiteParts(AttachedSale.PRITETROClientLink.Tool.FolderLocation, AttachedSale.PRITETROSite))
                For Each sitePart In parts
                    ' InTransaction lets the lookup see parts created earlier in this same loop
                    ' that are not yet committed. A part number listed twice on the site therefore
                    ' reuses one new Part instead of creating two.
                    Dim dbPart = AttachedSale.Session.FindObject(Of Part)(PersistentCriteriaEvaluationBehavior.InTransaction, New BinaryOperator(Part.Fields.Code, New OperandValue(sitePart.PartNum), BinaryOperatorType.Equal))
                    If dbPart Is Nothing Then
                        dbPart = New Part(AttachedSale.Session)
                        dbPart.Code = sitePart.PartNum
                        dbPart.Description = sitePart.Description
                        ' Prices are only copied onto parts created here. An existing Part keeps
                        ' its prices whatever this setting says.
                        If Setting.TBSAllowImportPartsPrices Then
                            dbPart.UnitCostPrice = sitePart.CostPrice
                            dbPart.UnitSellPrice = sitePart.SalePrice
                        End If
                        ' Saves into the nested unit of work only; nothing reaches the database
                        ' before the final commit and the parent's own commit.
                        dbPart.Save(False, False, False)
                    End If
                    ' One material is made for each site part line, carrying the server's
                    ' quantity. Two lines with the same part number give two materials that point
                    ' at the same Part.
                    Dim material = New Material(AttachedSale.Session) With {.Vendor = Vendor, .Part = dbPart} : material.Quantity = sitePart.Quantity
                    AttachedSale.Materials.Add(material)
                    material.Save(False, False, False)
                Next
            End If

            ' Uses the same database name and site as the parts call. A Nothing result skips all
            ' comment and commission work, but the commit below still runs.
            Dim SaleData = GetSaleData(AttachedSale.PRITETROClientLink.Tool.FolderLocation, AttachedSale.PRITETROSite)
            If SaleData IsNot Nothing Then
                ' A newline is added only between existing text and the new text, so an empty
                ' comments field gets the description with no leading blank line. Each run appends
                ' again, so calling UpdateSale twice leaves the description in the comments twice.
                If Not String.IsNullOrEmpty(AttachedSale.Comments) Then AttachedSale.Comments &= Environment.NewLine
                AttachedSale.Comments &= SaleData.GoodsDescription
                ' Any of these three products may be Nothing, and then its block is skipped. The
                ' three blocks share one shape, driven in turn by OEMRevenue, GrossProfit and
                ' InstallPrice.
                Dim OEMVendorServiceProduct = VendorProductHelper.GetPRITETROOemVendorServiceProduct(AttachedSale.Session)
                Dim SaleVendorServiceProduct = VendorProductHelper.GetPRITETROSaleVendorServiceProduct(AttachedSale.Session)
                Dim InstallVendorServiceProduct = VendorProductHelper.GetPRITETROInstallVendorServiceProduct(AttachedSale.Session)
                If OEMVendorServiceProduct IsNot Nothing Then
                    ' Finds an existing vendor service on this sale for the OEM product, including
                    ' one added earlier in this transaction. Only the first match FindObject
                    ' returns is handled.
                    Dim VendorService = AttachedSale.Session.FindObject(Of VendorService)(PersistentCriteriaEvaluationBehavior.InTransaction,
                    New GroupOperator(
                        New BinaryOperator(Material.Fields.Sale, New OperandValue(AttachedSale), BinaryOperatorType.Equal), New BinaryOperator(Expand.Data.Objects.VendorService.Fields.Product, New OperandValue(OEMVendorServiceProduct), BinaryOperatorType.Equal)))
                    ' A zero amount removes the service: commissions are updated with True first,
                    ' then the service is deleted. For example, OEMRevenue 0 with an existing
                    ' service leaves the sale with no OEM service once the changes are committed.
                    If SaleData.OEMRevenue = 0 Then
                        If VendorService IsNot Nothing Then
                            VendorService.UpdateCommissions(True)
                            VendorService.Delete(True, False)
                        End If
                    Else

                        ' For a nonzero amount, an existing service is reused; otherwise a manual
                        ' one is created and linked to the sale from both sides.
                        If VendorService Is Nothing Then
                            VendorService = New VendorService(AttachedSale.Session)
                            VendorService.IsManualCommission = True
                            VendorService.Product = OEMVendorServiceProduct
                            VendorService.Sale = AttachedSale
                            AttachedSale.VendorServices.Add(VendorService)
                        End If
                        Dim VendorServiceCommission As VendorServiceCommission = Nothing
                        ' Only the first commission on the service is created or reused. Any
                        ' further commissions are left as they are.
                        If VendorService.Commissions.Count = 0 Then
                            VendorServiceCommission = New VendorServiceCommission(AttachedSale.Session)
                            VendorServiceCommission.VendorService = VendorService
                            VendorServiceCommission.IsManualCommission = True
                            VendorService.Commissions.Add(VendorServiceCommission)
                        Else
                            VendorServiceCommission = VendorService.Commissions(0)
                        End If
                        VendorService.Quantity = 1
                        ' The dealer multiplier is looked up for this product at the service's
                        ' best submission date, with 0 passed as the last argument. The quantity
                        ' is always set to one just above.
                        VendorService.SaleCommissionMultiplier = AttachedSale.Dealer.GetMultiplier(VendorService.Product, VendorService.GetBestSubmissionDate, 0)
                        ' Both base commissions take the same server figure, with a vendor
                        ' multiplier of 1. For example, OEMRevenue 350 sets both bases to 350,
                        ' fully paid.
                        VendorServiceCommission.BaseSaleCommission = SaleData.OEMRevenue
                        VendorServiceCommission.BaseVendorCommission = SaleData.OEMRevenue
                        VendorServiceCommission.VendorCommissionMultiplier = 1
                        VendorServiceCommission.CommissionType = PaymentTypeEnum.FullyPaid
                        Dim SaleCommission As SaleCommission = Nothing
                        ' Makes sure one sale commission exists under the vendor service
                        ' commission. The first one is reused when several are present.
                        If VendorServiceCommission.SaleCommissions.Count = 0 Then
                            SaleCommission = New SaleCommission(AttachedSale.Session)
                            SaleCommission.IsManualCommission = True
                            SaleCommission.VendorServiceCommission = VendorServiceCommission
                            VendorServiceCommission.SaleCommissions.Add(SaleCommission)
                        Else
                            SaleCommission = VendorServiceCommission.SaleCommissions(0)
                        End If
                        ' Recomputes the commissions from the values set above, passing False,
                        ' where the delete path passes True.
                        VendorService.UpdateCommissions(False)
                    End If

                End If
                ' Same steps as the OEM block, driven by GrossProfit and the sale product.
                If SaleVendorServiceProduct IsNot Nothing Then
                    Dim VendorService = AttachedSale.Session.FindObject(Of VendorService)(PersistentCriteriaEvaluationBehavior.InTransaction, New GroupOperator(New BinaryOperator(Material.Fields.Sale, New OperandValue(AttachedSale), BinaryOperatorType.Equal), New BinaryOperator(Expand.Data.Objects.VendorService.Fields.Product, New OperandValue(SaleVendorServiceProduct), BinaryOperatorType.Equal)))
                    ' Only an exact zero removes the service. A negative GrossProfit is not zero,
                    ' so it creates or updates a service with a negative base.
                    If SaleData.GrossProfit = 0 Then
                        If VendorService IsNot Nothing Then
                            VendorService.UpdateCommissions(True)
                            VendorService.Delete(True, False)
                        End If
                    Else

                        If VendorService Is Nothing Then
                            VendorService = New VendorService(AttachedSale.Session)
                            VendorService.IsManualCommission = True
                            VendorService.Product = SaleVendorServiceProduct
                            VendorService.Sale = AttachedSale
                            AttachedSale.VendorServices.Add(VendorService)
                        End If
                        Dim VendorServiceCommission As VendorServiceCommission = Nothing
                        If VendorService.Commissions.Count = 0 Then
                            VendorServiceCommission = New VendorServiceCommission(AttachedSale.Session)
                            VendorServiceCommission.IsManualCommission = True
                            VendorServiceCommission.VendorService = VendorService
                            VendorService.Commissions.Add(VendorServiceCommission)
                        Else
                            VendorServiceCommission = VendorService.Commissions(0)
                        End If
                        VendorService.Quantity = 1
                        VendorService.SaleCommissionMultiplier = AttachedSale.Dealer.GetMultiplier(VendorService.Product, VendorService.GetBestSubmissionDate, 0)
                        VendorServiceCommission.BaseSaleCommission = SaleData.GrossProfit
                        VendorServiceCommission.BaseVendorCommission = SaleData.GrossProfit
                        VendorServiceCommission.VendorCommissionMultiplier = 1
                        VendorServiceCommission.CommissionType = PaymentTypeEnum.FullyPaid
                        Dim SaleCommission As SaleCommission = Nothing
                        If VendorServiceCommission.SaleCommissions.Count = 0 Then
                            SaleCommission = New SaleCommission(AttachedSale.Session)
                            SaleCommission.IsManualCommission = True
                            SaleCommission.VendorServiceCommission = VendorServiceCommission
                            VendorServiceCommission.SaleCommissions.Add(SaleCommission)
                        Else
                            SaleCommission = VendorServiceCommission.SaleCommissions(0)
                        End If
                    End If

                End If
                ' Same steps again, driven by InstallPrice and the install product.
                If InstallVendorServiceProduct IsNot Nothing Then
                    Dim VendorService = AttachedSale.Session.FindObject(Of VendorService)(PersistentCriteriaEvaluationBehavior.InTransaction, New GroupOperator(New BinaryOperator(Material.Fields.Sale, New OperandValue(AttachedSale), BinaryOperatorType.Equal), New BinaryOperator(Expand.Data.Objects.VendorService.Fields.Product, New OperandValue(InstallVendorServiceProduct), BinaryOperatorType.Equal)))
                    ' Only an exact zero removes the install service. Any other value, negative
                    ' included, creates or updates it.
                    If SaleData.InstallPrice = 0 Then
                        If VendorService IsNot Nothing Then
                            VendorService.UpdateCommissions(True)
                            VendorService.Delete(True, False)
                        End If
                    Else

                        If VendorService Is Nothing Then
                            VendorService = New VendorService(AttachedSale.Session)
                            VendorService.IsManualCommission = True
                            VendorService.Product = InstallVendorServiceProduct
                            VendorService.Sale = AttachedSale
                            AttachedSale.VendorServices.Add(VendorService)
                        End If
                        Dim VendorServiceCommission As VendorServiceCommission = Nothing
                        If VendorService.Commissions.Count = 0 Then
                            VendorServiceCommission = New VendorServiceCommission(AttachedSale.Session)
                            VendorServiceCommission.IsManualCommission = True
                            VendorServiceCommission.VendorService = VendorService
                            VendorService.Commissions.Add(VendorServiceCommission)
                        Else
                            VendorServiceCommission = VendorService.Commissions(0)
                        End If
                        VendorService.Quantity = 1
                        VendorService.SaleCommissionMultiplier = AttachedSale.Dealer.GetMultiplier(VendorService.Product, VendorService.GetBestSubmissionDate, 0)
                        VendorServiceCommission.BaseSaleCommission = SaleData.InstallPrice
                        VendorServiceCommission.BaseVendorCommission = SaleData.InstallPrice
                        VendorServiceCommission.VendorCommissionMultiplier = 1
                        VendorServiceCommission.CommissionType = PaymentTypeEnum.FullyPaid
                        Dim SaleCommission As SaleCommission = Nothing
                        If VendorServiceCommission.SaleCommissions.Count = 0 Then
                            SaleCommission = New SaleCommission(AttachedSale.Session)
                            SaleCommission.IsManualCommission = True
                            SaleCommission.VendorServiceCommission = VendorServiceCommission
                            VendorServiceCommission.SaleCommissions.Add(SaleCommission)
                        Else
                            SaleCommission = VendorServiceCommission.SaleCommissions(0)
                        End If
                    End If

                End If
            End If
            ' Commits the nested unit of work into the sale's original session. The caller still
            ' has to commit that session before the changes reach the data store.
            AttachedSale.Session.CommitChanges()
        End If

    End Sub

    ''' <summary>
    ''' May return Nothing; UpdateSale checks for that before using the result.
    ''' </summary>
    Public Function GetSaleData(Database As String, SiteID As Integer, Optional RetryCount As Integer = 0) As Pritetro.SaleInfo Implements IBmsClientPritetro.GetSaleData
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.GetSaleData(Database, SiteID)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetSaleData(Database, SiteID, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the server's array as it is; UpdateSale copies it into a list.
    ''' </summary>
    Public Function GetSiteParts(database As String, SiteID As Integer, Optional RetryCount As Integer = 0) As Pritetro.PartInfo() Implements IBmsClientPritetro.GetSiteParts
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.GetSiteParts(database, SiteID)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetSiteParts(database, SiteID, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The search text goes to the server unchanged.
    ''' </summary>
    Public Function GetClients(database As String, Search As String, Optional RetryCount As Integer = 0) As Pritetro.Client() Implements IBmsClientPritetro.GetClients
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.GetClients(database, Search)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetClients(database, Search, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the single client object the server gives for this id.
    ''' </summary>
    Public Function GetClient(database As String, ClientId As Integer, Optional RetryCount As Integer = 0) As Pritetro.Client Implements IBmsClientPritetro.GetClient
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.GetClient(database, ClientId)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetClient(database, ClientId, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the orders the server lists for the given client id.
    ''' </summary>
    Public Function GetOrders(database As String, ClientID As Integer, Optional RetryCount As Integer = 0) As Pritetro.Order() Implements IBmsClientPritetro.GetOrders
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.GetOrders(database, ClientID)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetOrders(database, ClientID, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the sites the server lists for the given order id.
    ''' </summary>
    Public Function GetSites(database As String, OrderID As Integer, Optional RetryCount As Integer = 0) As Pritetro.Site() Implements IBmsClientPritetro.GetSites
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return Channel.Item.GetSites(database, OrderID)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetSites(database, OrderID, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Starts an upload and returns the key. UploadFileChunk, UploadFileEnd and UploadFileCancel
    ''' must all be given this key, so it ties the whole sequence together.
    ''' </summary>
    Public Function UploadFileBegin(Optional RetryCount As Integer = 0) As Guid Implements IBmsClientIo.UploadFileBegin
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.UploadFileBegin()
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return UploadFileBegin(RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Only the relative path from GetRelativePath is sent, not the file info object itself.
    ''' </summary>
    Public Function GetFileInfo(remoteFileInfo As Expand.Core.IFileInfo, Optional RetryCount As Integer = 0) As FolderFileInfo Implements IBmsClientIo.GetFileInfo
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.GetFileInfo(remoteFileInfo.GetRelativePath)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetFileInfo(remoteFileInfo, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Uses the same relative path mapping as GetFileInfo.
    ''' </summary>
    Public Function FileExists(ByVal FileTransferInfo As Expand.Core.IFileInfo, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.FileExists
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.FileExists(FileTransferInfo.GetRelativePath)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return FileExists(FileTransferInfo, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Asks the server for the path that goes with this storage relative path and returns its
    ''' string unchanged.
    ''' </summary>
    Public Function GetFilePath(relativeStoragePath As String, Optional RetryCount As Integer = 0) As String Implements IBmsClientIo.GetFilePath
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.GetFilePath(relativeStoragePath)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetFilePath(relativeStoragePath, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Each chunk travels with its key and offset. A retry resends the same bytes with the same
    ''' offset.
    ''' </summary>
    Public Function UploadFileChunk(key As Guid, offset As Long, data() As Byte, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.UploadFileChunk
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.UploadFileChunk(key, offset, data)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return UploadFileChunk(key, offset, data, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Finishes the upload through the service's UploadFileEndV2. It sends the key, the target
    ''' relative path and the hash the caller computed for the local file, and returns the server's
    ''' result object unchanged.
    ''' </summary>
    Public Function UploadFileEnd(key As Guid, FileTransferInfo As Expand.Core.IFileInfo, localFileHash As String, Optional RetryCount As Integer = 0) As FileUploadEndResult Implements IBmsClientIo.UploadFileEnd
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.UploadFileEndV2(key, FileTransferInfo.GetRelativePath, localFileHash)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return UploadFileEnd(key, FileTransferInfo, localFileHash, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Has no return value, but a failure still goes through the same retry path as the other
    ''' calls.
    ''' </summary>
    Public Sub UploadFileCancel(key As Guid, Optional RetryCount As Integer = 0) Implements IBmsClientIo.UploadFileCancel
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                channel.Item.UploadFileCancel(key)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                UploadFileCancel(key, RetryCount + 1)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Takes a plain storage path string, while DownloadFileChunk takes an IFileInfo and sends its
    ''' relative path.
    ''' </summary>
    Public Function DownloadFileBegin(relativeStoragePath As String, Optional RetryCount As Integer = 0) As DownloadFileInfo Implements IBmsClientIo.DownloadFileBegin
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.DownloadFileBegin(relativeStoragePath)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return DownloadFileBegin(relativeStoragePath, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Offset and buffer size are passed through as given; the bytes returned are whatever the
    ''' server sends back.
    ''' </summary>
    Public Function DownloadFileChunk(remoteFileInfo As Expand.Core.IFileInfo, offset As Long, bufferSize As Integer, Optional RetryCount As Integer = 0) As Byte() Implements IBmsClientIo.DownloadFileChunk
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.DownloadFileChunk(remoteFileInfo.GetRelativePath, offset, bufferSize)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return DownloadFileChunk(remoteFileInfo, offset, bufferSize, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Closes the download by its Guid token rather than by a path.
    ''' </summary>
    Public Function DownloadFileEnd(downloadToken As Guid, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.DownloadFileEnd
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.DownloadFileEnd(downloadToken)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return DownloadFileEnd(downloadToken, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the server's Boolean answer unchanged.
    ''' </summary>
    Public Function DeleteFile(storageRelativePath As String, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.DeleteFile
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.DeleteFile(storageRelativePath)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return DeleteFile(storageRelativePath, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Both paths are storage relative and are sent in from, to order.
    ''' </summary>
    Public Function CopyFile(fromStorageRelativePath As String, toStorageRelativePath As String, Optional RetryCount As Integer = 0) As Boolean Implements IBmsClientIo.CopyFile
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.CopyFile(fromStorageRelativePath, toStorageRelativePath)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return CopyFile(fromStorageRelativePath, toStorageRelativePath, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the server's listing for the storage relative folder.
    ''' </summary>
    Public Function FileList(storageRelativePath As String, Optional RetryCount As Integer = 0) As FolderFileInfo() Implements IBmsClientIo.FileList
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.FileList(storageRelativePath)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return FileList(storageRelativePath, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function BroadcastAnnouncementViaEmail(AnnouncementId As Integer, Optional RetryCount As Integer = 0) As BroadcastResultEnum Implements IBmsClient.BroadcastAnnouncementViaEmail
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                xInfo
                Return channel.Item.BroadcastAnnouncementViaEmail(AnnouncementId)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return BroadcastAnnouncementViaEmail(AnnouncementId, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Has no Implements clause, so it can only be reached through a BmsClient reference. The sleep
    ''' value is passed to the server unchanged.
    ''' </summary>
    Public Function DoLongRunningThing(sleep As Integer, Optional RetryCount As Integer = 0) As String
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                xInfo
                Return channel.Item.DoLongRunningThing(sleep)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return DoLongRunningThing(sleep, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Sends the version number CommonModule reports for the BmsClient type and returns the
    ''' server's update info.
    ''' </summary>
    Public Function CheckVersion(Optional RetryCount As Integer = 0) As ClientUpdateInfo Implements IBmsClient.CheckVersion
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.CheckVersion(CommonModule.GetVersionNumber(Of BmsClient))
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return CheckVersion(RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The generic form maps T to its Type and always starts at retry 0.
    ''' </summary>
    Public Function ClearAwaitingUser(Of T As BaseObject)(ID As Integer, AllAwaitingUsers As Boolean) As AwaitingUsersResult Implements IBmsClient.ClearAwaitingUser
        Return ClearAwaitingUser(GetType(T), ID, AllAwaitingUsers, 0)
    End Function

    Public Function ClearAwaitingUser(DataType As Type, ID As Integer, AllAwaitingUsers As Boolean, Optional RetryCount As Integer = 0) As AwaitingUsersResult Implements IBmsClient.ClearAwaitingUser
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' The server receives Type.FullName, namespace included. A type moved to another
                ' namespace is therefore sent under a different name.
                Return channel.Item.ClearAwaitingUser(DataType.FullName, ID, AllAwaitingUsers)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return ClearAwaitingUser(DataType, ID, AllAwaitingUsers, RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Each call returns a new session on the one shared DataLayer, tied to the user id read at
    ''' call time.
    ''' </summary>
    Public Function CreateSession() As ExpandSession Implements IBmsClient.CreateSession
        Dim Session = New Data.ExpandSession(CurrentUserID, DataLayer)
        Session.DisposeOnDisconnect = True
        Return Session
    End Function

    ''' <summary>
    ''' Same as the overload above, but for an explicit user id over the same shared data layer.
    ''' </summary>
    Public Function CreateSession(UserId As Integer) As ExpandSession Implements IBmsClient.CreateSession
        Dim Session = New Data.ExpandSession(UserId, DataLayer)
        Session.DisposeOnDisconnect = True
        Return Session
    End Function

    Public Function [Do](command As String, args As Object) As Object Implements ICommandChannel.Do
        ' Entry point for XPO's command channel; it starts at retry 0.
        Return [Do](command, args, 0)
    End Function

    Public Function [Do](Command As String, args As Object, RetryCount As Integer) As Object
        Try
            xInfo("CommandChannel.Do")
            Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
                ' Only the command names of XPO's CommandChannelHelper SQL helpers are mapped
                ' here. In each case args must be the SQL text, which is converted with CStr.
                Select Case Command
                    Case "DevExpress.Xpo.Helpers.CommandChannelHelper.ExecuteNonQuerySQL"
                        Return channel.Item.ExecuteNonQuery(CStr(args))
                    Case "DevExpress.Xpo.Helpers.CommandChannelHelper.ExecuteQuerySQL"
                        Return channel.Item.ExecuteQuery(CStr(args))
                    Case "DevExpress.Xpo.Helpers.CommandChannelHelper.ExecuteScalarSQL"
                        Return channel.Item.ExecuteScalar(CStr(args))
                    Case "DevExpress.Xpo.Helpers.CommandChannelHelper.ExecuteStoredProcedure"
                        ' These NotSupportedExceptions are thrown inside the Try, so they reach
                        ' HandleOperationException in the same way as a channel error.
                        Throw New NotSupportedException("Executing stored procedures is not supported")
                    Case Else
                        Throw New NotSupportedException("Invalid CommandChannel operation")
                End Select
            End Using
        Catch ex As Exception
            ' The exception has already left the Using, so the lease is released before the retry
            ' leases its own channel.
            HandleOperationException(ex, RetryCount)
            Return [Do](Command, args, RetryCount + 1)
        End Try
    End Function

    ''' <summary>
    ''' The generic form maps T to its Type and always starts at retry 0.
    ''' </summary>
    Public Function GetAwaitingUsers(Of T As BaseObject)(ID As Integer) As AwaitingUsersResult Implements IBmsClient.GetAwaitingUsers
        Return GetAwaitingUsers(GetType(T), ID, 0)
    End Function

    Public Function GetAwaitingUsers(DataType As Type, ID As Integer, Optional RetryCount As Integer = 0) As AwaitingUsersResult Implements IBmsClient.GetAwaitingUsers
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' The type is sent as its FullName, the same way as for the other awaiting user
                ' calls.
                Return channel.Item.GetAwaitingUsers(DataType.FullName, ID)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetAwaitingUsers(DataType, ID, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function GetServerDate(Optional RetryCount As Integer = 0) As DateTime Implements IBmsClient.GetServerDate
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                xInfo
                ' Returns the server's current date rather than the local clock.
                Return channel.Item.GetCurrentDate
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetServerDate(RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function GetServerUtcOffset(Optional RetryCount As Integer = 0) As TimeSpan Implements IBmsClient.GetServerUtcOffset
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' Returns the server's own UTC offset.
                Return channel.Item.GetCurrentUtcOffset
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetServerUtcOffset(RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function IsObjectLocked(Of T As BaseObject)(ID As Integer, Optional RetryCount As Integer = 0) As LockObjectResult Implements IBmsClient.IsObjectLocked
        ' Unlike the generic awaiting user overloads, this one forwards the caller's RetryCount.
        Return IsObjectLocked(GetType(T), ID, RetryCount)
    End Function

    Public Function IsObjectLocked(DataType As Type, ID As Integer, Optional RetryCount As Integer = 0) As LockObjectResult Implements IBmsClient.IsObjectLocked
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                Return channel.Item.IsObjectLocked(DataType.FullName, ID)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return IsObjectLocked(DataType, ID, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function ModifyData(ParamArray dmlStatements() As ModificationStatement) As ModificationResult Implements IDataStore.ModifyData
        ' Entry point for IDataStore writes. It starts at batch offset 0 with a new
        ' ModificationResult, which gathers identities across all batches.
        Return ModifyData(dmlStatements, New ModificationResult, 0, 0)
    End Function

    Public Sub Ping(Optional RetryCount As Integer = 0) Implements IBmsClient.Ping
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' A plain round trip with no result; returning normally means the server answered.
                channel.Item.Ping()
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Ping(RetryCount + 1)
            End Try
        End Using
    End Sub

    Public Sub ProcessSaleStatusChange(saleId As Integer, saleStatusFrom As Integer, Optional RetryCount As Integer = 0) Implements IBmsClient.ProcessSaleStatusChange
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' The sale id and its previous status value are sent; nothing comes back.
                channel.Item.ProcessSaleStatusChange(saleId, saleStatusFrom)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                ProcessSaleStatusChange(saleId, saleStatusFrom, RetryCount + 1)
            End Try
        End Using
    End Sub

    Public Sub ProcessTelstraInvoiceImport(invoiceId As Integer, Optional RetryCount As Integer = 0) Implements IBmsClient.ProcessTelstraInvoiceImport
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' Only the invoice id is sent; nothing comes back.
                channel.Item.ProcessTelstraInvoiceImport(invoiceId)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                ProcessTelstraInvoiceImport(invoiceId, RetryCount + 1)
            End Try
        End Using
    End Sub

    Public Function RegisterClient(HardwareID As String, WindowsUsername As String, WindowsComputerName As String, IPAddress As String, Fullname As String, Comment As String, Username As String, Password As String, Optional RetryCount As Integer = 0) As RegisterClientResultEnum Implements IBmsClient.RegisterClient
        Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' All eight values are sent as given, and each retry resends them, password
                ' included.
                Return Channel.Item.RegisterClient(HardwareID, WindowsUsername, WindowsComputerName, IPAddress, Fullname, Comment, Username, Password)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return RegisterClient(HardwareID, WindowsUsername, WindowsComputerName, IPAddress, Fullname, Comment, Username, Password, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function ResetPassword(Username As String, Password As String, Token As String, Optional RetryCount As Integer = 0) As ResetPasswordResultInfo Implements IBmsClient.ResetPassword
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' The server's result object is returned unchanged.
                Return channel.Item.ResetPassword(Username, Password, Token)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return ResetPassword(Username, Password, Token, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function SelectData(ParamArray selects() As SelectStatement) As SelectedData Implements IDataStore.SelectData
        ' Every IDataStore read goes through SelectDataV3 starting at retry 0.
        Return SelectDataV3(selects, 0)

    End Function

    ''' <summary>
    ''' Paged read over SelectDataLegacy. Cache hits fill their slots first, and the rest are sent
    ''' together round after round until each one reports no more pages. A failure restarts the
    ''' whole method.
    ''' </summary>
    Public Function SelectDataV2(selects() As SelectStatement, RetryCount As Integer) As SelectedData
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' One result slot per select, in request order. The upper bound is Length - 1, so
                ' an empty request gives an empty array.
                Dim resultset = New SelectStatementResult(selects.Length - 1) {}
                Trace.WriteLineIf(ExpandModule.TraceSwitch.TraceInfo, Date.Now.ToString("HH:mm:ss") & " - Client SelectData")
                Dim expandStatements = New List(Of ExpandSelectStatement)()
                For Each stm As SelectStatement In selects
                    expandStatements.Add(New ExpandSelectStatement(stm, 0))
                Next
                ' statements holds the work still to fetch. expandStatements keeps the original
                ' order, so IndexOf on it maps a pending statement back to its result slot.
                Dim statements = New List(Of ExpandSelectStatement)(expandStatements)
                For index = 0 To expandStatements.Count - 1
                    Dim cachedResult = CacheManager.GetCacheResult(expandStatements(index).SelectStatement)
                    If cachedResult IsNot Nothing Then
                        resultset(index) = cachedResult
                        Trace.WriteLineIf(ExpandModule.TraceSwitch.TraceInfo, String.Format("{0} - SD, Found Cache {1}, skipping getting from server", Date.Now.ToString("HH:mm:ss.tt"), expandStatements(index).SelectStatement.Table.Name))
                        statements.Remove(expandStatements(index))
                    End If
                Next
                Trace.WriteLineIf(ExpandModule.TraceSwitch.TraceInfo, String.Format("{0} - SD, Total Statements to be returned by server {1} out of the {2} requested", Date.Now.ToString("HH:mm:ss.tt"), statements.Count, expandStatements.Count))
                If statements.Count > 0 Then
                    Do
                        Dim completed = New List(Of ExpandSelectStatement)()
                        ' The whole pending list is sent on every round.
                        Dim result = channel.Item.SelectDataLegacy(statements.ToArray())
                        For index = 0 To statements.Count - 1
                            ' Entries marked NotProcessed are left pending and go out unchanged in
                            ' the next round.
                            If Not result.ExpandResultSet(index).NotProcessed Then
                                Dim existing = resultset(expandStatements.IndexOf(statements(index)))
                                If existing Is Nothing Then
                                    resultset(expandStatements.IndexOf(statements(index))) = New SelectStatementResult(result.ExpandResultSet(index).Rows)
                                Else
                                    ' Later pages are joined to the rows already collected for
                                    ' that slot with Combine.
                                    resultset(expandStatements.IndexOf(statements(index))).Rows = existing.Rows.Combine(result.ExpandResultSet(index).Rows)
                                End If
                                If result.ExpandResultSet(index).HasMorePages Then
                                    ' The next page starts after the rows received so far. For
                                    ' example, Skip 0 with 500 rows returned gives Skip 500.
                                    statements(index).Skip = result.ExpandResultSet(index).Skip + result.ExpandResultSet(index).Rows.Count
                                Else
                                    completed.Add(statements(index))
                                    ' Only a fully paged result is cached, so the cache never
                                    ' holds part of a row set.
                                    CacheManager.SetCacheResult(statements(index).SelectStatement, resultset(expandStatements.IndexOf(statements(index))))
                                End If
                            End If
                        Next
                        ' Completed entries are removed after the loop, so indexes into statements
                        ' keep matching the server's result set during the round.
                        For Each completedStatement In completed
                            statements.Remove(completedStatement)
                        Next
                    Loop While statements.Count <> 0
                End If
                If selects.Length > 0 AndAlso ExpandModule.TraceSwitch.TraceInfo Then
                    Trace.WriteIf(ExpandModule.TraceSwitch.TraceInfo, "SD: ")
                    For i As Integer = 0 To selects.Length - 1
                        Trace.WriteIf(ExpandModule.TraceSwitch.TraceInfo, selects(i).Table.Name & "(" & resultset(i).Rows.Count & "), ")
                    Next
                    Trace.WriteLineIf(ExpandModule.TraceSwitch.TraceInfo, String.Empty)
                End If
                ' Empties both lists before the result is returned.
                statements.Clear()
                expandStatements.Clear()
                expandStatements = Nothing
                statements = Nothing
                Return New SelectedData(resultset)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return SelectDataV2(selects, RetryCount + 1)
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Current read path. It checks the cache per statement, sends only the misses, and pages them
    ''' in rounds until each completes, then builds SelectedData in the original order.
    ''' </summary>
    Public Function SelectDataV3(selects() As SelectStatement, RetryCount As Integer) As SelectedData
        xInfo("SD begin")
        Dim start = Date.Now
        Try
            ' Slots follow the request order, so result i always belongs to selects(i).
            Dim resultset = New SelectStatementResult(selects.Length - 1) {}
            Dim expandStatements = New List(Of ExpandSelectStatementV3)()
            For index = 0 To selects.Count - 1
                ' A cache hit is placed in its slot directly. Each miss is wrapped with its own
                ' index as ResultIndex, so later removals from the pending list never break the
                ' mapping to slots.
                Dim cachedResult = CacheManager.GetCacheResult(selects(index))
                If cachedResult IsNot Nothing Then
                    resultset(index) = cachedResult
                    xInfo($"SD FoundCache {selects(index).Table.Name}, skipping getting from server")
                Else
                    xInfo($"SD Need to load {selects(index).Table.Name} {selects(index).ToString.Replace(Environment.NewLine, " ")}")
                    expandStatements.Add(New ExpandSelectStatementV3(selects(index), index, 0))
                End If

            Next
            xInfo($"SD Total Statements To be returned by server {expandStatements.Count} out Of the {selects.Length} requested")
            If expandStatements.Count > 0 Then
                ' A channel is leased only when something has to be fetched, so a read fully
                ' answered from the cache makes no server call.
                Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
                    Do

                        Dim completed = New List(Of ExpandSelectStatementV3)()
                        Dim beforeCall = Date.Now
                        ' Every pending statement goes out in a single call each round.
                        Dim result = channel.Item.SelectDataV3(expandStatements.ToArray())
                        xInfo($"SD Data Returned from server {Date.Now.Subtract(beforeCall).TotalMilliseconds}ms", duration:=Date.Now.Subtract(beforeCall).TotalMilliseconds)
                        ' The server reports how far it got. Entries 0 through ProcessedUpUntil
                        ' are handled, and the rest stay pending in the same order for the next
                        ' round.
                        For index = 0 To result.ProcessedUpUntil
                            Dim statement = expandStatements(index)
                            ' The first page's result object becomes the slot's value; later pages
                            ' replace its Rows with the combined list.
                            If resultset(statement.ResultIndex) Is Nothing Then
                                resultset(statement.ResultIndex) = result.ResultSet(index)
                            Else
                                resultset(statement.ResultIndex).Rows = resultset(statement.ResultIndex).Rows.Combine(result.ResultSet(index).Rows)
                            End If
                            ' HasMorePages decides whether to continue. For example, a table
                            ' served as 1000, 1000 and 300 rows takes three rounds, with Skip
                            ' going 0, 1000, 2000, and is cached only after the third.
                            If result.HasMorePages(statement, result.ResultSet(index)) Then
                                expandStatements(index).Skip += result.ResultSet(index).Rows.Count
                            Else
                                completed.Add(expandStatements(index))
                                CacheManager.SetCacheResult(expandStatements(index).SelectStatement, resultset(statement.ResultIndex))
                            End If
                        Next
                        ' Completed entries are removed only after the loop, so index i keeps
                        ' matching result.ResultSet(i) throughout the round.
                        For Each completedStatement In completed
                            expandStatements.Remove(completedStatement)
                        Next
                        completed.Clear()
                        completed = Nothing
                    Loop While expandStatements.Count <> 0
                End Using
            End If
            ' The row count summary is built only when info tracing is on.
            If selects.Length > 0 AndAlso ExpandModule.TraceSwitch.TraceInfo Then
                Dim summary = "SD data collected: "
                For i As Integer = 0 To selects.Length - 1
                    summary &= $"{selects(i).Table.Name}({resultset(i).Rows.Count}), "

                Next
                xInfo(summary)
            End If

            expandStatements.Clear()
            expandStatements = Nothing
            Return New SelectedData(resultset)
        Catch ex As Exception
            HandleOperationException(ex, RetryCount)
            Return SelectDataV3(selects, RetryCount + 1)
        Finally
            ' Runs for every attempt, including failed ones whose retry nests inside, so one read
            ' can log several completion times.
            xInfo($"SD Completed, {Date.Now.Subtract(start).TotalMilliseconds}ms", duration:=Date.Now.Subtract(start).TotalMilliseconds)
        End Try
    End Function

    Public Function SendEmail(Email As EmailMessage, Optional RetryCount As Integer = 0) As Boolean Implements IMailer.SendEmail
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' The message goes to the server in the compressed form CompressedSerialiser
                ' produces, not as the object itself.
                Return channel.Item.SendEmail(CompressedSerialiser.Compress(Email))
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return SendEmail(Email, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function SendUserAuthToken(Username As String, Optional RetryCount As Integer = 0) As SendUserAuthTokenResultInfo Implements IBmsClient.SendUserAuthToken
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' Only the username is sent; the server's result info is returned unchanged.
                Return channel.Item.SendUserAuthToken(Username)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return SendUserAuthToken(Username, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function ServerVersion(Optional RetryCount As Integer = 0) As Version Implements IBmsClient.ServerVersion
        ' After the first success the stored version is returned without contacting the server.
        If fServerVersion Is Nothing Then
            Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
                Try
                    xInfo
                    ' A version string the Version constructor cannot parse throws inside the Try,
                    ' so it takes the same retry path as a channel error.
                    fServerVersion = New Version(channel.Item.GetServerVersion)
                Catch ex As Exception
                    HandleOperationException(ex, RetryCount)
                    ' A successful retry stores fServerVersion in its inner call, and this call
                    ' returns that value.
                    Return ServerVersion(RetryCount + 1)
                End Try
            End Using
        End If
        Return fServerVersion
    End Function

    Public Function SetAwaitingUser(Of T As BaseObject)(ID As Integer, Reason As String) As AwaitingUsersResult Implements IBmsClient.SetAwaitingUser
        ' The generic form maps T to its Type and always starts at retry 0.
        Return SetAwaitingUser(GetType(T), ID, Reason, 0)
    End Function

    Public Function SetAwaitingUser(DataType As Type, ID As Integer, Reason As String, Optional RetryCount As Integer = 0) As AwaitingUsersResult Implements IBmsClient.SetAwaitingUser
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' The type's FullName, the id and the reason text are sent together.
                Return channel.Item.SetAwaitingUser(DataType.FullName, ID, Reason)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return SetAwaitingUser(DataType, ID, Reason, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Function SetObjectLock(Of T As BaseObject)(ID As Integer, LockObject As Boolean, Optional RetryCount As Integer = 0) As LockObjectResult Implements IBmsClient.SetObjectLock
        ' Forwards the caller's RetryCount, like the generic IsObjectLocked.
        Return SetObjectLock(GetType(T), ID, LockObject, RetryCount)
    End Function

    Public Function SetObjectLock(DataType As Type, ID As Integer, LockObject As Boolean, Optional RetryCount As Integer = 0) As LockObjectResult Implements IBmsClient.SetObjectLock
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' LockObject chooses between setting and releasing the lock on the server for this
                ' type name and id.
                Return channel.Item.SetObjectLock(DataType.FullName, ID, LockObject)
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return SetObjectLock(DataType, ID, LockObject, RetryCount + 1)
            End Try
        End Using
    End Function

    Public Overrides Function ToString() As String
        ' 12 gives "UserId: 12", -1 gives "SystemUser" and 0 gives "No User".
        If CurrentUserID > 0 Then
            Return "UserId: " & CurrentUserID
        Else
            If CurrentUserID < 0 Then
                Return "SystemUser"
            Else
                Return "No User"
            End If
        End If
    End Function

    Public Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables() As DBTable) As UpdateSchemaResult Implements IDataStore.UpdateSchema
        ' Entry point for IDataStore schema updates; it starts at retry 0.
        Return UpdateSchema(dontCreateIfFirstTableNotExist, tables, 0)
    End Function

    Public Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal tables() As DBTable, RetryCount As Integer) As UpdateSchemaResult
        Try
            xInfo
            ' Only a superuser's request reaches the server. Any other user gets SchemaExists with
            ' no call made, and before OnReady has resolved an id, CurrentUserID is 0 when this
            ' check runs.
            If Security.SecuritySystem.IsSuperUser(CurrentUserID) Then
                Using Channel = New Lease(Of IBmsService)(Me.ChannelPool)
                    Return Channel.Item.UpdateSchema(dontCreateIfFirstTableNotExist, tables)
                End Using
            End If
            Return UpdateSchemaResult.SchemaExists
        Catch ex As Exception
            HandleOperationException(ex, RetryCount)
            Return UpdateSchema(dontCreateIfFirstTableNotExist, tables, RetryCount + 1)
        End Try
    End Function

    ''' <summary>
    ''' Base disposal runs first. Each owned resource is then released inside its own empty Try, so
    ''' a failure in one step does not stop the steps after it: the select cache, then the setting's
    ''' session, then the data layer.
    ''' </summary>
    Protected Overrides Sub OnDisposing()
        MyBase.OnDisposing()
        IsDisposing = True
        Try
            If fCacheManager IsNot Nothing Then
                fCacheManager.Dispose()
                fCacheManager = Nothing
            End If
        Catch : End Try
        Try
            If fSetting IsNot Nothing Then
                fSetting.Session.Dispose()
                fSetting = Nothing
                If fDataLayer IsNot Nothing Then fDataLayer.Dispose()
            End If
        Catch : End Try
        Try
            If fDataLayer IsNot Nothing Then
                fDataLayer.Dispose()
                fDataLayer = Nothing
            End If
        Catch : End Try
    End Sub

    Protected Overrides Sub OnReady()
        MyBase.OnReady()
        ' The base OnReady runs first; this client's own readiness steps then start at retry 0.
        OnReady(0)
    End Sub



    Protected Overloads Sub OnReady(RetryCount As Integer)
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                xInfo
                ' For the test communication user, both the user id lookup and the session guid
                ' fetch are skipped.
                If Credentials.Username <> "eXpandTestCommunicationUser" Then

                    ' This branch runs while no user id is set.
                    If Credentials.UserId = 0 Then
                        ' Runs when the credentials carry no user id: the server resolves the id
                        ' from the username.
                        fCurrentUserID = channel.Item.GetUserId(Credentials.Username)
                        ' The credentials are rebuilt with the resolved id, and ConfigureFactory
                        ' runs before the second pass.
                        SetCredentials(New RemoteObjectBase(Of IBmsService).RemoteCredentialInfo(CurrentUserID, Credentials.Username, Credentials.Password))
                        ConfigureFactory()
                        ' The second pass reads the new credentials, and with a nonzero id it
                        ' takes the other branch. For example, a first pass that resolves id 12
                        ' leads to a second pass that only fetches the session guid.
                        OnReady(RetryCount)
                    Else

                        fCurrentSessionGuid = channel.Item.GetCurrentSessionGuid

                    End If
                End If
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                ' The retry is called inside the Using, so it leases its own channel while this
                ' one is still held.
                OnReady(RetryCount + 1)
            End Try
        End Using

    End Sub

    Private Function GetAutoCreateOption(Optional RetryCount As Integer = 0) As AutoCreateOption
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                ' Asks the server for its AutoCreateOption each time this is called.
                Return channel.Item.GetAutoCreateOption
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return GetAutoCreateOption(RetryCount + 1)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Sends the statements in batches of 50, so 120 statements go as 50, 50 and 20. Before each
    ''' batch, any ParameterValue whose Tag equals the Tag of an identity returned by an earlier
    ''' batch gets that identity's value. Later inserts can then refer to keys the server generated
    ''' in earlier batches.
    ''' </summary>
    Private Function ModifyData(dmlStatements() As ModificationStatement, currentResults As ModificationResult, skip As Integer, RetryCount As Integer) As ModificationResult
        ' A failure resumes with the current skip and the identities gathered so far, so batches
        ' already sent are not sent again. The retry runs inside this Using and leases its own
        ' channel.
        Using channel = New Lease(Of IBmsService)(Me.ChannelPool)
            Try
                xInfo
                Do
                    Dim take = 50
                    ' The last batch shrinks to what remains. For example, with 73 statements the
                    ' second pass has skip 50 and take 23. With no statements at all, one call
                    ' goes out with an empty batch and the loop ends.
                    If skip + take > dmlStatements.Length Then
                        take = dmlStatements.Length - skip
                    End If
                    Dim batch As ModificationStatement() = dmlStatements.Skip(skip).Take(take).ToArray
                    For Each dmlStatement In batch
                        For Each parameter In dmlStatement.Parameters
                            If TypeOf parameter Is ParameterValue Then
                                ' Identities are matched by Object.Equals on Tag, and the first
                                ' match wins.
                                Dim identity = currentResults.Identities.Where(Function(p) Object.Equals(p.Tag, CType(parameter, ParameterValue).Tag)).FirstOrDefault
                                If identity IsNot Nothing Then
                                    ' The caller's parameter objects are changed in place, so the
                                    ' statements themselves carry the server's keys afterwards.
                                    CType(parameter, ParameterValue).Value = identity.Value
                                    CType(parameter, ParameterValue).XmlValue = identity.XmlValue
                                End If
                            End If
                        Next
                    Next
                    Dim tables As New List(Of String)
                    For Each statement As ModificationStatement In batch
                        If Not tables.Contains(statement.Table.Name) Then tables.Add(statement.Table.Name)
                    Next

                    ' The cache for every table in the batch is cleared before sending, so a later
                    ' read cannot return rows cached before this write. The clear happens even if
                    ' the send then fails.
                    CacheManager.ClearCache(tables.ToArray)
                    ' Each batch is one round trip through ModifyDataLegacy.
                    Dim batchResult = channel.Item.ModifyDataLegacy(batch)
                    ' Identities are appended in batch order, which makes the keys from every
                    ' earlier batch available to later batches and to the caller.
                    currentResults.Identities = currentResults.Identities.Concat(batchResult.Identities).ToArray
                    skip += take
                Loop While skip < dmlStatements.Length
                Return currentResults
            Catch ex As Exception
                HandleOperationException(ex, RetryCount)
                Return ModifyData(dmlStatements, currentResults, skip, RetryCount + 1)
            End Try
        End Using
    End Function

#Region "Properties"

    Public ReadOnly Property AutoCreateOption As AutoCreateOption Implements IDataStore.AutoCreateOption
        Get
            If (False And Debugger.IsAttached) Then
                Return GetAutoCreateOption()
            Else
                ' Clients report the schema as already existing; schema changes go through
                ' UpdateSchema, which only superusers get through.
                Return AutoCreateOption.SchemaAlreadyExists
            End If
        End Get
    End Property

    Public ReadOnly Property CacheManager As CacheSelectStatementManager
        Get
            ' After OnDisposing sets the field to Nothing, the next access here creates a fresh
            ' cache.
            If fCacheManager Is Nothing Then
                fCacheManager = New CacheSelectStatementManager
            End If
            Return fCacheManager
        End Get
    End Property

    ''' <summary>
    ''' 0 until OnReady resolves it; ToString treats a negative value as the system user.
    ''' </summary>
    Public ReadOnly Property CurrentUserID As Integer Implements IBmsClient.CurrentUserId
        Get
            Return fCurrentUserID
        End Get
    End Property

    Public ReadOnly Property DataLayer As ThreadSafeDataLayer Implements IBmsClient.DataLayer
        Get
            ' Built on first access. This client, which implements IDataStore, is what gets passed
            ' to DatalayerHelper.
            If fDataLayer Is Nothing Then fDataLayer = DatalayerHelper.GetDataLayer(Of BaseObject)(Me)
            Return fDataLayer
        End Get
    End Property


#End Region
End Class
End Namespace
