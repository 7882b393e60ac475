Imports Expand.Core.CommonModule
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports Expand.Core.Setting

Namespace Communication.Services.Win
    Public Class ServerSettingHelper
        ''' <summary>
        ''' The settings file sits next to the executing assembly, under a fixed file name.
        ''' </summary>
        Public Shared Function GetFilePath() As String
            Return Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "ExpandBmsService.settingdata")
        End Function

        ''' <summary>
        ''' Loads the store from FilePath, or from the default path when FilePath is Nothing or
        ''' empty, and saves version changes before returning it.
        ''' </summary>
        Public Shared Function GetSettingsStore(Optional ByVal FilePath As String = Nothing) As XmlServerSettingStore
            If String.IsNullOrEmpty(FilePath) Then FilePath = GetFilePath()
            Dim store = XmlServerSettingStore.Load(FilePath)
            ' Keeps the stored server version in step with the running Server assembly.
            If store.UpdateInfo.ServerCurrentVersion <> GetVersionNumber(Of Server)() Then
                store.UpdateInfo.ServerCurrentVersion = GetVersionNumber(Of Server)()
                store.Save()
            End If
            ' A proposed client version above zero is applied once: for example, proposed 12
            ' becomes current 12 and proposed is reset to 0.
            If store.UpdateInfo.ProposedClientVersion > 0 Then
                store.UpdateInfo.ClientCurrentVersion = store.UpdateInfo.ProposedClientVersion
                store.UpdateInfo.ProposedClientVersion = 0
                store.Save()
            End If
            Dim CurrentVersionNumber = store.UpdateInfo.ServerCurrentVersion
            If store.UpdateInfo.ClientCurrentVersion > CurrentVersionNumber Then CurrentVersionNumber = store.UpdateInfo.ClientCurrentVersion
            ' This save runs unconditionally, so every call writes the file.
            store.Save()
            Return store
        End Function

        ''' <summary>
        ''' Wraps the store loaded from the default path in a new cache.
        ''' </summary>
        Public Shared Function GetCachedSettingsStore() As CachedServerSettingStore
            Dim store = GetSettingsStore()
            Return New CachedServerSettingStore(store)
        End Function

    End Class

End Namespace
