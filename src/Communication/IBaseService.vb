' Base WCF contract with a request-reply Ping; it requests no message protection and inherits
' IDisposable.
Imports System.Net.Security
Imports System.ServiceModel

Namespace Communication
    <ServiceContract(Namespace:="http://expand/", Name:="Server", ProtectionLevel:=ProtectionLevel.None)>
    Public Interface IBaseService
        Inherits IDisposable

        <OperationContract()>
        Sub Ping()
    End Interface
End Namespace
