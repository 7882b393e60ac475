' A base for the objects a site service hosts. It keeps their ServerSiteService and routes logging
' and data access through it, tagging each log entry with the name the subclass returns from
' GetServiceName.
Imports System.ServiceModel
Imports Expand.Extensions

Namespace Communication
Public MustInherit Class ServerObjectBase

    Private fService As ServerSiteService
    Public MustOverride Function GetServiceName() As String
    Public ReadOnly Property ServerSiteService As ServerSiteService
        Get
            Return fService
        End Get
    End Property
    Public Sub New(ServerSiteService As ServerSiteService)
        MyBase.New()
        fService = ServerSiteService
    End Sub

    ''' <summary>
    ''' Logs the error and returns the fault without throwing it, so callers write Throw
    ''' ServerError(...). The fault code nests the exception type name under ServerError.
    ''' </summary>
    Public Function ServerError(MethodName As String, ex As Exception) As Exception
        Me.ServerSiteService.LogError(GetServiceName(), $"Error in {MethodName}: {ex.Message}", ex)
        Return New ServiceModel.FaultException($"Error in {MethodName}: {ex.ToFullMessage}", New FaultCode("ServerError", New FaultCode(ex.GetType.Name)))
    End Function

    Public Sub LogError(ByVal Message As String, ByVal ex As Exception)
        ' The site log receives a new exception that carries only the ToFullMessage text of ex.
        Me.ServerSiteService.LogError(GetServiceName(), Message, New Exception(ex.ToFullMessage))
    End Sub

    Public Sub LogInfo(ByVal Message As String)
        Me.ServerSiteService.LogInfo(GetServiceName(), Message)
    End Sub

    Public ReadOnly Property Site As ServerSite
        Get
            Return Me.ServerSiteService.Site
        End Get
    End Property

    Public ReadOnly Property Datastore As DevExpress.Xpo.DB.IDataStore
        Get
            Return Me.ServerSiteService.Datastore
        End Get
    End Property
End Class
End Namespace
