Imports Expand.Data
Imports System.Security.Cryptography
Imports Expand.Core.Setting

Namespace Communication.Services.Win
    ''' <summary>
    ''' Hands out leases on a single XML setting store held in a DisposableCacheObject, and disposes
    ''' that cache when it is disposed itself.
    ''' </summary>
    Public Class CachedServerSettingStore
        Implements IServerSettingStoreProvider, IDisposable

        Private fStore As DisposableCacheObject(Of IServerSettingStore)

        Public Sub New(Store As XmlServerSettingStore)
            fStore = New DisposableCacheObject(Of IServerSettingStore)(Store)
        End Sub

        ''' <summary>
        ''' Each call obtains a new lease from the cache; it must not be called after Dispose,
        ''' because fStore is then Nothing.
        ''' </summary>
        Public Function GetSettingsLease() As CachedObjectLease(Of IServerSettingStore) Implements IServerSettingStoreProvider.GetSettingsLease
            Return fStore.ObtainLease()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Only the explicit Dispose path releases the cache; setting fStore to Nothing makes a
        ''' second Dispose call do nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing AndAlso fStore IsNot Nothing Then
                fStore.Dispose()
                fStore = Nothing
            End If
        End Sub
    End Class

End Namespace
