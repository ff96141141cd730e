Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared cache and adapter for the floor masks of the KONE elevator panels (table KONEMask), keyed by Panel_ID.
''' </summary>
Friend Class KONEMask

    ''' <summary>
    ''' Names the database table and the shared ds entry that the members below reach by name.
    ''' </summary>
    Private Shared tableName As String = "KONEMask"
    ''' <summary>
    ''' Populate checks its column count. None means the schema was not read at first use, and
    ''' FillSchema is tried again.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Initialized before the Shared Sub New body runs. There is no SelectCommand; loading goes
    ''' through Populate's own command.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateAdapter()

    ''' <summary>
    ''' Raised for a locally modified row that a reload found deleted in the database.
    ''' </summary>
    Public Shared Event ModifiedMaskDeleted(ByVal row As DataRow)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' The trailing SELECT hands back the RowVersion the database set, so a later update can
        ' test against it.
        insertCommand.CommandText = "INSERT INTO KONEMask (ID, Panel_ID, [FloorNumber], [State]) VALUES (@ID, @Panel_ID, @FloorNumber, @State); SELECT [RowVersion] FROM KONEMask WHERE ID = @ID"
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FloorNumber", DbDataType.Int, 4, "FloorNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@State", DbDataType.Int, 4, "State", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        ' Matching on the original RowVersion as well as the ID makes an update of a mask changed
        ' elsewhere touch no row instead of overwriting it. Panel_ID is not updated, so Save
        ' cannot move a mask to another panel.
        updateCommand.CommandText = "UPDATE KONEMask SET [FloorNumber] = @FloorNumber, [State] = @State WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; SELECT [RowVersion] FROM KONEMask WHERE ID = @Original_ID"
        updateCommand.Parameters.Add(CreateParameter("@FloorNumber", DbDataType.Int, 4, "FloorNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@State", DbDataType.Int, 4, "State", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        ' Only the ID is tested, so a delete goes through even if the stored mask changed since it
        ' was read.
        deleteCommand.CommandText = "DELETE FROM KONEMask WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function

    ''' <summary>
    ''' Reloads the rows of the owner. Stored rows replace the cached ones (with keepChanges the
    ''' locally modified rows keep their edits); cached rows no longer stored leave the cache,
    ''' except unsaved new ones; a modified one is reported through ModifiedMaskDeleted.
    ''' </summary>
    Public Shared Sub Populate(ByVal ownerID As Guid, Optional ByVal keepChanges As Boolean = False)
        ' Both early exits leave the cache untouched and report nothing to the caller.
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' The clone carries the columns and the primary key but no rows; Rows.Find relies on that
        ' key.
        Dim fetched As DataTable = ds.Tables(tableName).Clone()
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Exit Sub
            Using command As DbCommand = GetNewCommand("SELECT * FROM KONEMask WHERE Panel_ID = @Owner_ID", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@Owner_ID", DbDataType.UniqueIdentifier, ownerID))
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                    ' The fill runs outside the SyncLock; only the cache update below holds the
                    ' lock.
                    adapter.Fill(fetched)
                End Using
            End Using
        End Using

        SyncLock ds.Tables(tableName)
            ' The list is a snapshot, so rows can be removed inside the loop. Never-saved Added
            ' rows and pending Deleted rows are left alone.
            For Each row As DataRow In ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Added AndAlso Object.Equals(r("Panel_ID"), ownerID)).ToList()
                If fetched.Rows.Find(row("ID")) Is Nothing Then
                    ' The event is raised before the removal, so handlers still find the row in
                    ' the table with its edited values; they run while the table lock is held.
                    ' Unchanged rows leave silently.
                    If row.RowState = DataRowState.Modified Then RaiseEvent ModifiedMaskDeleted(row)
                    ds.Tables(tableName).Rows.Remove(row)
                End If
            Next
            ' Rows are paired by primary key. With keepChanges, a Modified row keeps its current
            ' values and takes the fetched ones as original, so its next update checks the latest
            ' RowVersion. Otherwise the fetched values replace the edits.
            ds.Tables(tableName).Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The cached rows of the owner.
    ''' </summary>
    Public Shared Function GetRows(ByVal ownerID As Guid) As IEnumerable(Of DataRow)
        ' Unsaved Added rows are included. The result is a list copied without taking the lock,
        ' and a DBNull Panel_ID matches no owner.
        Return ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Panel_ID"), ownerID)).ToList()
    End Function

    Public Shared Function GetMaxRowVersion(ByVal ownerID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", ownerID)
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
