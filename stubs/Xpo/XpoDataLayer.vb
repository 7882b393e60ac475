' Stand-in for DevExpress XPO (not served by any registry): IDataLayer and ThreadSafeDataLayer, written
' from the callers in src (DatalayerHelper.GetDataLayer: New ThreadSafeDataLayer(store, assembly);
' sessions and units of work take it; Dispose). The layer passes statements to its IDataStore one
' call at a time and, on first use, creates the tables of the persistent classes of its assemblies
' unless the store says the schema already exists.
Imports System.Reflection
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    Public Interface IDataLayer
        Inherits IDisposable
        Function SelectData(ParamArray selects As SelectStatement()) As SelectedData
        Function ModifyData(ParamArray dmlStatements As ModificationStatement()) As ModificationResult
        Sub UpdateSchema()
    End Interface

    Public Class ThreadSafeDataLayer
        Implements IDataLayer

        Private ReadOnly fStore As IDataStore
        Private ReadOnly fAssemblies As Assembly()
        Private ReadOnly fDictionary As New XPDictionary()
        Private ReadOnly fLock As New Object()
        Private fSchemaChecked As Boolean

        ''' <summary>A layer over store for the persistent classes of the assemblies.</summary>
        Public Sub New(store As IDataStore, ParamArray assemblies As Assembly())
            fStore = store
            fAssemblies = If(assemblies, New Assembly() {})
        End Sub

        ''' <summary>Creates the tables (and missing columns) of all persistent classes of the assemblies.</summary>
        Public Sub UpdateSchema() Implements IDataLayer.UpdateSchema
            Dim tables = fDictionary.GetClassInfos(fAssemblies).Select(Function(ci) ci.Table).ToArray()
            SyncLock fLock
                fSchemaChecked = True
                fStore.UpdateSchema(False, tables)
            End SyncLock
        End Sub

        Private Sub EnsureSchema()
            If fSchemaChecked Then Return
            SyncLock fLock
                If fSchemaChecked Then Return
                fSchemaChecked = True
            End SyncLock
            If fStore.AutoCreateOption <> AutoCreateOption.SchemaAlreadyExists Then UpdateSchema()
        End Sub

        Public Function SelectData(ParamArray selects As SelectStatement()) As SelectedData Implements IDataLayer.SelectData
            EnsureSchema()
            SyncLock fLock
                Return fStore.SelectData(selects)
            End SyncLock
        End Function

        Public Function ModifyData(ParamArray dmlStatements As ModificationStatement()) As ModificationResult Implements IDataLayer.ModifyData
            EnsureSchema()
            SyncLock fLock
                Return fStore.ModifyData(dmlStatements)
            End SyncLock
        End Function

        ''' <summary>Ends the layer; the store belongs to whoever made it and stays open.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
