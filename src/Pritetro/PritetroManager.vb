Imports System.IO
Imports System.Xml.Serialization

Namespace Pritetro

    ''' <summary>
    ''' Reads and writes PRITETRO databases. A database is a folder under the data storage path
    ''' holding the file pritetro.xml.
    ''' </summary>
    Public Class PritetroManager

        Public Const DataFileName As String = "pritetro.xml"
        ''' <summary>
        ''' Built once for the database type and shared by every manager instance, so no manager
        ''' pays again for creating a serializer.
        ''' </summary>
        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(PritetroDatabase))
        ''' <summary>
        ''' Guards each load-change-save cycle of this instance, so two concurrent updates cannot
        ''' both read the old file and have the later save drop the earlier change. It locks only
        ''' this instance, so two managers on the same path do not exclude each other.
        ''' </summary>
        Private ReadOnly fLock As New Object

        Public Sub New(dataStoragePath As String)
            ServerPath = dataStoragePath
        End Sub

        Public ReadOnly Property ServerPath As String

        Private Function DataFile(database As String) As String
            ' For example, ServerPath "D:\Data" and database "Shop1" give
            ' "D:\Data\Shop1\pritetro.xml".
            Return Path.Combine(ServerPath, database, DataFileName)
        End Function

        Public Function Exists(database As String) As Boolean
            Return Directory.Exists(Path.Combine(ServerPath, database))
        End Function

        Private Function Load(database As String) As PritetroDatabase
            ' An unknown database folder throws here, so every public method that loads data
            ' throws DirectoryNotFoundException for it.
            If Not Exists(database) Then Throw New DirectoryNotFoundException("PRITETRO database not found: " & database)
            ' A folder without the file reads as an empty database, and the first update creates
            ' the file through Save.
            If Not File.Exists(DataFile(database)) Then Return New PritetroDatabase
            Using stream = File.OpenRead(DataFile(database))
                Return CType(Serializer.Deserialize(stream), PritetroDatabase)
            End Using
        End Function

        Private Sub Save(database As String, data As PritetroDatabase)
            ' File.Create replaces the whole file, so the data passed must be the complete
            ' database, loaded under the same lock.
            Using stream = File.Create(DataFile(database))
                Serializer.Serialize(stream, data)
            End Using
        End Sub

        Public Function SetVendor(database As String, vendors As Integer()) As Boolean
            SyncLock fLock
                Dim data = Load(database)
                ' Replaces the whole vendor list. Failures surface as exceptions, so the method
                ' returns True whenever it returns at all.
                data.Lookups.Vendors = vendors
                Save(database, data)
                Return True
            End SyncLock
        End Function

        Public Function GetLookups(database As String) As PRITETROLookups
            SyncLock fLock
                Return Load(database).Lookups
            End SyncLock
        End Function

        Public Function GetSiteParts(database As String, siteId As Integer) As PartInfo()
            SyncLock fLock
                ' Each read reloads the file and deserializes new objects, so changing a returned
                ' object alters nothing stored until it is passed to an update method.
                Return Load(database).Parts.Where(Function(p) p.SiteID = siteId).ToArray
            End SyncLock
        End Function

        Public Function GetSaleData(database As String, siteId As Integer) As SaleInfo
            SyncLock fLock
                ' Nothing when the site has no sale figures.
                Return Load(database).Sales.FirstOrDefault(Function(s) s.SiteID = siteId)
            End SyncLock
        End Function

        ''' <summary>
        ''' Stores the client; a client with ID 0 is added under the next free ID. Returns the ID.
        ''' </summary>
        Public Function UpdateClient(database As String, client As Client) As Integer
            SyncLock fLock
                Dim data = Load(database)
                If client.ID = 0 Then
                    ' The new ID is one above the highest: IDs 1, 4 and 7 give 8, and an empty
                    ' list gives 1. Gaps are never reused, and the caller's own client object
                    ' receives the ID.
                    client.ID = If(data.Clients.Count = 0, 1, data.Clients.Max(Function(c) c.ID) + 1)
                Else
                    ' Any stored client with this ID is replaced; if none exists, the client is
                    ' added under the given ID. Either way, the stored client moves to the end of
                    ' the list.
                    data.Clients.RemoveAll(Function(c) c.ID = client.ID)
                End If
                data.Clients.Add(client)
                Save(database, data)
                Return client.ID
            End SyncLock
        End Function

        ''' <summary>
        ''' The clients whose name contains the search text (any case); all clients for an empty search.
        ''' </summary>
        Public Function GetClients(database As String, search As String) As Client()
            SyncLock fLock
                ' A null or empty search returns every client. A client without a name never
                ' matches a non-empty search. For example, "smi" matches "John Smith".
                Return Load(database).Clients.Where(Function(c) String.IsNullOrEmpty(search) OrElse
                    (c.Name IsNot Nothing AndAlso c.Name.IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0)).ToArray
            End SyncLock
        End Function

        Public Function GetClient(database As String, clientId As Integer) As Client
            SyncLock fLock
                ' Nothing when no client has this ID.
                Return Load(database).Clients.FirstOrDefault(Function(c) c.ID = clientId)
            End SyncLock
        End Function

        Public Function GetOrders(database As String, clientId As Integer) As Order()
            SyncLock fLock
                Return Load(database).Orders.Where(Function(o) o.ClientID = clientId).ToArray
            End SyncLock
        End Function

        Public Function GetSites(database As String, orderId As Integer) As Site()
            SyncLock fLock
                Return Load(database).Sites.Where(Function(s) s.OrderID = orderId).ToArray
            End SyncLock
        End Function

    End Class

End Namespace
