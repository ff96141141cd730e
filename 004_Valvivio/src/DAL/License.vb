' Keeps the License table in the dataset ds in step with the database and exposes it as License
' objects. One shared adapter is built when the type initializes. It selects every row, inserts
' and updates through stored procedures, and deletes by original ID and RowVersion. Populate reads
' a fresh copy, reconciles it with the rows already loaded, merges it, and raises events for rows
' that appeared or vanished. The two query functions call Populate first and then filter by
' license type, while Save attaches new rows before passing them to the shared save routine.
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.DbExtensions.DatabaseState
Namespace DAL
Friend Class License
  Public Shared Event LicenseAdded(ByVal row As DataRow)
  Public Shared Event LicenseRemoved(ByVal id As Guid)
  ''' <summary>
  ''' The handler receives a detached copy holding the values last loaded, not the row in the table.
  ''' </summary>
  Public Shared Event ModifiedLicenseRemoved(ByVal id As DataRow)
#Region " Dataset creation code "
  ''' <summary>
  ''' Shared fields initialize in declaration order, so this name must be declared before table,
  ''' whose initializer reads it.
  ''' </summary>
  Private Shared ReadOnly tableName As String = "License"

  Private Shared ReadOnly theAdapter As DbDataAdapter = CreateLicenseDataAdapter()
  Private Shared ReadOnly table As DataTable = CreateTableAndFillSchema(tableName)

  Private Shared Function CreateLicenseDataAdapter() As DbDataAdapter

    Dim adapter As DbDataAdapter = GetNewDataAdapter()

    Dim selectCommand As DbCommand = GetNewCommand(90)
    Dim insertCommand As DbCommand = GetNewCommand(90)
    Dim updateCommand As DbCommand = GetNewCommand(90)
    Dim deleteCommand As DbCommand = GetNewCommand(90)

    ' ****** Select Command *******

    selectCommand.CommandText = "SELECT * " & _
            "FROM License Order By [LicenseType]"

    selectCommand.Connection = GetNewConnectionNoSQLServerCheck()

    adapter.SelectCommand = selectCommand

    ' ****** Insert Command *******

    insertCommand.CommandText = "InsertLicense"
    insertCommand.CommandType = CommandType.StoredProcedure

    ' Insert parameters read the Current version of each mapped column when the adapter processes
    ' an Added row.
    insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@LicenseValue", DbDataType.NVarChar, 50, "LicenseValue", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@IsRegistered", DbDataType.Bit, 1, "IsRegistered", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@LicenseType", DbDataType.Int, 4, "LicenseType", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@DateCreated", DbDataType.DateTime, 8, "DateCreated", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))


    insertCommand.Connection = GetNewConnectionNoSQLServerCheck()

    adapter.InsertCommand = insertCommand

    ' ****** Update Command *******

    updateCommand.CommandText = "UpdateLicense"
    updateCommand.CommandType = CommandType.StoredProcedure

    ' Only four editable columns are sent; the key and RowVersion use the Original version, the
    ' values as last read from the database.
    updateCommand.Parameters.Add(CreateParameter("@LicenseValue", DbDataType.NVarChar, 50, "LicenseValue", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@IsRegistered", DbDataType.Bit, 1, "IsRegistered", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

    adapter.UpdateCommand = updateCommand

    ' ****** Delete Command *******

    deleteCommand.CommandText = "Delete FROM License WHERE  [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion AND [IsRegistered] = 0"
    deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

    deleteCommand.Connection = GetNewConnectionNoSQLServerCheck()

    adapter.DeleteCommand = deleteCommand

    Return adapter
  End Function
#End Region

  Friend Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
    ' When the database is marked unreachable the table is left exactly as it was.
    If Not DatabaseState.CanConnect Then Exit Sub

    ' The schema is retried here if the initial fill produced no columns.
    If table.Columns.Count = 0 Then
      If Not FillSchema(table) Then Exit Sub
    End If

    ' Clone copies the schema and key without data, so Rows.Find on tempTable can look rows up by
    ' ID.
    Dim tempTable As DataTable = ds.Tables(tableName).Clone

    ' The select command owns one connection, so the lock keeps two threads from opening or
    ' closing it at the same time.
    SyncLock theAdapter.SelectCommand

      Try
        theAdapter.SelectCommand.Connection.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString)
        DatabaseState.CanConnect = False
        Exit Sub
      End Try

      theAdapter.Fill(tempTable)

      theAdapter.SelectCommand.Connection.Close()

    End SyncLock


    ' This is a deferred query over the live table; the ToArray calls below take snapshots so rows
    ' can be removed while looping.
    Dim loadedRows = ds.Tables(tableName).AsEnumerable().Select(Function(r) r)

    ' A modified row that is no longer in the database is not removed; listeners get a copy so
    ' they can deal with the lost edit.
    If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
      For Each row In loadedRows.Where(Function(r) modifiedIDs.Contains(r.Item("ID"))).ToArray

        If tempTable.Rows.Find(row.Item("ID")) Is Nothing Then
          Dim backupRow As DataRow = ds.Tables(tableName).NewRow

          For Each x In ds.Tables(tableName).Columns
            backupRow.Item(x) = row.Item(x)
          Next

          RaiseEvent ModifiedLicenseRemoved(backupRow)
        End If
      Next
    End If

    For Each row In loadedRows.ToArray

      ' Added rows are skipped because they have not been saved yet, so their absence from the
      ' fresh read is expected.
      If tempTable.Rows.Find(row.Item("ID")) Is Nothing And Not row.RowState = DataRowState.Added Then

        ' Unregistered rows are dropped locally after the event; registered rows stay, and only a
        ' copy is reported.
        If Not row.Item("IsRegistered") Then
          RaiseEvent LicenseRemoved(row.Item("ID"))
          ds.Tables(tableName).Rows.Remove(row)
        Else
          Dim backupRow As DataRow = ds.Tables(tableName).NewRow
          For Each x In ds.Tables(tableName).Columns
            backupRow.Item(x) = row.Item(x)
          Next

          RaiseEvent ModifiedLicenseRemoved(backupRow)
        End If
      End If

    Next

    Dim allNewRows As New List(Of DataRow)(tempTable.AsEnumerable())

    Dim rowsWithChangesNoConflict As New List(Of DataRow)
    Dim notLoadedIDs As New List(Of Guid)

    ' Each fetched row is sorted: IDs not yet loaded are noted for LicenseAdded, and with
    ' keepChanges, rows whose local copy is Unchanged are set apart.
    For Each tempRow In allNewRows.ToArray

      Dim matchID As Guid = tempRow.Item("ID")

      Dim currentRow = loadedRows.FirstOrDefault(Function(r) r.Item("ID").Equals(matchID))

      If currentRow Is Nothing Then
        notLoadedIDs.Add(matchID)
      Else
        ' Example: keepChanges is True, local row A is Unchanged and B is Modified. Fetched A goes
        ' to the no-conflict list and merges with preserveChanges False, so database values
        ' replace it. Fetched B stays in allNewRows and merges with preserveChanges True, so the
        ' local edits survive. With keepChanges False, every row merges overwriting.
        If keepChanges AndAlso currentRow.RowState = DataRowState.Unchanged Then
          rowsWithChangesNoConflict.Add(tempRow)
          allNewRows.Remove(tempRow)
        End If
      End If

    Next

    ' Both merges run under one lock on the table so another thread cannot see a half-merged
    ' state.
    SyncLock ds.Tables(tableName)
      If rowsWithChangesNoConflict.Count > 0 Then ds.Merge(rowsWithChangesNoConflict.ToArray, False, MissingSchemaAction.Ignore)

      If allNewRows.Count > 0 Then ds.Merge(allNewRows.ToArray, keepChanges, MissingSchemaAction.Ignore)

    End SyncLock

    ' LicenseAdded is raised only after merging, so the handler gets the row now held in the
    ' table, found by its ID.
    For Each nlid In notLoadedIDs
      Dim row As DataRow = ds.Tables(tableName).Rows.Find(nlid)

      If row IsNot Nothing Then RaiseEvent LicenseAdded(row)
    Next

  End Sub

  Public Shared Function GetLicenses() As IEnumerable(Of Valvivio.License)
    Populate()
    ' Populate can exit before a schema exists; the caller then gets an empty sequence instead of
    ' a column lookup failure.
    If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.License)
    ' The filter is lazy, so it runs against the table as it is when the caller enumerates, and
    ' each enumeration builds new License objects.
    Dim results = ds.Tables(tableName).AsEnumerable.Where(Function(row) _
                                                                    (row.Item("LicenseType") = LicenseType.Basic Or _
                                                                    row.Item("LicenseType") = LicenseType.Enterprise Or _
                                                                    row.Item("LicenseType") = LicenseType.Web Or _
                                                                    row.Item("LicenseType") = LicenseType.Video Or _
                                                                    row.Item("LicenseType") = LicenseType.SDK Or _
                                                                    row.Item("LicenseType") = LicenseType.ActiveDirectory Or _
                                                                    row.Item("LicenseType") = LicenseType.Intrusion Or _
                                                                    row.Item("LicenseType") = LicenseType.CardScanning Or _
                                                                    row.Item("LicenseType") = LicenseType.FullSQL))


    Return results.Select(Function(row) New Valvivio.License(row))
  End Function
  Public Shared Function GetAdditionalLicenses() As IEnumerable(Of Valvivio.License)
    Populate()
    If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.License)
    ' This is the second group of license types; a type listed in neither filter is returned by
    ' neither function.
    Dim results = ds.Tables(tableName).AsEnumerable.Where(Function(row) _
                                                              (row.Item("LicenseType") = LicenseType.AdditionalSingleClient Or _
                                                              row.Item("LicenseType") = LicenseType.AdditionalFivePackClient Or _
                                                              row.Item("LicenseType") = LicenseType.AdditionalTenPackClient Or _
                                                              row.Item("LicenseType") = LicenseType.EnterpriseSingleClient Or _
                                                              row.Item("LicenseType") = LicenseType.EnterpriseFivePackClient Or _
                                                              row.Item("LicenseType") = LicenseType.EnterpriseTenPackClient Or _
                                                              row.Item("LicenseType") = LicenseType.ReverseNetworkSingle Or _
                                                              row.Item("LicenseType") = LicenseType.ReverseNetworkFivePack Or _
                                                              row.Item("LicenseType") = LicenseType.ReverseNetworkTenPack))


    Return results.Select(Function(row) New Valvivio.License(row))
  End Function

  Public Shared Function Create() As DataRow

    Return CreateRow(tableName)

  End Function

  Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

    ' Only brand-new rows are attached: detached and never given an Original version. Rows already
    ' in the table or loaded from the database are not added twice.
    If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)

    Common.Save(row, theAdapter, transaction)

  End Sub

  Friend Shared Function GetMaxRowVersion() As Long
    Return Common.GetMaxRowVersion(tableName)
  End Function

  Friend Shared Sub UpdateBasicLicenseCreateDate()
    Try
      Using newConnection As DbConnection = GetNewConnection()
        newConnection.Open()

        ' Every row whose LicenseValue starts with the literal prefix gets the same fixed creation
        ' date; none of the in-memory rows are touched.
        Using command As DbCommand = GetNewCommand("UPDATE License SET DateCreated = @DateCreated WHERE LicenseValue LIKE 'AUR150%' ", newConnection, 90)

          command.Parameters.Add(CreateParameterWithValue("@DateCreated", DbDataType.DateTime, 8, New DateTime(1990, 1, 1)))

          command.ExecuteNonQuery()
        End Using

        newConnection.Close()
      End Using
    Catch ex As Exception
      ErrorManagement.LogError(ex.ToString)
      DatabaseState.CanConnect = False
    End Try
  End Sub
End Class
End Namespace
