Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared cache and adapter for the global DOP and COP floor masks of the sites (table KONEGlobalMask), keyed by Site_ID.
''' </summary>
Friend Class KONEGlobalMask

    ''' <summary>
    ''' Names both the database table and the shared ds entry that every member below reaches by
    ''' name.
    ''' </summary>
    Private Shared tableName As String = "KONEGlobalMask"
    ''' <summary>
    ''' An empty column set means the schema could not be read when the class was first used;
    ''' Populate then tries FillSchema again before it loads anything.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Field initializers run before the Shared Sub New body, so this adapter exists first. It has
    ''' no SelectCommand: Populate reads with a command of its own.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' The insert sends no RowVersion. The trailing SELECT returns the value the database
        ' assigned, so the row can hold it for its next update.
        insertCommand.CommandText = "INSERT INTO KONEGlobalMask (ID, Site_ID, [Type], [FloorNumber], [State]) VALUES (@ID, @Site_ID, @Type, @FloorNumber, @State); SELECT [RowVersion] FROM KONEGlobalMask WHERE ID = @ID"
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FloorNumber", DbDataType.Int, 4, "FloorNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@State", DbDataType.Int, 4, "State", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        ' Matching on the original RowVersion as well as the ID makes the update hit no row when
        ' someone else changed the mask after it was loaded. Site_ID is not in the SET list, so a
        ' saved mask stays with its site.
        updateCommand.CommandText = "UPDATE KONEGlobalMask SET [Type] = @Type, [FloorNumber] = @FloorNumber, [State] = @State WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; SELECT [RowVersion] FROM KONEGlobalMask WHERE ID = @Original_ID"
        updateCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FloorNumber", DbDataType.Int, 4, "FloorNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@State", DbDataType.Int, 4, "State", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This reads the Original version. After a Populate with keepChanges, Merge puts the
        ' freshly fetched RowVersion there while the edited values stay current, so the check runs
        ' against the latest stored copy.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        ' The delete tests the ID alone, with no RowVersion, so a mask changed elsewhere since it
        ' was read is still deleted.
        deleteCommand.CommandText = "DELETE FROM KONEGlobalMask WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function

    ''' <summary>
    ''' Reloads the rows of the owner. Stored rows replace the cached ones (with keepChanges the
    ''' locally modified rows keep their edits); cached rows no longer stored leave the cache,
    ''' except unsaved new ones.
    ''' </summary>
    Public Shared Sub Populate(ByVal ownerID As Guid, Optional ByVal keepChanges As Boolean = False)
        ' With no database or no schema, the cache is left exactly as it was and the caller gets
        ' no sign of it.
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone copies the columns and the primary key but no rows; Rows.Find below needs that
        ' key.
        Dim fetched As DataTable = ds.Tables(tableName).Clone()
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Exit Sub
            Using command As DbCommand = GetNewCommand("SELECT * FROM KONEGlobalMask WHERE Site_ID = @Owner_ID", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@Owner_ID", DbDataType.UniqueIdentifier, ownerID))
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                    ' The read happens outside the lock, so other threads can use the cache while
                    ' the query runs.
                    adapter.Fill(fetched)
                End Using
            End Using
        End Using

        SyncLock ds.Tables(tableName)
            ' ToList snapshots the candidates first, because removing rows while enumerating the
            ' live collection would throw. Added rows are skipped because they were never stored,
            ' and Deleted rows because their removal waits for Save. A locally Modified row that
            ' is missing from fetched is dropped without notice.
            For Each row As DataRow In ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Added AndAlso Object.Equals(r("Site_ID"), ownerID)).ToList()
                If fetched.Rows.Find(row("ID")) Is Nothing Then ds.Tables(tableName).Rows.Remove(row)
            Next
            ' Merge pairs rows by primary key. Example: a cached State of 1 is edited to 2 while
            ' the stored State is now 3. With keepChanges, the row keeps 2 as current and takes 3
            ' as original; without it, 3 replaces the edit. Columns unknown to the cache are
            ' ignored.
            ds.Tables(tableName).Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The cached rows of the owner.
    ''' </summary>
    Public Shared Function GetRows(ByVal ownerID As Guid) As IEnumerable(Of DataRow)
        ' Unlike Populate's removal pass, this includes unsaved Added rows, and the list is a
        ' snapshot taken without the lock. Object.Equals compares the boxed Guid by value, and a
        ' DBNull Site_ID never matches.
        Return ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Site_ID"), ownerID)).ToList()
    End Function

    Public Shared Function GetMaxRowVersion(ByVal ownerID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Site_ID", ownerID)
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

End Class
End Namespace
