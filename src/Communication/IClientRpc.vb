' Minimal WCF contract with a single request-reply Ping and no message protection.
Imports System.Net.Security
Imports System.ServiceModel

Namespace Communication

    <ServiceContract(ProtectionLevel:=ProtectionLevel.None)>
    Public Interface IClientRpc
        <OperationContract()>
        Sub [Ping]()
    End Interface
End Namespace
