Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports Expand.Data.Objects

Namespace Data.Db
    ''' <summary>
    ''' A site's database: the SQLite store named by the connection string
    ''' ("Data Source=/path/file.db") and a data layer for the persistent classes over it.
    ''' </summary>
    Public Class DbLayer
        Implements ISessionCreator

        Private ReadOnly fDatastore As IDataStore
        Private ReadOnly fDataLayer As ThreadSafeDataLayer

        ''' <param name="createDatabase">True: the database file and the tables of the persistent
        ''' classes are created when missing; False: they must exist.</param>
        ''' <param name="schemaOnly">True: only missing tables are created (the database must
        ''' exist).</param>
        Public Sub New(connectionString As String, createDatabase As Boolean, schemaOnly As Boolean)
            Dim autoCreate As AutoCreateOption
            If schemaOnly Then
                autoCreate = AutoCreateOption.SchemaOnly
            ElseIf createDatabase Then
                autoCreate = AutoCreateOption.DatabaseAndSchema
            Else
                autoCreate = AutoCreateOption.SchemaAlreadyExists
            End If
            fDatastore = New SqliteDataStore(connectionString, autoCreate)
            fDataLayer = DatalayerHelper.GetDataLayer(Of BaseObject)(fDatastore)
        End Sub

        Public ReadOnly Property Datastore As IDataStore
            Get
                Return fDatastore
            End Get
        End Property

        Public ReadOnly Property DataLayer As ThreadSafeDataLayer Implements ISessionCreator.DataLayer
            Get
                Return fDataLayer
            End Get
        End Property

        ''' <summary>
        ''' A session of the system user (-1).
        ''' </summary>
        Public Function GetSession() As ExpandSession
            Return New ExpandSession(-1, fDataLayer)
        End Function

        Public Function CreateSession() As ExpandSession Implements ISessionCreator.CreateSession
            Return GetSession()
        End Function

        Public Function CreateSession(userId As Integer) As ExpandSession Implements ISessionCreator.CreateSession
            Return New ExpandSession(userId, fDataLayer)
        End Function

    End Class
End Namespace
