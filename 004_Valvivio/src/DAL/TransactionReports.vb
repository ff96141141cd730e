Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' Shared cache of the TransactionReport rows: the stored transaction reports of the installation
''' (name, period and options); their filters are kept by DAL.TransactionReportFilter. The class is
''' not named after the table: inside this namespace that name would hide the TransactionReport
''' class the agent runs.
''' </summary>
Friend Class TransactionReports

    Private Shared tableName As String = "TransactionReport"
    ''' <summary>
    ''' Assigned in the shared constructor; a table with no columns means the schema has not been
    ''' read, and Populate and Rows both test Columns.Count for that case.
    ''' </summary>
    Private Shared table As DataTable
    ' Shared fields initialize in textual order: CreateDataAdapter reads Columns.
    Private Shared ReadOnly Columns As String() = {"Name", "FromDate", "ToDate", "IncludeGraph", "IncludeReportSettings", "PrintMiddleName", "IncludeCategory", "SelectedTimeOnly", "LastUpdate", "LastUpdateBy"}
    ''' <summary>
    ''' Built once while the shared fields initialize, after Columns. Every Populate and Save goes
    ''' through this one adapter, so its SelectCommand and that command's connection are shared by
    ''' all callers.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Maps each name in Columns to its parameter by name. Name is NVarChar(50), the two period
    ''' bounds and LastUpdate are DateTime, and LastUpdateBy is a Guid. Anything else falls to Bit,
    ''' so a non-boolean column added to Columns needs its own Case here. The parameter name is the
    ''' column name with @, matching the placeholders built in CreateDataAdapter.
    ''' </summary>
    Private Shared Function NewParameter(ByVal column As String, ByVal version As DataRowVersion) As DbParameter
        Select Case column
            Case "Name"
                Return CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", version, True, ParameterDirection.Input)
            Case "FromDate", "ToDate", "LastUpdate"
                Return CreateParameter("@" & column, DbDataType.DateTime, 8, column, version, True, ParameterDirection.Input)
            Case "LastUpdateBy"
                Return CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", version, True, ParameterDirection.Input)
            Case Else
                Return CreateParameter("@" & column, DbDataType.Bit, 1, column, version, True, ParameterDirection.Input)
        End Select
    End Function

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        ' There is no filter, so each Populate reloads the whole table.
        selectCommand.CommandText = "SELECT * FROM TransactionReport"
        selectCommand.Connection = GetNewConnection()
        adapter.SelectCommand = selectCommand

        ' The inserted and updated rows read their new RowVersion back.
        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' ID is listed apart from Columns because only the insert sets it. Both lists come from
        ' the same array in the same order (Name becomes @Name), so the text stays in step with
        ' the parameters added below.
        insertCommand.CommandText = String.Format("INSERT INTO TransactionReport (ID, {0}) VALUES (@ID, {1}); SELECT [RowVersion] FROM TransactionReport WHERE ID = @ID",
                                                  String.Join(", ", Columns), String.Join(", ", Columns.Select(Function(x) "@" & x)))
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        For Each column As String In Columns
            insertCommand.Parameters.Add(NewParameter(column, DataRowVersion.Current))
        Next
        adapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' Matching on the original ID and RowVersion makes a row changed in the database since
        ' loading affect no rows, which the adapter reports as a concurrency violation. The SET
        ' list never touches ID, so the trailing SELECT can still use @Original_ID.
        updateCommand.CommandText = String.Format("UPDATE TransactionReport SET {0} WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; SELECT [RowVersion] FROM TransactionReport WHERE ID = @Original_ID",
                                                  String.Join(", ", Columns.Select(Function(x) String.Format("{0} = @{0}", x))))
        For Each column As String In Columns
            updateCommand.Parameters.Add(NewParameter(column, DataRowVersion.Current))
        Next
        ' Original versions bind the key and stamp the row had when it was read, not its edited
        ' values.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
        ' The delete takes the same RowVersion check as the update.
        deleteCommand.CommandText = "DELETE FROM TransactionReport WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Reloads all reports; reports gone from the database leave the cache, except unsaved ones.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False)
        ' Without a database or a schema, the cache is left as it is.
        If Not DatabaseState.CanConnect Then Return
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

        ' The query fills a clone with the same schema and primary key, so the live table is
        ' locked only for the short compare-and-merge step below.
        Dim source As DataTable = table.Clone()
        ' The lock keeps two callers from using the shared command and connection at once.
        SyncLock theAdapter.SelectCommand
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return
            Try
                ' A failing Fill still closes the connection in Finally, and the exception reaches
                ' the caller before the cache is touched.
                theAdapter.Fill(source)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        SyncLock table
            ' ToArray takes a snapshot, so rows can be removed while looping.
            For Each row As DataRow In table.Rows.Cast(Of DataRow)().ToArray()
                ' Added rows are not in the database yet and Deleted rows still await their
                ' DELETE, so neither is judged by the fresh result.
                If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Deleted Then Continue For
                If source.Rows.Find(row("ID")) Is Nothing Then table.Rows.Remove(row)
            Next
            ' With keepChanges True, local edits of a merged row survive; with False, the database
            ' values overwrite them. MissingSchemaAction.Ignore drops columns the cache lacks.
            ds.Merge(source.Rows.Cast(Of DataRow)().ToArray(), keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The cached reports that are not deleted.
    ''' </summary>
    Public Shared Function Rows() As IEnumerable(Of DataRow)
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of DataRow)()
        ' The query is deferred: it reads the table when enumerated, outside the lock Populate
        ' takes.
        Return From row As DataRow In table Where row.RowState <> DataRowState.Deleted Select row
    End Function

    ''' <summary>
    ''' The names of the scheduled tasks that run the report.
    ''' </summary>
    Public Shared Function GetScheduledTaskNames(ByVal reportID As Guid) As List(Of String)
        Dim names As New List(Of String)
        ' Callers get an empty list rather than Nothing when the database is unreachable.
        If Not DatabaseState.CanConnect Then Return names

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return names
            Using command As DbCommand = GetNewCommand("SELECT Name FROM ScheduledTask WHERE TransactionReport_ID = @TransactionReport_ID", connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@TransactionReport_ID", DbDataType.UniqueIdentifier, 16, reportID))
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        names.Add(reader("Name").ToString)
                    End While
                End Using
            End Using
        End Using
        Return names
    End Function

    Public Shared Function Create() As DataRow
        ' CreateRow can return Nothing, and only a real row is added to the table.
        Dim row As DataRow = CreateRow(tableName)
        If row IsNot Nothing Then AddRow(row, tableName)
        Return row
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' The write goes through the shared adapter, so the concurrency checks of its update and
        ' delete apply.
        SaveRow(tableName, row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' This looks only in the cache and never queries the database; it returns Nothing when the
        ' ID is not cached.
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

End Class

End Namespace
