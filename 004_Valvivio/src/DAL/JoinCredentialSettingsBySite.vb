' Keeps the CredentialSettingsBySite rows, which link a credential to a site, in step with the
' database and runs counting and check queries against that data. A shared constructor builds one
' data adapter and the table schema once. Populate and PopulateCredentialSettingsBySite pull fresh
' rows into a clone of ds.Tables(tableName), reconcile them with local rows and pending edits,
' merge them in, and raise the shared Added and Deleted events for rows that appeared or vanished.
' Save sends a row through the shared adapter inside the caller's transaction. The remaining
' functions read counts or strings straight from the database and never touch the cached rows.
#Region " Option Statements "

Option Explicit On
Option Infer On

#End Region

#Region " Imports "

Imports System.Data.Common
Imports System.Text
Imports Valvivio.Enums

#End Region

Namespace DAL

    Friend Class JoinCredentialSettingsBySite

#Region " Delegates "

        ''' <summary>
        ''' The added handler receives the merged DataRow itself, while the deleted and updated
        ''' handlers receive only the two key Guids.
        ''' </summary>
        Public Delegate Sub CredentialSettingAddedEventHandler(id As DataRow, e As EventArgs)
        Public Delegate Sub CredentialSettingDeletedEventHandler(CredID As Guid, SiteID As Guid, e As EventArgs)
        Public Delegate Sub CredentialSettingUpdatedEventHandler(id As Guid, siteID As Guid, e As EventArgs)

#End Region

#Region " Events "

        ''' <summary>
        ''' These events are Shared, so a handler stays attached until it is removed and hears about
        ''' changes for every credential and site. Populate and PopulateCredentialSettingsBySite
        ''' raise them after reconciling.
        ''' </summary>
        Public Shared Event CredentialSettingDeleted As CredentialSettingDeletedEventHandler
        Public Shared Event CredentialSettingAdded As CredentialSettingAddedEventHandler
        Public Shared Event CredentialSettingUpdated As CredentialSettingUpdatedEventHandler

#End Region

#Region " Fields "

        ''' <summary>
        ''' Names both the database table and the entry in ds.Tables, so every lookup and every
        ''' Select filter in this class depends on this string.
        ''' </summary>
        Protected Shared tableName As String = "CredentialSettingsBySite"


        Private Shared table As DataTable
        Protected Shared theAdapter As DbDataAdapter

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Runs once, before the first use of any shared member. The adapter is built first, then
        ''' the table schema.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateCredentialSettingsBySiteDataAdapter()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Builds the one adapter used for loading and saving. Select reads all columns for one
        ''' credential. Insert and update call stored procedures with current row values. Update and
        ''' delete name the row by its original Site_ID and Credential_ID plus its original
        ''' RowVersion, so a row changed by someone else since it was loaded is not matched.
        ''' </summary>
        Private Shared Function CreateCredentialSettingsBySiteDataAdapter() As DbDataAdapter

            Dim adapter As DbDataAdapter = GetNewDataAdapter()
            Dim selectCommand As DbCommand = GetNewCommand(90)
            Dim insertCommand As DbCommand = GetNewCommand(90)
            Dim updateCommand As DbCommand = GetNewCommand(90)
            Dim deleteCommand As DbCommand = GetNewCommand(90)

            'Select
            selectCommand.CommandText = "SELECT CSBS.* FROM   CredentialSettingsBySite CSBS WHERE  Credential_ID = @Credential_ID"
            ' Only the select command gets a connection of its own here. Populate opens it and
            ' closes it around each fill.
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            'Insert
            insertCommand.CommandText = "InsertCredentialSettingsBySite"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@IsTemporary", DbDataType.Bit, 1, "IsTemporary", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LimitedUses", DbDataType.Int, 4, "LimitedUses", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@OriginalLimitedUses", DbDataType.Int, 4, "OriginalLimitedUses", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ValidFrom", DbDataType.DateTime, 8, "ValidFrom", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ValidTo", DbDataType.DateTime, 8, "ValidTo", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TemporaryGroup_ID", DbDataType.UniqueIdentifier, 16, "TemporaryGroup_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            'Update
            updateCommand.CommandText = "UpdateCredentialSettingsBySite"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@IsTemporary", DbDataType.Bit, 1, "IsTemporary", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LimitedUses", DbDataType.Int, 4, "LimitedUses", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@OriginalLimitedUses", DbDataType.Int, 4, "OriginalLimitedUses", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@ValidFrom", DbDataType.DateTime, 8, "ValidFrom", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@ValidTo", DbDataType.DateTime, 8, "ValidTo", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@TemporaryGroup_ID", DbDataType.UniqueIdentifier, 16, "TemporaryGroup_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@CredentialNumber", DbDataType.Int, 4, "CredentialNumber", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' RowVersion is bound to the Original version. The value the row was loaded with is
            ' therefore the value compared in the database.
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            'Delete
            deleteCommand.CommandText = "DELETE FROM CredentialSettingsBySite WHERE  Site_ID = @Original_Site_ID AND Credential_ID = @Original_Credential_ID AND [RowVersion] = @Original_RowVersion; " &
                                        "IF @@ROWCOUNT > 0 DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Original_Credential_ID AND Site_ID = @Original_Site_ID"
            deleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@Original_Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = deleteCommand

            Return adapter

        End Function

#End Region

#Region " Interface "

#Region " Populate "

        ''' <summary>
        ''' Populates the CredentialSettingsBySite table for a single Credential.
        ''' </summary>
        ''' <param name="credentialID">The ID of the Credential whose settings to load.</param>
        Friend Shared Sub Populate(credentialID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)

            ' Leaves the cached rows as they are when the database cannot be reached, and when the
            ' schema still cannot be read.
            If Not DatabaseState.CanConnect Then Return
            If table.Columns.Count = 0 Then If Not FillSchema(table) Then Return

            ' From here on the list is never Nothing, so the Contains calls further down need no
            ' null check.
            If modifiedIDs Is Nothing Then modifiedIDs = New List(Of Guid)

            ' Clone copies the columns and primary key but no rows. Rows.Find on newTable can then
            ' look up a (Credential_ID, Site_ID) pair.
            Dim newTable As DataTable = ds.Tables(tableName).Clone

            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Credential_ID").Value = credentialID
                ' Returning here still leaves the SyncLock block, so the lock is released even
                ' when the connection cannot be opened.
                If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return
                Try
                    theAdapter.Fill(newTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' A plain Select skips deleted rows, so the deleted ones are added in a second pass.
            ' Without them, pending local deletions would not be reconciled against the fresh
            ' rows.
            Dim currentRows As List(Of DataRow) = New List(Of DataRow)(
                ds.Tables(tableName).Select(String.Format("Credential_ID = '{0}'", credentialID),
                                            Nothing, DataViewRowState.CurrentRows))
            currentRows.AddRange(ds.Tables(tableName).Select(String.Format("Credential_ID = '{0}'", credentialID),
                                                             Nothing, DataViewRowState.Deleted))

            ' This pass runs only when the caller asks to keep local edits and names at least one
            ' modified site.
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim rowsThatWereUpdated = New List(Of DataRow)

                ' GetChanges returns copies of the added, modified and deleted rows, or Nothing
                ' when there are none. Any row to remove therefore has to be looked up again among
                ' the local rows.
                Dim changeTable = ds.Tables(tableName).GetChanges()
                If changeTable IsNot Nothing Then
                    rowsThatWereUpdated.AddRange(changeTable.Select(String.Format("Credential_ID = '{0}'", credentialID)))
                    rowsThatWereUpdated.AddRange(changeTable.Select(String.Format("Credential_ID = '{0}'", credentialID),
                                                                    Nothing, DataViewRowState.Deleted))
                End If

                For Each modifiedRow In rowsThatWereUpdated
                    ' Deleted and modified rows are matched by their Original key, because the key
                    ' they had when loaded is the one the database still holds. Added rows have
                    ' only a Current version.
                    Dim newVersion As DataRowVersion = _
                        If(modifiedRow.RowState = DataRowState.Deleted Or modifiedRow.RowState = DataRowState.Modified, _
                           DataRowVersion.Original, DataRowVersion.Current)

                    Dim existingRow = newTable.Rows.Find(New Object() _
                      {modifiedRow("Credential_ID", newVersion), modifiedRow("Site_ID", newVersion)})

                    If existingRow Is Nothing Then
                        ' A modified row whose original key is missing from the fresh data is
                        ' turned into an insert. Its values are saved, it is reverted so that
                        ' SetAdded, which accepts only an Unchanged row, can run, and then the
                        ' values are written back.
                        If Not modifiedRow.RowState = DataRowState.Added And Not modifiedRow.RowState = DataRowState.Deleted Then
                            'Changed a pk or fk, just remerge rather than making compensating transactions
                            Dim rowInCurrentState = ds.Tables(tableName).Rows.Find(New Object() _
                                  {modifiedRow("Credential_ID", newVersion),
                                    modifiedRow("Site_ID", newVersion)})
                            If rowInCurrentState IsNot Nothing Then
                                Dim oldRow = ds.Tables(tableName).NewRow
                                For Each col As DataColumn In ds.Tables(tableName).Columns
                                    If Not col.ReadOnly Then
                                        oldRow(col.ColumnName) = rowInCurrentState(col.ColumnName)
                                    End If
                                Next

                                rowInCurrentState.RejectChanges()
                                rowInCurrentState.SetAdded()

                                For Each col As DataColumn In ds.Tables(tableName).Columns
                                    If Not col.ReadOnly Then
                                        rowInCurrentState(col.ColumnName) = oldRow(col.ColumnName)
                                    End If
                                Next
                            End If
                        ElseIf modifiedRow.RowState = DataRowState.Deleted Then
                            ' The row was deleted here and is already gone from the database, so
                            ' listeners are told and the local deleted row is dropped. No delete
                            ' is left pending for a row that no longer exists.
                            RaiseEvent CredentialSettingDeleted(modifiedRow("Credential_ID", DataRowVersion.Original),
                                                                modifiedRow("Site_ID", DataRowVersion.Original), New EventArgs)
                            ' modifiedRow belongs to the GetChanges copy, so the matching deleted
                            ' row is found in currentRows before Rows.Remove is called.
                            Dim localRow = currentRows.FirstOrDefault(Function(x) x.RowState = DataRowState.Deleted AndAlso
                                                                          x("Credential_ID", DataRowVersion.Original).Equals(modifiedRow("Credential_ID", DataRowVersion.Original)) AndAlso
                                                                          x("Site_ID", DataRowVersion.Original).Equals(modifiedRow("Site_ID", DataRowVersion.Original)))
                            If localRow IsNot Nothing Then
                                SyncLock ds.Tables(tableName)
                                    ds.Tables(tableName).Rows.Remove(localRow)
                                End SyncLock
                            End If
                        End If
                    End If
                Next
            End If

            ' ToArray takes a snapshot of the list, because rows removed above or below become
            ' Detached. Those are skipped rather than read.
            For Each currentRow As DataRow In currentRows.ToArray
                If currentRow.RowState = DataRowState.Detached Then Continue For
                Dim currentVersion As DataRowVersion = _
                  If(currentRow.RowState = DataRowState.Deleted Or currentRow.RowState = DataRowState.Modified, _
                    DataRowVersion.Original, DataRowVersion.Current)

                Dim newRow = newTable.Rows.Find(New Object() _
                  {currentRow("Credential_ID", currentVersion),
                   currentRow("Site_ID", currentVersion)})
                ' A local row that is not new and has no fresh counterpart was removed from the
                ' database. It is removed locally too, unless it is an unchanged row for a site
                ' the caller marked as modified.
                If newRow Is Nothing And currentRow.RowState <> DataRowState.Added Then
                    ' For a modified site the unchanged row is marked Added, so the next save
                    ' inserts it again instead of losing it.
                    If keepChanges And modifiedIDs.Contains(CType(currentRow("Site_ID", currentVersion), Guid)) _
                        And currentRow.RowState = DataRowState.Unchanged Then
                        Dim re = ds.Tables(tableName).Rows.Find(New Object() _
                            {currentRow("Credential_ID", currentVersion),
                            currentRow("Site_ID", currentVersion)})
                        If re IsNot Nothing Then re.SetAdded()

                        'Do not remove this row
                    Else
                        RaiseEvent CredentialSettingDeleted(CType(currentRow("Credential_ID", currentVersion), Guid),
                                    CType(currentRow("Site_ID", currentVersion), Guid), New EventArgs)

                        SyncLock ds.Tables(tableName)
                            ds.Tables(tableName).Rows.Remove(currentRow)
                        End SyncLock
                    End If
                ElseIf newRow IsNot Nothing AndAlso keepChanges AndAlso modifiedIDs.Contains(CType(currentRow("Site_ID", currentVersion), Guid)) Then
                    For Each col As DataColumn In ds.Tables(tableName).Columns
                        If Not col.ReadOnly AndAlso ColumnWasChanged(currentRow, col) Then
                            newRow(col.ColumnName) = currentRow(col.ColumnName)
                        End If
                    Next
                End If
            Next

            'Add data if it is not locally present
            Dim newRows As New List(Of Guid)
            ' Collects the Site_ID of each fresh row that has no live local counterpart. After the
            ' merge these become the CredentialSettingAdded notifications.
            For Each newRow In newTable.Rows
                Dim r = New With {.CredID = CType(newRow("Credential_ID"), Guid), _
                                  .SiteID = CType(newRow("Site_ID"), Guid)}
                ' The same Original-or-Current rule as above decides which key version to compare,
                ' and rows detached earlier in this call never count as a match.
                Dim row = currentRows.FirstOrDefault(Function(x)
                                                         Dim version As DataRowVersion = _
                                                            If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, _
                                                               DataRowVersion.Original, DataRowVersion.Current)
                                                         Return (x.RowState <> DataRowState.Detached AndAlso
                                                                  CType(x("Credential_ID", version), Guid) = r.CredID AndAlso
                                                                    CType(x("Site_ID", version), Guid) = r.SiteID)
                                                     End Function)
                If row Is Nothing Then
                    newRows.Add(CType(newRow("Site_ID"), Guid))
                End If
            Next

            SyncLock ds.Tables(tableName)
                ' With preserveChanges False, matched rows take the fresh values, and local edits
                ' survive only where they were copied onto newTable. MissingSchemaAction.Ignore
                ' drops any column the target table lacks. Example: local sites A and B, database
                ' sites B and C, keepChanges False. A is removed and reported deleted, B takes the
                ' database values, and C is added and reported added.
                ds.Tables(tableName).Merge(newTable, False, MissingSchemaAction.Ignore)
            End SyncLock

            For Each newRowID As Guid In newRows
                ' The row is looked up again after the merge, so handlers receive the row that
                ' lives in ds.Tables(tableName), not the one in newTable.
                RaiseEvent CredentialSettingAdded(ds.Tables(tableName).Rows.Find(New Object() {credentialID, newRowID}), New EventArgs)
            Next

        End Sub

#End Region

#Region " Get "

        ''' <summary>
        ''' Refreshes this credential's rows from the database first, then wraps each non-deleted
        ''' row of ds for the credential in a CredentialSettingsBySite.
        ''' </summary>
        Friend Shared Function GetSiteSettings(credential As Global.Valvivio.Credential) As IEnumerable(Of CredentialSettingsBySite)

            'Get the settings for each site from the database
            Populate(credential.ID)


            ' An empty schema means the database could not be read. An empty sequence is returned
            ' instead of querying a table that has no columns.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of CredentialSettingsBySite)

            ' The query is deferred, so it runs against the rows present when the caller
            ' enumerates it, not when this function returns.
            Return (From row As DataRow In ds.Tables("CredentialSettingsBySite")
                    Where Not row.RowState = DataRowState.Deleted AndAlso row("Credential_ID").Equals(credential.ID)
                    Select New CredentialSettingsBySite(row, credential))

        End Function

#End Region

#Region " Create "

        ''' <summary>
        ''' Returns the existing row for the pair when there is one, so calling twice with the same
        ''' IDs never adds a duplicate key. A new row starts with IsTemporary False and is added in
        ''' the Added state.
        ''' </summary>
        Public Shared Function Create(credentialID As Guid, siteID As Guid) As DataRow

            Dim row As DataRow = ds.Tables(tableName).Rows.Find(New Object() {credentialID, siteID})
            If row Is Nothing Then
                row = ds.Tables(tableName).NewRow
                row("Credential_ID") = credentialID
                row("Site_ID") = siteID
                row("IsTemporary") = False
                ds.Tables(tableName).Rows.Add(row)

            End If

            Return row

        End Function


        ''' <summary>
        ''' Loads the rows of one site that the principal can reach in its current session, skipping
        ''' credentials marked deleted. Rows not yet present locally are added, and
        ''' CredentialSettingAdded is raised for each of them.
        ''' </summary>
        Friend Shared Sub PopulateCredentialSettingsBySite(principal As ValvivioPrincipal, siteID As Guid)

            If Not DatabaseState.CanConnect Then Return
            If table.Columns.Count = 0 Then If Not FillSchema(table) Then Return

            ' Nothing is loaded while table is still empty, so this only adds to data another load
            ' has already brought in.
            If table.Rows.Count > 0 Then
                'Fill a new table
                Dim newTable As DataTable = table.Clone

                Using connection As DbConnection = GetNewConnection()

                    Dim sqlText As String = "SELECT DISTINCT CSBS.* FROM CredentialSettingsBySite CSBS " & _
                       "       JOIN ValvivioPrincipalWorkingSites KPS ON CSBS.Site_ID = KPS.Site_ID " & _
                                     "       JOIN Credential C ON CSBS.Credential_ID = C.ID " & _
                       "       WHERE C.Deleted = 0 and CSBS.Site_ID = @Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID And KPS.Session_ID = @Session_ID"

                    Using cmd As DbCommand = GetNewCommand(sqlText, connection)
                        cmd.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier,
                                                                    16, principal.ID))
                        cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier,
                                                                    16, siteID))
                        cmd.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))

                        ' The Return happens inside the Using blocks, so the command and the
                        ' connection are still disposed.
                        If Not OpenConnection(connection) Then Return
                        Using adapter As DbDataAdapter = GetNewDataAdapter(cmd)
                            adapter.Fill(newTable)
                        End Using
                    End Using

                End Using

                If newTable.Rows.Count > 0 Then

                    'Add missing rows
                    Dim currentIDs As New List(Of Guid)(From currentRow As DataRow In table.Rows
                                                        Let version = If(currentRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                                                        Where CType(currentRow("Site_ID", version), Guid) = siteID
                                                        Select DirectCast(currentRow("Credential_ID", version), Guid))

                    Dim newRows As New List(Of DataRow)(From row As DataRow In newTable
                                                        Where Not currentIDs.Contains(CType(row("Credential_ID"), Guid))
                                                        Select row)

                    ' BeginLoadData suspends notifications, index upkeep and constraint checks
                    ' while the rows merge. EndLoadData turns them back on.
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).BeginLoadData()
                        ds.Tables(tableName).Merge(newTable, False, MissingSchemaAction.Ignore)
                        ds.Tables(tableName).EndLoadData()
                    End SyncLock

                    For Each row As DataRow In newRows
                        RaiseEvent CredentialSettingAdded(ds.Tables(tableName).Rows.Find(New Object() {row("Credential_ID"), row("Site_ID")}), New EventArgs)
                    Next

                End If
            End If

        End Sub

#End Region

#Region " Save "

        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

#End Region

#Region " Delete "

        ''' <summary>
        ''' Hands the row to DeleteRow. The database delete uses the RowVersion-checked command
        ''' built in the adapter.
        ''' </summary>
        Public Shared Sub Delete(rowACU As DataRow)
            DeleteRow(rowACU)
        End Sub

        Friend Shared Function GetMaxRowVersion(credentialID As Guid) As Long

            ' Asks Common.GetMaxRowVersion for the highest RowVersion among this table's rows for
            ' the credential.
            Return Common.GetMaxRowVersion(tableName, "Credential_ID", credentialID)

        End Function

        ''' <summary>
        ''' Counts the credentials that will be at the site once its pending additions and removals
        ''' apply. Int32.MinValue, rather than zero, signals that the database could not be reached.
        ''' </summary>
        Friend Shared Function GetCredentialCount(site As Global.Valvivio.Site) As Integer

            If Not DatabaseState.CanConnect Then Return Int32.MinValue
            Dim sqlText As String

            'This creates a temp table to 'Compare' to the main table to get the number of credentials that should appear, excluding credentials
            'that should no longer be at the site

            Dim ds As New DataSet

            sqlText = "SELECT csbs.Credential_ID, csbs.Site_ID FROM CredentialSettingsBySite csbs " &
                        "JOIN [Credential] c ON csbs.Credential_ID = c.ID " &
                        "WHERE csbs.Site_ID = @Site_ID AND c.Deleted = 0"

            Using connection As DbConnection = GetNewConnection()

                Using cmd As DbCommand = GetNewCommand(sqlText, connection)

                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", site.ID))

                    If Not OpenConnection(connection) Then Return Int32.MinValue

                    Using adapter = GetNewDataAdapter(cmd)

                        adapter.FillSchema(ds, SchemaType.Source, "CountTable")
                        ' The selected columns come in the order Credential_ID, Site_ID. This key
                        ' lets Rows.Find below take {credentialID, SiteID}.
                        ds.Tables("CountTable").PrimaryKey = {ds.Tables("CountTable").Columns(0), ds.Tables("CountTable").Columns(1)}
                        adapter.Fill(ds, "CountTable")
                    End Using
                End Using
            End Using

            'Add all the credential IDs that we are supposed to enroll (the credentialIDs list in the site object)

            Dim SiteID As Guid = site.ID

            ' Example: the database has 10 rows for the site. RemovedCredentialIDs holds two of
            ' them and one unknown ID, so 8 are left. AddedCredentialIDs holds three IDs, one
            ' already present, so two are added and 10 is returned.
            For Each credentialID As Guid In site.RemovedCredentialIDs
                Dim oRow As DataRow = ds.Tables("CountTable").Rows.Find(New Object() {credentialID, SiteID})
                If oRow IsNot Nothing Then
                    ds.Tables("CountTable").Rows.Remove(oRow)
                End If
            Next
            For Each credentialID As Guid In site.AddedCredentialIDs
                Dim oRow As DataRow = ds.Tables("CountTable").Rows.Find(New Object() {credentialID, SiteID})
                If oRow Is Nothing Then
                    Dim row As DataRow = ds.Tables("CountTable").NewRow

                    row("Credential_ID") = credentialID
                    row("Site_ID") = SiteID
                    ds.Tables("CountTable").Rows.Add(row)

                End If
            Next

            'Count number of rows left in table

            Return ds.Tables("CountTable").Rows.Count

        End Function

        ''' <summary>
        ''' Unlike GetCredentialCount, this counts only what the database holds, and it returns 0
        ''' both when the site has no credentials and when no connection can be made.
        ''' </summary>
        Friend Shared Function GetSiteCredentialCount(siteID As Guid) As Integer

            If Not DatabaseState.CanConnect Then Return 0

            Dim count As Integer = 0

            Dim sqlText As String = "SELECT COUNT(*) FROM CredentialSettingsBySite csbs " &
                                    "JOIN [Credential] c ON csbs.Credential_ID = c.ID " &
                                    "WHERE csbs.Site_ID = @Site_ID AND c.Deleted = 0"

            Using connection As DbConnection = GetNewConnection()

                Using cmd As DbCommand = GetNewCommand(sqlText, connection)
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))

                    If Not OpenConnection(connection) Then Return 0

                    Using reader = cmd.ExecuteReader

                        If reader.HasRows Then
                            If reader.Read Then
                                count = CType(reader(0), Integer)
                            End If
                        End If

                    End Using

                End Using

            End Using

            Return count

        End Function

#End Region

#End Region

        ''' <summary>
        ''' Counts the site's non-deleted credentials that have more than four CredentialSiteGroups
        ''' links at the site and whose highest linked group Number exceeds 255. The result is 0
        ''' when the connection fails or no count is read.
        ''' </summary>
        Public Shared Function CredentialsAffectedByOldFirmware(s As Global.Valvivio.Site) As Integer

            If Not DatabaseState.CanConnect Then Return 0

            Try

                Dim sql As String = "SELECT Count(CredentialSettingsBySite.Credential_ID) AS Credential_Count " & _
                    "FROM CredentialSettingsBySite " & _
                    "INNER JOIN Credential ON Credential.ID = CredentialSettingsBySite.Credential_ID " & _
                    "WHERE Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = @Site_ID " & _
                    "AND (SELECT Count(CredentialSiteGroups.Group_ID) " & _
                    "FROM CredentialSiteGroups WHERE CredentialSiteGroups.Credential_ID = Credential.ID AND CredentialSiteGroups.Site_ID = @Site_ID) > 4 " & _
                    " AND (SELECT MAX([Group].Number) " & _
                    "FROM CredentialSiteGroups " & _
                    "INNER JOIN [Group] on [Group].ID = CredentialSiteGroups.Group_ID " & _
                    "WHERE(CredentialSiteGroups.Credential_ID = CredentialSettingsBySite.Credential_ID) " & _
                    "AND CredentialSiteGroups.Site_ID = @Site_ID ) > 255"

                Using conn As DbConnection = GetNewConnection()
                    Using cmd As DbCommand = GetNewCommand(sql, conn)

                        cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, s.ID))

                        If Not OpenConnection(conn) Then Return 0

                        Using reader As DbDataReader = cmd.ExecuteReader

                            If reader.HasRows Then
                                While reader.Read
                                    If Not IsDBNull(reader("Credential_Count")) Then
                                        ' The aggregate yields one row, so the first non-null
                                        ' value is returned at once. The Using blocks still close
                                        ' the reader and the connection.
                                        Return CType(reader("Credential_Count"), Integer)
                                    End If
                                End While
                            End If

                        End Using

                        conn.Close()

                    End Using
                End Using

            Catch ex As SqlClient.SqlException

                ' After logging, CanConnect is set to False, so this and the other guarded methods
                ' return early until something sets it again.
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))

                DatabaseState.CanConnect = False
            End Try

            ' Nothing converts to 0 for an Integer result. This is what a caught SqlException or
            ' an unread count returns.
            Return Nothing

        End Function

        ''' <summary>
        ''' True when the credential is linked to at least one site that has no
        ''' ValvivioPrincipalSites row for the current principal. True is also returned when no
        ''' connection can be opened.
        ''' </summary>
        Public Shared Function InSiteNotSeenByUser(credentialID As System.Guid) As Boolean

            InSiteNotSeenByUser = True

            Dim sqlText As String = "SELECT CredentialSettingsBySite.Site_ID " &
                                    "FROM CredentialSettingsBySite " & _
                                    "LEFT JOIN ValvivioPrincipalSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID " & _
                                    "          AND ValvivioPrincipalSites.ValvivioPrincipal_ID = @Principal_ID " &
                                    "WHERE Credential_ID = @Credential_ID AND ValvivioPrincipalSites.Site_ID IS NULL"

            Using connection As DbConnection = GetNewConnection()
                Using cmd As DbCommand = GetNewCommand(sqlText, connection)

                    ' The connection is opened before the parameters are added, which makes no
                    ' difference, because the command does not run until ExecuteReader.
                    If Not OpenConnection(connection) Then Return True

                    cmd.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, credentialID))
                    ' The current thread principal must be a ValvivioPrincipal, or this cast
                    ' throws.
                    cmd.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID))

                    Using reader = cmd.ExecuteReader

                        If Not reader.HasRows Then InSiteNotSeenByUser = False

                    End Using
                End Using

            End Using

        End Function

        ''' <summary>
        ''' Returns one line per credential in the list that sits at a site the current principal is
        ''' not linked to. Each line holds the person's given name, surname and the Number column.
        ''' An empty list returns an empty string without querying.
        ''' </summary>
        Public Shared Function InSiteNotSeenByUser(credentialIDs As List(Of Guid)) As String

            If credentialIDs.Count = 0 Then Return String.Empty

            Dim result As New StringBuilder

            ' The IDs go into a temporary table through one INSERT each, so the whole list is
            ' joined in a single batch, and the same batch drops the table.
            Dim sqlText As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"

            For Each credentialID In credentialIDs
                sqlText += "INSERT INTO #CredentialIDs (ID) VALUES ('" + credentialID.ToString + "');"
            Next

            sqlText += "SELECT DISTINCT [Credential].ID, Person.GivenName + ' ' + Person.Surname + ' - ' + Number AS ErrorLine " &
                                    "FROM CredentialSettingsBySite " &
                                    "INNER JOIN [Credential] ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
                                    "INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = CredentialSettingsBySite.Credential_ID " &
                                    "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                                    "INNER JOIN #CredentialIDs c ON PersonCredentials.Credential_ID = c.ID " &
                                    "LEFT JOIN ValvivioPrincipalSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID " & _
                                    "          AND ValvivioPrincipalSites.ValvivioPrincipal_ID = @Principal_ID " &
                                    "WHERE ValvivioPrincipalSites.Site_ID IS NULL" &
                                    "; DROP TABLE #CredentialIDs;"

            Using connection As DbConnection = GetNewConnection()
                Using cmd As DbCommand = GetNewCommand(sqlText, connection)
                    If Not OpenConnection(connection) Then Return String.Empty

                    ' As in the single-ID overload, the current thread principal must be a
                    ' ValvivioPrincipal, or this cast throws.
                    cmd.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID))

                    Using reader = cmd.ExecuteReader
                        If reader.HasRows Then
                            While reader.Read
                                result.AppendLine(CType(reader("ErrorLine"), String))
                            End While
                        End If
                    End Using
                End Using
            End Using

            Return result.ToString

        End Function

        ''' <summary>
        ''' Runs on the caller's transaction, so the renumbering commits or rolls back with the rest
        ''' of that transaction. For each distinct site it sets CredentialNumber to 0, 1, 2 and so
        ''' on, in whatever order the UPDATE visits the rows. It then queues one ServerPackage row
        ''' for every matching non-deleted panel at that site. The loop ends when each site has been
        ''' taken from #SiteIDs.
        ''' </summary>
        Public Shared Sub CreateCredentialNumberValue(ByVal transaction As DbTransaction)
            Dim command As DbCommand = transaction.Connection.CreateCommand
            command.CommandText = "create table #SiteIDs(id uniqueidentifier not null); " &
                "INSERT INTO #SiteIDs SELECT DISTINCT Site_ID FROM CredentialSettingsBySite " &
                "declare @SiteID uniqueidentifier; " &
                "declare @cnt int; " &
                "While(Select count(*) From #SiteIDs)>0 Begin " &
                "SELECT TOP 1 @SiteID = id FROM #SiteIDs; " &
                "SET @cnt = 0; " &
                "UPDATE CredentialSettingsBySite SET CredentialNumber = @cnt , @cnt = @cnt + 1 WHERE Site_ID = @SiteID; " &
                "INSERT INTO ServerPackage (ID, Site_ID, Panel_ID, [Status], DateCreated, RequestedAction, MemoryLocation, MemoryBank, MemoryAmount)" &
                "SELECT NEWID(), Panel.Site_ID, Panel.ID, 1, GETUTCDATE(), 48, 0, 0, 0  FROM Panel JOIN DeviceStatus ON DeviceStatus.Device_ID = Panel.ID " &
                "WHERE Panel.Deleted = 0 AND DeviceStatus.[Status] <> 1 AND Panel.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) " &
                "AND Panel.Site_ID = @SiteID; " &
                "DELETE FROM #SiteIDs WHERE ID=@SiteID; " &
                "End Drop table #SiteIDs; "
            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Sub

    End Class

End Namespace
