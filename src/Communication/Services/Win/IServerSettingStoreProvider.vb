Imports Expand.Core.Setting

Namespace Communication.Services.Win
Public Interface IServerSettingStoreProvider
    ''' <summary>
    ''' Returns a lease on the cached IServerSettingStore rather than the store itself.
    ''' </summary>
    Function GetSettingsLease() As Expand.Data.CachedObjectLease(Of IServerSettingStore)
End Interface
End Namespace
