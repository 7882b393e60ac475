' WCF error handling for a service host. A configuration extension element creates the behavior,
' which adds itself as an error handler on every channel dispatcher. It then logs each error and
' turns exceptions that are not faults into faults carrying only the exception message.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Configuration
Imports System.ServiceModel.Dispatcher
Imports Expand.Extensions

Public Class ServiceErrorHandler
    Inherits ServiceErrorHandlerBehaviorExtensionElement
    Implements IErrorHandler, IServiceBehavior


    ''' <summary>
    ''' Returning True tells WCF the error is handled, so it does not abort the session or instance
    ''' context after logging.
    ''' </summary>
    Public Function HandleError([error] As Exception) As Boolean Implements IErrorHandler.HandleError
        xInfo("Server Error Handler: " & [error].ToSummaryMessage, "HandleError")
        Return True
    End Function


    Public Sub ProvideFault([error] As Exception, version As MessageVersion, ByRef fault As Message) Implements IErrorHandler.ProvideFault
        ' Faults raised on purpose pass through untouched, so their own reason and detail reach
        ' the client.
        If TypeOf ([error]) Is FaultException Then Return
        ' Only the message text is sent; the stack trace and inner exceptions stay on the server.
        Dim messageFault = New FaultException([error].Message).CreateMessageFault()
        fault = Message.CreateMessage(version, messageFault, "http://expand/FaultAction")
    End Sub

    Public Sub AddBindingParameters(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase, endpoints As Global.System.Collections.ObjectModel.Collection(Of ServiceEndpoint), bindingParameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters

    End Sub

    Public Sub ApplyDispatchBehavior(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior

        For Each channelDispatcherBase As ChannelDispatcherBase In serviceHostBase.ChannelDispatchers
            ' CType throws InvalidCastException if a dispatcher is not a ChannelDispatcher.
            Dim channelDispatcher = CType(channelDispatcherBase, ChannelDispatcher)
            channelDispatcher.ErrorHandlers.Add(Me)
        Next channelDispatcherBase
    End Sub

    Public Sub Validate(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.Validate

        For Each ep As ServiceEndpoint In serviceDescription.Endpoints
            If ep.Contract.Name = "IMetadataExchange" Then Continue For
        Next ep
    End Sub
End Class

Public Class ServiceErrorHandlerBehaviorExtensionElement
    Inherits BehaviorExtensionElement

    Public Overrides ReadOnly Property BehaviorType() As Type
        Get
            ' This must match the type CreateBehavior returns.
            Return GetType(ServiceErrorHandler)
        End Get
    End Property

    Protected Overrides Function CreateBehavior() As Object
        Return New ServiceErrorHandler()
    End Function
End Class
