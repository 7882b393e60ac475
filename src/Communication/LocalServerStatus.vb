' Implements IServerAPI as a client by forwarding each call to a service reached at a local
' address built from a service name. Every member gets a fresh channel from the inherited
' CreateChannel, makes one call and then ends that channel, so no channel state is shared and
' calls need no order. Query, license and logging members pass the service's result straight back,
' while the start, stop and reload members abort their channel after the call.
Imports Expand.Communication.ExpandServiceRef
Imports Expand.Core.Licensing
Imports Expand.Core.NotifyIcon

Namespace Communication
Public Class LocalServerStatus
    Inherits ExpandClientBase(Of IServerAPI)
    Implements IServerAPI

    Private fServiceName As String
    Public Sub New(ServiceName As String)
        ' The binding comes from BindingHelper.CreateNamedPipeBinding and the address from
        ' Server.GetLocalServerAPIUri(ServiceName); both are fixed here, so talking to another
        ' service needs a new instance.
        MyBase.New(BindingHelper.CreateNamedPipeBinding(), New System.ServiceModel.EndpointAddress(Server.GetLocalServerAPIUri(ServiceName)))
        fServiceName = ServiceName
    End Sub

    Public ReadOnly Property ServiceName As String
        Get
            Return fServiceName
        End Get
    End Property

    Public Function GetServerSiteStatusAll() As List(Of ServerSiteStatus) Implements IServerAPI.GetServerSiteStatusAll

        ' The value is read before the Using block disposes the channel, and disposal also runs if
        ' the call throws.
        Using chan = CreateChannel
            Return chan.GetServerSiteStatusAll
        End Using

    End Function

    Public Function GetServerSiteStatus(SiteGuid As Guid) As ServerSiteStatus Implements IServerAPI.GetServerSiteStatus

        Using chan = CreateChannel
            Return chan.GetServerSiteStatus(SiteGuid)
        End Using

    End Function

    ''' <summary>
    ''' Returns True whenever chan.StartAll does not throw; the service's own result is not passed
    ''' on.
    ''' </summary>
    Public Function StartAll() As Boolean Implements IServerAPI.StartAll

        Dim chan = CreateChannel()
        Using chan
            chan.StartAll()
            ' Abort drops the channel at once instead of closing it gracefully; the Using block
            ' then disposes it.
            DirectCast(chan, System.ServiceModel.ICommunicationObject).Abort()
        End Using
        Return True

    End Function

    Public Function Start(SiteGuid As Guid) As Boolean Implements IServerAPI.Start

        ' This channel is not in a Using block, so an exception from chan.Start reaches the caller
        ' before the Try below runs.
        Dim chan = CreateChannel()
        chan.Start(SiteGuid)
        ' Exceptions raised while ending the channel are swallowed, so the method still returns
        ' True.
        Try
            DirectCast(chan, System.ServiceModel.ICommunicationObject).Abort()
            DirectCast(chan, System.ServiceModel.ICommunicationObject).Close()
        Catch ex As Exception
        End Try

        Return True

    End Function

    Public Function StopAll() As Boolean Implements IServerAPI.StopAll

        ' Same pattern as Start: the call's result is discarded, and errors ending the channel are
        ' ignored.
        Dim chan = CreateChannel
        chan.StopAll()
        Try
            DirectCast(chan, System.ServiceModel.ICommunicationObject).Abort()
            DirectCast(chan, System.ServiceModel.ICommunicationObject).Close()
        Catch ex As Exception
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Same pattern as StartAll: the channel is aborted inside Using, and True is returned unless
    ''' chan.Stop throws.
    ''' </summary>
    Public Function [Stop](SiteGuid As Guid) As Boolean Implements IServerAPI.Stop

        Dim chan = CreateChannel
        Using chan

            chan.Stop(SiteGuid)

            DirectCast(chan, System.ServiceModel.ICommunicationObject).Abort()

        End Using

        Return True

    End Function

    Public Sub ReloadSettings() Implements IServerAPI.ReloadSettings
        Dim chan = CreateChannel
        Using chan
            chan.ReloadSettings()
            DirectCast(chan, System.ServiceModel.ICommunicationObject).Abort()
        End Using
    End Sub

    Public Function GetLicense(SiteGuid As Guid) As BmsLicense Implements IServerAPI.GetLicense
        Using chan = CreateChannel()
            Return chan.GetLicense(SiteGuid)
        End Using
    End Function

    Public Function UpdateLicenseFromExpandCentral(SiteGuid As Guid) As Boolean Implements IServerAPI.UpdateLicenseFromExpandCentral
        Using chan = CreateChannel()
            Return chan.UpdateLicenseFromExpandCentral(SiteGuid)
        End Using
    End Function

    Public Function GetLicenseFromExpandCentral(SiteCode As String, CurrentHash As String) As String Implements IServerAPI.GetLicenseFromExpandCentral
        Using chan = CreateChannel()
            Return chan.GetLicenseFromExpandCentral(SiteCode, CurrentHash)
        End Using
    End Function

    Public Function UpdateVersionsFromExpandCentral() As Boolean Implements IServerAPI.UpdateVersionsFromExpandCentral
        Using chan = CreateChannel()
            Return chan.UpdateVersionsFromExpandCentral()
        End Using

    End Function


    ''' <summary>
    ''' Logging also goes through the service, so each log call opens and disposes its own channel.
    ''' </summary>
    Public Sub LogError(Message As String, ex As Exception) Implements IServerAPI.LogError
        Using chan = CreateChannel()
            chan.LogError(Message, ex)
        End Using
    End Sub

    Public Sub LogInfo(Message As String) Implements IServerAPI.LogInfo
        Using chan = CreateChannel()
            chan.LogInfo(Message)
        End Using
    End Sub

End Class
End Namespace
