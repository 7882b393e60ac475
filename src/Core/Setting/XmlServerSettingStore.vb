Imports System.IO
Imports System.Xml.Serialization

Namespace Core.Setting
    ''' <summary>
    ''' The settings file of the server program (ExpandBmsService.settingdata), an XML document
    ''' written and read by XmlSerializer. Load remembers the path; Save writes back to it.
    ''' </summary>
    Public Class XmlServerSettingStore
        Implements IServerSettingStore

        ''' <summary>
        ''' Made once for the type and shared by Load and Save.
        ''' </summary>
        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(XmlServerSettingStore))
        ''' <summary>
        ''' Set only by Load. Save and Reload use it, so a store made with New has no path to write
        ''' to.
        ''' </summary>
        Private fFilePath As String

        Public Property UpdateInfo As New XmlBmsUpdateInfo Implements IServerSettingStore.UpdateInfo
        Public Property Service As New XmlServerWindowsServiceSetting Implements IServerSettingStore.Service
        Public Property Sites As New List(Of XmlServerSiteSetting) Implements IServerSettingStore.Sites

        Public Shared Function Load(Path As String) As XmlServerSettingStore
            Dim Store As XmlServerSettingStore
            ' A missing file, or XML that does not fit the type, throws here; nothing is caught.
            Using Reader As New StreamReader(Path)
                Store = DirectCast(Serializer.Deserialize(Reader), XmlServerSettingStore)
            End Using
            ' The serializer fills only public properties, so the path is set after reading.
            Store.fFilePath = Path
            Return Store
        End Function

        Public Sub Save()
            ' False overwrites the file instead of appending to it.
            Using Writer As New StreamWriter(fFilePath, False)
                Serializer.Serialize(Writer, Me)
            End Using
        End Sub

        ''' <summary>
        ''' Gives a new store read from the file; this instance and the sites it holds stay
        ''' unchanged.
        ''' </summary>
        Public Function Reload() As IServerSettingStore Implements IServerSettingStore.Reload
            Return Load(fFilePath)
        End Function
    End Class
End Namespace
