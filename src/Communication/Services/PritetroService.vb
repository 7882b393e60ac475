' WCF service that exposes a PritetroManager's data operations to remote clients. Every operation
' hands off to the manager, which is built on first use from the server settings' data storage
' path and then kept for the life of the service instance. Failures are logged and sent to the
' client as a FaultException(Of Exception) carrying the original exception. The exception is
' SetVendor, which reports failure by returning False.
Imports System.ServiceModel
Imports eXpand.Pritetro
Imports eXpand.Core.Setting


Namespace Communication.Services
''' <summary>
''' A single instance serves all calls, and calls may run at the same time, so shared state such as
''' the manager is created under a lock. IncludeExceptionDetailInFaults sends exception details back
''' to clients.
''' </summary>
<ServiceBehavior(AddressFilterMode:=AddressFilterMode.Any, IncludeExceptionDetailInFaults:=True, ConcurrencyMode:=ConcurrencyMode.Multiple, InstanceContextMode:=InstanceContextMode.Single, UseSynchronizationContext:=False)> _
Public Class PritetroService
    Inherits ServerObjectBase
    Implements IPritetroService

    ''' <summary>
    ''' Does nothing; a call that completes tells the caller that the channel and service respond.
    ''' </summary>
    Public Sub Ping() Implements IPritetroService.Ping

    End Sub

    Public Sub New(ServerSiteService As ServerSiteService)
        MyBase.New(ServerSiteService)
    End Sub


    Dim fManager As PritetroManager
    Private ReadOnly fManagerLock As New Object

    ''' <summary>
    ''' Built on first access. The lock makes concurrent first calls share one manager instead of
    ''' each building its own. The storage path is read only once, so a later change to the setting
    ''' does not reach the existing manager.
    ''' </summary>
    Private ReadOnly Property Manager As PritetroManager
        Get
            SyncLock fManagerLock
                If fManager Is Nothing Then
                    Dim ServerSt = Me.ServerSiteService.GetSetting
                    fManager = New PritetroManager(ServerSt.DataStoragePath)
                End If
                Return fManager
            End SyncLock
        End Get
    End Property

    Private Function ServerPath() As String
        Return Manager.ServerPath
    End Function

    Function Exists(Database As String) As Boolean Implements IPritetroService.Exists
        ' The exception is logged, then wrapped in a fault whose message names the operation, so
        ' the client receives a typed fault instead of a generic channel failure.
        Try
            Return Manager.Exists(Database)
        Catch ex As Exception
            LogError("Error in Pritetro Exists: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro Exists: " & ex.Message)
        End Try
    End Function

    Function SetVendor(Database As String, Vendors() As Integer) As Boolean Implements IPritetroService.SetVendor
        Try
            Return Manager.SetVendor(Database, Vendors)
        Catch ex As Exception
            ' A SetVendor failure is logged and reported as False. A fault is raised only if
            ' logging itself throws, and it then carries the logging exception rather than the
            ' original one.
            Try
                LogError("Error in Pritetro SetVendor: " & ex.Message, ex)
                Return False
            Catch ex2 As Exception
                LogError("Error in Pritetro SetVendor: " & ex2.Message, ex2)
                Throw New FaultException(Of Exception)(ex2, "Error in Pritetro SetVendor: " & ex2.Message)
            End Try
        End Try
    End Function

    Public Function GetLookups(Database As String) As PRITETROLookups Implements IPritetroService.GetLookups
        Try
            Return Manager.GetLookups(Database)
        Catch ex As Exception
            LogError("Error in Pritetro GetLookups: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetLookups: " & ex.Message)
        End Try
    End Function

    Public Function GetSiteParts(Database As String, SiteID As Integer) As PartInfo() Implements IPritetroService.GetSiteParts
        Try
            Return Manager.GetSiteParts(Database, SiteID)
        Catch ex As Exception
            LogError("Error in Pritetro GetSiteParts: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetSiteParts: " & ex.Message)
        End Try
    End Function

    Public Function GetSaleData(Database As String, SiteID As Integer) As SaleInfo Implements IPritetroService.GetSaleData
        Try
            Return Manager.GetSaleData(Database, SiteID)
        Catch ex As Exception
            LogError("Error in Pritetro GetSaleData: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetSaleData: " & ex.Message)
        End Try
    End Function

    Public Function UpdateClient(Database As String, Client As Client) As Integer Implements IPritetroService.UpdateClient
        Try
            Return Manager.UpdateClient(Database, Client)
        Catch ex As Exception
            LogError("Error in Pritetro UpdateClient: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro UpdateClient: " & ex.Message)
        End Try
    End Function

    Public Function GetClients(Database As String, ByVal Search As String) As Client() Implements IPritetroService.GetClients
        Try
            Return Manager.GetClients(Database, Search)
        Catch ex As Exception
            LogError("Error in Pritetro GetClients: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetClients: " & ex.Message)
        End Try
    End Function


    Public Function GetClient(Database As String, ClientId As Integer) As Client Implements IPritetroService.GetClient
        Try
            Return Manager.GetClient(Database, ClientId)
        Catch ex As Exception
            LogError("Error in Pritetro GetClients: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetClients: " & ex.Message)
        End Try
    End Function


    Public Function GetOrders(Database As String, ClientID As Integer) As Order() Implements IPritetroService.GetOrders
        Try
            Return Manager.GetOrders(Database, ClientID)
        Catch ex As Exception
            LogError("Error in Pritetro GetOrders: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetOrders: " & ex.Message)
        End Try
    End Function

    Public Function GetSites(Database As String, OrderID As Integer) As Site() Implements IPritetroService.GetSites
        Try
            Return Manager.GetSites(Database, OrderID)
        Catch ex As Exception
            LogError("Error in Pritetro GetSites: " & ex.Message, ex)
            Throw New FaultException(Of Exception)(ex, "Error in Pritetro GetSites: " & ex.Message)
        End Try
    End Function


    Public Overrides Function GetServiceName() As String
        Return "PritetroServer"
    End Function
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The service holds no resources of its own here, so disposing only marks the instance as
        ' disposed.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class

End Namespace
