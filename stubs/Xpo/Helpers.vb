' Stand-in for DevExpress XPO (not served by any registry): the command channel of
' DevExpress.Xpo.Helpers (SQL text sent through a data store), written from the callers
' (BmsClient.vb Do, CoreService.vb/BmsService.vb ExecuteNonQuery/ExecuteQuery/ExecuteScalar).
Imports DevExpress.Xpo.DB

Namespace DevExpress.Xpo.Helpers

    ''' <summary>A data store that runs commands by name; args is the SQL text for the SQL commands.</summary>
    Public Interface ICommandChannel
        Function [Do](command As String, args As Object) As Object
    End Interface

    Public NotInheritable Class CommandChannelHelper
        ''' <summary>Runs SQL, returns the number of rows changed (Integer).</summary>
        Public Const Command_ExecuteNonQuerySQL As String = "DevExpress.Xpo.Helpers.CommandChannelHelper.ExecuteNonQuerySQL"
        ''' <summary>Runs SQL, returns a SelectedData with one result (rows of column values).</summary>
        Public Const Command_ExecuteQuerySQL As String = "DevExpress.Xpo.Helpers.CommandChannelHelper.ExecuteQuerySQL"
        ''' <summary>Runs SQL, returns the first column of the first row (Nothing when there is none).</summary>
        Public Const Command_ExecuteScalarSQL As String = "DevExpress.Xpo.Helpers.CommandChannelHelper.ExecuteScalarSQL"

        Private Sub New()
        End Sub

        Public Shared Function ExecuteNonQuery(dataStore As IDataStore, sql As String) As Integer
            Return CInt(GetChannel(dataStore).Do(Command_ExecuteNonQuerySQL, sql))
        End Function

        Public Shared Function ExecuteQuery(dataStore As IDataStore, sql As String) As SelectedData
            Return CType(GetChannel(dataStore).Do(Command_ExecuteQuerySQL, sql), SelectedData)
        End Function

        Public Shared Function ExecuteScalar(dataStore As IDataStore, sql As String) As Object
            Return GetChannel(dataStore).Do(Command_ExecuteScalarSQL, sql)
        End Function

        Private Shared Function GetChannel(dataStore As IDataStore) As ICommandChannel
            Dim channel = TryCast(dataStore, ICommandChannel)
            If channel Is Nothing Then Throw New NotSupportedException("The data store does not run SQL commands (it is not an ICommandChannel).")
            Return channel
        End Function
    End Class

End Namespace
