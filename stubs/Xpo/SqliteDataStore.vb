' Stand-in for DevExpress XPO (not served by any registry): an IDataStore that runs the statements of
' DevExpress.Xpo.DB on a SQLite file through Microsoft.Data.Sqlite, written from the callers and the
' statement contract at the top of DB.vb.
Imports System.Globalization
Imports System.Text
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.Helpers
Imports Microsoft.Data.Sqlite

Namespace DevExpress.Xpo.DB

    Public Class SqliteDataStore
        Implements IDataStore, ICommandChannel, IDisposable

        Private ReadOnly fConnection As SqliteConnection
        Private ReadOnly fAutoCreateOption As AutoCreateOption
        Private ReadOnly fLock As New Object

        ''' <param name="connectionString">Microsoft.Data.Sqlite form, "Data Source=/path/file.db".</param>
        Public Sub New(connectionString As String, autoCreateOption As AutoCreateOption)
            fAutoCreateOption = autoCreateOption
            fConnection = New SqliteConnection(connectionString)
        End Sub

        Public ReadOnly Property AutoCreateOption As AutoCreateOption Implements IDataStore.AutoCreateOption
            Get
                Return fAutoCreateOption
            End Get
        End Property

        Public Function ModifyData(ParamArray dmlStatements As ModificationStatement()) As ModificationResult Implements IDataStore.ModifyData
            Throw New NotImplementedException()
        End Function

        Public Function SelectData(ParamArray selects As SelectStatement()) As SelectedData Implements IDataStore.SelectData
            Throw New NotImplementedException()
        End Function

        Public Function UpdateSchema(dontCreateIfFirstTableNotExist As Boolean, ParamArray tables As DBTable()) As UpdateSchemaResult Implements IDataStore.UpdateSchema
            Throw New NotImplementedException()
        End Function

        Public Function [Do](command As String, args As Object) As Object Implements ICommandChannel.Do
            Throw New NotImplementedException()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock fLock
                fConnection.Dispose()
            End SyncLock
        End Sub
    End Class

End Namespace
