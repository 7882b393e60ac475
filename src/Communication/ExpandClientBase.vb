' A generic WCF client base that raises the client's maximum object graph when it is built.
' Derived proxies run calls on the channel through DevExpress XPO's OperationResult.
Imports System.ServiceModel
Imports DevExpress.Xpo.DB
Imports Expand.Extensions

Namespace Communication
Public Class ExpandClientBase(Of T As Class)
    Inherits ClientBase(Of T)
    Public Sub New(Binding As Channels.Binding, RemoteAddress As EndpointAddress)
        MyBase.New(Binding, RemoteAddress)
        CommunicationExtensionModule.SetClientMaxObjectGraph(Me)
    End Sub
    Protected Function Execute(Of ReturnType)(predicate As OperationResultChannelPredicate(Of ReturnType)) As ReturnType
        ' The result passes through HandleError before it is returned.
        Return DevExpress.Xpo.DB.OperationResult.ExecuteClient(predicate, Channel).HandleError()
    End Function
End Class
End Namespace
