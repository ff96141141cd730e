Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared cache and adapter for the Present3 settings of the readers (table Present3).
''' </summary>
Friend Class Present3

    ''' <summary>
    ''' The key under which Populate and GetPresent3 find this cache in ds, and the name that Create
    ''' and Add pass on.
    ''' </summary>
    Private Shared tableName As String = "Present3"
    Private Shared table As DataTable
    ''' <summary>
    ''' The adapter is built once, when the type initializes, and every Save call reuses it.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreatePresent3DataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreatePresent3DataAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        insertCommand.CommandText = "InsertPresent3"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Mode", DbDataType.Int, 4, "Mode", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdatePresent3"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Mode", DbDataType.Int, 4, "Mode", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Update takes Mode from the current version of the row, but takes ID and RowVersion from
        ' the original version. The procedure therefore receives the row as it was loaded, with
        ' the 8-byte version read at that time.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        ' The delete matches on the original ID alone and does not check RowVersion. It runs as
        ' text because its CommandType keeps its default value.
        deleteCommand.CommandText = "DELETE FROM Present3 WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function

    ''' <summary>
    ''' Loads the Present3 row into the cache; a row with local changes keeps them when
    ''' keepChanges is set.
    ''' </summary>
    Public Shared Sub Populate(ByVal present3ID As Guid, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone copies only the schema. The fetch fills an empty private table, and the shared
        ' table changes only at the merge below.
        Dim fetched As DataTable = ds.Tables(tableName).Clone()
        Using connection As DbConnection = GetNewConnection()
            ' If the connection cannot be opened, the cache stays as it was, just as with the two
            ' checks above.
            If Not OpenConnection(connection) Then Exit Sub
            Using command As DbCommand = GetNewCommand("SELECT * FROM Present3 WHERE ID = @ID", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, present3ID))
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                    adapter.Fill(fetched)
                End Using
            End Using
        End Using
        ' The lock serializes merges into the shared table, while the database round trip stays
        ' outside the lock.
        SyncLock ds.Tables(tableName)
            ' Merge matches rows by primary key. Example: a cached row's Mode was changed locally
            ' from 2 to 3, and the database still holds 2. With keepChanges True, the row keeps 3
            ' as its current value and takes 2 as its original. With False, the fetched 2
            ' overwrites the 3. A cached row that the fetch does not return stays in the cache,
            ' and extra fetched columns are dropped.
            ds.Tables(tableName).Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The reader's Present3, loaded by its ID; Nothing when no such row is stored.
    ''' </summary>
    Public Shared Function GetPresent3(ByVal present3ID As Guid, ByVal reader As Global.Valvivio.Reader) As Global.Valvivio.Present3
        ' Each call queries the database first. If it cannot connect, the lookup below still
        ' answers from whatever the cache already holds.
        Populate(present3ID)
        If table.Columns.Count = 0 Then Return Nothing
        Dim row As DataRow = ds.Tables(tableName).Rows.Find(present3ID)
        If row Is Nothing Then Return Nothing
        Return New Global.Valvivio.Present3(row, reader)
    End Function

    ''' <summary>
    ''' This does not add the row to the shared table; Add does that.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' The write uses the shared adapter inside the caller's transaction, so the caller commits or
    ''' rolls back.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

End Class
End Namespace
