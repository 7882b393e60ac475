' Stand-in for DevExpress XPO (not served by any registry): the serializable-object-layer types,
' written from their only callers, src/Communication/SerializableObjectLayerServiceClient2.vb and
' src/Communication/SerializableObjectLayerProxy.vb. A full object layer over object stubs would
' outgrow all its callers, so this is a plain stand-in: it declares just the types and members those
' two files use (the WCF contract and the interfaces they implement, the stub and result classes as
' plain serializable data, SerializableObjectLayer built over its unit of work, which nothing reads back).
' ISerializableObjectLayerEx names the (dictionary, objects, property) overload LoadDelayedProperty,
' as the Implements clause of SerializableObjectLayerServiceClient2 does.
Imports System.ServiceModel
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Helpers

Namespace DevExpress.Xpo

    Public Enum LockingOption
        None
        Optimistic
    End Enum

    <Serializable>
    Public Class XPDictionaryStub
    End Class

    ''' <summary>
    ''' This class is empty, unlike the DevExpress XPO object stub, which carries the class name and
    ''' the property values of one persistent object.
    ''' </summary>
    <Serializable>
    Public Class XPObjectStub
    End Class

    <Serializable>
    Public Class XPObjectStubCollection
        Inherits List(Of XPObjectStub)
    End Class

    <Serializable>
    Public Class CommitObjectStubsResult
    End Class

    <Serializable>
    Public Class ObjectStubsQuery
    End Class

    <Serializable>
    Public Class GetObjectStubsByKeyQuery
    End Class

    <Serializable>
    Public Class SerializableObjectLayerResult(Of T)
        Public Property Result As T

        Public Sub New()
        End Sub
    End Class

    Public Interface ISerializableObjectLayer
        ReadOnly Property CanLoadCollectionObjects As Boolean
        Function CommitObjects(dictionary As XPDictionaryStub, objectsForDelete As XPObjectStubCollection, objectsForSave As XPObjectStubCollection, lockingOption As LockingOption) As CommitObjectStubsResult()
        Sub CreateObjectType(assemblyName As String, typeName As String)
        Function GetObjectsByKey(dictionary As XPDictionaryStub, queries As GetObjectStubsByKeyQuery()) As SerializableObjectLayerResult(Of XPObjectStubCollection())
        Function LoadCollectionObjects(dictionary As XPDictionaryStub, refPropertyName As String, ownerObject As XPObjectStub) As SerializableObjectLayerResult(Of XPObjectStubCollection)
        Function LoadObjects(dictionary As XPDictionaryStub, queries As ObjectStubsQuery()) As SerializableObjectLayerResult(Of XPObjectStubCollection())
        Function Purge() As PurgeResult
        Function SelectData(dictionary As XPDictionaryStub, query As ObjectStubsQuery, properties As CriteriaOperatorCollection, groupProperties As CriteriaOperatorCollection, groupCriteria As CriteriaOperator) As Object()()
    End Interface

    Public Interface ISerializableObjectLayerEx
        Inherits ISerializableObjectLayer
        Function GetParentObjectsToDelete() As SerializableObjectLayerResult(Of XPObjectStubCollection)
        Function GetParentObjectsToSave() As SerializableObjectLayerResult(Of XPObjectStubCollection)
        Function GetParentTouchedClassInfos() As String()
        Function IsParentObjectToDelete(dictionary As XPDictionaryStub, theObject As XPObjectStub) As Boolean
        Function IsParentObjectToSave(dictionary As XPDictionaryStub, theObject As XPObjectStub) As Boolean
        Function LoadDelayedProperties(dictionary As XPDictionaryStub, theObject As XPObjectStub, props As String()) As SerializableObjectLayerResult(Of Object())
        Function LoadDelayedProperty(dictionary As XPDictionaryStub, objects As XPObjectStubCollection, [property] As String) As SerializableObjectLayerResult(Of Object())
    End Interface

    ''' <summary>The object layer over a unit of work that a SerializableObjectLayerProxyBase serves.</summary>
    Public Class SerializableObjectLayer
        ''' <summary>
        ''' The body is empty, so the unit of work and throughCommitMode are ignored and the object
        ''' serves nothing; in DevExpress XPO the layer works over that unit of work and answers the
        ''' object-layer calls from it.
        ''' </summary>
        Public Sub New(session As UnitOfWork, throughCommitMode As Boolean)
        End Sub
    End Class

End Namespace

Namespace DevExpress.Xpo.Helpers

    Public Interface ISerializableObjectLayerProvider
        ReadOnly Property ObjectLayer As ISerializableObjectLayer
    End Interface

    <Serializable>
    Public Class PurgeResult
    End Class

End Namespace

Namespace DevExpress.Xpo.DB

    ''' <summary>The WCF contract of a remote object layer.</summary>
    <ServiceContract>
    Public Interface ISerializableObjectLayerService
        <OperationContract> Function GetCanLoadCollectionObjects() As OperationResult(Of Boolean)
        <OperationContract> Function CommitObjects(dictionary As XPDictionaryStub, objectsForDelete As XPObjectStubCollection, objectsForSave As XPObjectStubCollection, lockingOption As LockingOption) As OperationResult(Of CommitObjectStubsResult())
        <OperationContract> Function CreateObjectType(assemblyName As String, typeName As String) As OperationResult(Of Object)
        <OperationContract> Function GetObjectsByKey(dictionary As XPDictionaryStub, queries As GetObjectStubsByKeyQuery()) As OperationResult(Of SerializableObjectLayerResult(Of XPObjectStubCollection()))
        <OperationContract> Function LoadCollectionObjects(dictionary As XPDictionaryStub, refPropertyName As String, ownerObject As XPObjectStub) As OperationResult(Of SerializableObjectLayerResult(Of XPObjectStubCollection))
        <OperationContract> Function LoadObjects(dictionary As XPDictionaryStub, queries As ObjectStubsQuery()) As OperationResult(Of SerializableObjectLayerResult(Of XPObjectStubCollection()))
        <OperationContract> Function Purge() As OperationResult(Of PurgeResult)
        <OperationContract> Function SelectData(dictionary As XPDictionaryStub, query As ObjectStubsQuery, properties As CriteriaOperatorCollection, groupProperties As CriteriaOperatorCollection, groupCriteria As CriteriaOperator) As OperationResult(Of Object()())
        <OperationContract> Function GetParentObjectsToDelete() As OperationResult(Of SerializableObjectLayerResult(Of XPObjectStubCollection))
        <OperationContract> Function GetParentObjectsToSave() As OperationResult(Of SerializableObjectLayerResult(Of XPObjectStubCollection))
        <OperationContract> Function GetParentTouchedClassInfos() As OperationResult(Of String())
        <OperationContract> Function IsParentObjectToDelete(dictionary As XPDictionaryStub, theObject As XPObjectStub) As OperationResult(Of Boolean)
        <OperationContract> Function IsParentObjectToSave(dictionary As XPDictionaryStub, theObject As XPObjectStub) As OperationResult(Of Boolean)
        <OperationContract> Function LoadDelayedProperties(dictionary As XPDictionaryStub, theObject As XPObjectStub, props As String()) As OperationResult(Of SerializableObjectLayerResult(Of Object()))
        <OperationContract> Function LoadDelayedProperty(dictionary As XPDictionaryStub, objects As XPObjectStubCollection, [property] As String) As OperationResult(Of SerializableObjectLayerResult(Of Object()))
    End Interface

    ''' <summary>Serves an object layer; each call gets its layer from GetObjectLayer.</summary>
    Public MustInherit Class SerializableObjectLayerProxyBase
        ''' <summary>
        ''' Only GetObjectLayer is declared here; in DevExpress XPO this base class also implements
        ''' ISerializableObjectLayerService, passing each service call to the layer it gets from
        ''' GetObjectLayer.
        ''' </summary>
        Protected MustOverride Function GetObjectLayer() As SerializableObjectLayer
    End Class

End Namespace
