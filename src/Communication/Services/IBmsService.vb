Imports System.Net.Security
Imports System.ServiceModel

Namespace Communication.Services
    ''' <summary>
    ''' The per-site service contract: everything of ICoreService, IFileService and IPritetroService
    ''' over one channel, plus sending a whole EmailMessage.
    ''' </summary>
    <ServiceContract(Namespace:="http://expand/bms", Name:="Bms", ProtectionLevel:=ProtectionLevel.None)>
    Public Interface IBmsService
        Inherits ICoreService, IFileService, IPritetroService

        <OperationContract()>
        Function SendEmailInternal(ByVal Email As EmailMessage) As Boolean
    End Interface
End Namespace
