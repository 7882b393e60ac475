Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB

Namespace Data
    Public NotInheritable Class DatalayerHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A thread-safe data layer over store for the persistent classes of the assembly that
        ''' holds T; their tables are created when the store allows it.
        ''' </summary>
        Public Shared Function GetDataLayer(Of T)(store As IDataStore) As ThreadSafeDataLayer
            Return New ThreadSafeDataLayer(store, GetType(T).Assembly)
        End Function

    End Class
End Namespace
