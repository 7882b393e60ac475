Imports Expand.Core.CommonModule
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports Expand.Core.Setting

Namespace Communication.Services.Win
    Public Class ServerSettingHelper
        Public Shared Function GetFilePath() As String
            Return Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "ExpandBmsService.settingdata")
        End Function

        Public Shared Function GetSettingsStore(Optional ByVal FilePath As String = Nothing) As XmlServerSettingStore
            If String.IsNullOrEmpty(FilePath) Then FilePath = GetFilePath()
            Dim s = XmlServerSettingStore.Load(FilePath)
            If s.UpdateInfo.ServerCurrentVersion <> GetVersionNumber(Of Server)() Then
                s.UpdateInfo.ServerCurrentVersion = GetVersionNumber(Of Server)()
                s.Save()
            End If
            If s.UpdateInfo.ProposedClientVersion > 0 Then
                s.UpdateInfo.ClientCurrentVersion = s.UpdateInfo.ProposedClientVersion
                s.UpdateInfo.ProposedClientVersion = 0
                s.Save()
            End If
            Dim CurrentVersionNumber = s.UpdateInfo.ServerCurrentVersion
            If s.UpdateInfo.ClientCurrentVersion > CurrentVersionNumber Then CurrentVersionNumber = s.UpdateInfo.ClientCurrentVersion
            s.Save()
            Return s
        End Function

        Public Shared Function GetCachedSettingsStore() As CachedServerSettingStore
            Dim store = GetSettingsStore()
            Return New CachedServerSettingStore(store)
        End Function

    End Class

End Namespace
