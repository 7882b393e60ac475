Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo
Imports System.ServiceModel

Namespace Communication
''' <summary>
''' WCF client that exposes a remote ISerializableObjectLayerService as the XPO serializable object
''' layer interfaces, so XPO sessions can work against it as if it were local. Every interface
''' member follows one pattern: a lambda calls the matching operation on the lazily created Channel,
''' OperationResult.ExecuteClient runs that lambda together with the cached fChannel, and
''' HandleError turns the wrapped outcome into the member's return value.
''' </summary>
Public Class SerializableObjectLayerServiceClient2(Of IType As {Class, ISerializableObjectLayerService})
    Inherits ClientBase(Of IType)
    Implements ISerializableObjectLayer, DevExpress.Xpo.Helpers.ISerializableObjectLayerProvider, ISerializableObjectLayerEx

    ''' <summary>
    ''' Cached channel shared by all calls on this instance. It is Nothing until the Channel
    ''' property is first read, and again after ResetChannel.
    ''' </summary>
    Protected fChannel As IType

    ''' <summary>
    ''' Builds the client from a named endpoint configuration in the application's config file, as
    ''' ClientBase does.
    ''' </summary>
    Public Sub New(ByVal confName As String)
        MyBase.New(confName)
    End Sub

    ''' <summary>
    ''' Builds the client from an explicit binding and address, with no config file needed.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Asks the server on every read; nothing is cached locally.
    ''' </summary>
    Public ReadOnly Property CanLoadCollectionObjects As Boolean Implements ISerializableObjectLayer.CanLoadCollectionObjects
        Get
            Return OperationResult.ExecuteClient(Function() Channel.GetCanLoadCollectionObjects, fChannel).HandleError
        End Get
    End Property

    ''' <summary>
    ''' Sends the deletes and saves to the server as one call, using the given locking option; the
    ''' server decides how they are applied.
    ''' </summary>
    Public Function CommitObjects(ByVal dictionary As XPDictionaryStub, ByVal objectsForDelete As XPObjectStubCollection, ByVal objectsForSave As XPObjectStubCollection, ByVal lockingOption As LockingOption) As CommitObjectStubsResult() Implements ISerializableObjectLayer.CommitObjects
        Return OperationResult.ExecuteClient(Function() Channel.CommitObjects(dictionary, objectsForDelete, objectsForSave, lockingOption), fChannel).HandleError
    End Function

    Public Sub CreateObjectType(ByVal assemblyName As String, ByVal typeName As String) Implements ISerializableObjectLayer.CreateObjectType
        OperationResult.ExecuteClient(Function() Channel.CreateObjectType(assemblyName, typeName), fChannel).HandleError
    End Sub

    ''' <summary>
    ''' Each query in the array yields one stub collection in the returned array, as the result type
    ''' shows.
    ''' </summary>
    Public Function GetObjectsByKey(ByVal dictionary As XPDictionaryStub, ByVal queries() As GetObjectStubsByKeyQuery) As SerializableObjectLayerResult(Of XPObjectStubCollection()) Implements ISerializableObjectLayer.GetObjectsByKey
        Return OperationResult.ExecuteClient(Function() Channel.GetObjectsByKey(dictionary, queries), fChannel).HandleError
    End Function

    Public Function LoadCollectionObjects(ByVal dictionary As XPDictionaryStub, ByVal refPropertyName As String, ByVal ownerObject As XPObjectStub) As SerializableObjectLayerResult(Of XPObjectStubCollection) Implements ISerializableObjectLayer.LoadCollectionObjects
        Return OperationResult.ExecuteClient(Function() Channel.LoadCollectionObjects(dictionary, refPropertyName, ownerObject), fChannel).HandleError
    End Function

    ''' <summary>
    ''' Queries and result collections are passed through unchanged; object materialisation happens
    ''' on the caller's side.
    ''' </summary>
    Public Function LoadObjects(ByVal dictionary As XPDictionaryStub, ByVal queries() As ObjectStubsQuery) As SerializableObjectLayerResult(Of XPObjectStubCollection()) Implements ISerializableObjectLayer.LoadObjects
        Return OperationResult.ExecuteClient(Function() Channel.LoadObjects(dictionary, queries), fChannel).HandleError
    End Function

    Public Function Purge() As DevExpress.Xpo.Helpers.PurgeResult Implements ISerializableObjectLayer.Purge
        Return OperationResult.ExecuteClient(Function() Channel.Purge, fChannel).HandleError
    End Function

    ''' <summary>
    ''' Returns projected rows as arrays of values instead of object stubs, grouped when
    ''' groupProperties and groupCriteria are given.
    ''' </summary>
    Public Function SelectData(ByVal dictionary As XPDictionaryStub, ByVal query As ObjectStubsQuery, ByVal properties As DevExpress.Data.Filtering.CriteriaOperatorCollection, ByVal groupProperties As DevExpress.Data.Filtering.CriteriaOperatorCollection, ByVal groupCriteria As DevExpress.Data.Filtering.CriteriaOperator) As Object()() Implements ISerializableObjectLayer.SelectData
        Return OperationResult.ExecuteClient(Function() Channel.SelectData(dictionary, query, properties, groupProperties, groupCriteria), fChannel).HandleError
    End Function

    ''' <summary>
    ''' The Parent* members come from ISerializableObjectLayerEx and ask the server about its own
    ''' parent layer's pending state.
    ''' </summary>
    Public Function GetParentObjectsToDelete() As SerializableObjectLayerResult(Of XPObjectStubCollection) Implements ISerializableObjectLayerEx.GetParentObjectsToDelete
        Return OperationResult.ExecuteClient(Function() Channel.GetParentObjectsToDelete, fChannel).HandleError
    End Function

    Public Function GetParentObjectsToSave() As SerializableObjectLayerResult(Of XPObjectStubCollection) Implements ISerializableObjectLayerEx.GetParentObjectsToSave
        Return OperationResult.ExecuteClient(Function() Channel.GetParentObjectsToSave, fChannel).HandleError
    End Function

    Public Function GetParentTouchedClassInfos() As String() Implements ISerializableObjectLayerEx.GetParentTouchedClassInfos
        Return OperationResult.ExecuteClient(Function() Channel.GetParentTouchedClassInfos, fChannel).HandleError
    End Function

    ''' <summary>
    ''' Overloads is required in VB here because the method shares a name with members of the
    ''' inherited interfaces.
    ''' </summary>
    Public Overloads Function IsParentObjectToDelete(ByVal dictionary As XPDictionaryStub, ByVal theObject As XPObjectStub) As Boolean Implements ISerializableObjectLayerEx.IsParentObjectToDelete
        Return OperationResult.ExecuteClient(Function() Channel.IsParentObjectToDelete(dictionary, theObject), fChannel).HandleError
    End Function

    Public Overloads Function IsParentObjectToSave(ByVal dictionary As XPDictionaryStub, ByVal theObject As XPObjectStub) As Boolean Implements ISerializableObjectLayerEx.IsParentObjectToSave
        Return OperationResult.ExecuteClient(Function() Channel.IsParentObjectToSave(dictionary, theObject), fChannel).HandleError
    End Function

    ''' <summary>
    ''' Loads the listed delayed properties for a single object.
    ''' </summary>
    Public Function LoadDelayedProperties(ByVal dictionary As XPDictionaryStub, ByVal theObject As XPObjectStub, ByVal props() As String) As SerializableObjectLayerResult(Of Object()) Implements ISerializableObjectLayerEx.LoadDelayedProperties
        Return OperationResult.ExecuteClient(Function() Channel.LoadDelayedProperties(dictionary, theObject, props), fChannel).HandleError
    End Function

    ''' <summary>
    ''' This overload keeps the LoadDelayedProperties name but implements LoadDelayedProperty and
    ''' calls the channel's LoadDelayedProperty. It loads one property across a collection of
    ''' objects and is told apart from the overload above by its parameter types.
    ''' </summary>
    Public Function LoadDelayedProperties(ByVal dictionary As XPDictionaryStub, ByVal objects As XPObjectStubCollection, ByVal [property] As String) As SerializableObjectLayerResult(Of Object()) Implements ISerializableObjectLayerEx.LoadDelayedProperty
        Return OperationResult.ExecuteClient(Function() Channel.LoadDelayedProperty(dictionary, objects, [property]), fChannel).HandleError
    End Function

    ''' <summary>
    ''' Creates the channel through ClientBase.CreateChannel on first access and reuses it
    ''' afterwards. Every operation lambda reads it, so the first remote call is what opens it.
    ''' </summary>
    Protected ReadOnly Property Channel() As IType
        Get
            If (fChannel Is Nothing) Then fChannel = CreateChannel()
            Return fChannel
        End Get
    End Property

    ''' <summary>
    ''' Only clears the cached reference, so the next Channel read builds a new channel; this method
    ''' does not close the old one.
    ''' </summary>
    Public Sub ResetChannel()
        fChannel = Nothing
    End Sub

    ''' <summary>
    ''' General entry point for calls outside the interface members. The caller supplies the channel
    ''' predicate and gets the same ExecuteClient plus HandleError treatment.
    ''' </summary>
    Function Execute(Of ResultType)(ByVal predicate As OperationResultChannelPredicate(Of ResultType)) As ResultType
        Return OperationResult.ExecuteClient(Of ResultType, IType)(predicate, fChannel).HandleError
    End Function

    ''' <summary>
    ''' The client is its own object layer, so the provider interface simply hands back this
    ''' instance.
    ''' </summary>
    Public ReadOnly Property ObjectLayer As ISerializableObjectLayer Implements DevExpress.Xpo.Helpers.ISerializableObjectLayerProvider.ObjectLayer
        Get
            Return Me
        End Get
    End Property
End Class
End Namespace
