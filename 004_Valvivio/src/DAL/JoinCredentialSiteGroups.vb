' Keeps an in-memory table of credential/site/group link rows in step with the
' CredentialSiteGroups database table. A shared data adapter, built once when the class is first
' used, supplies a select by credential and site, insert and update stored procedures, and a
' delete by original key. Populate reloads one credential/site slice, reconciles it with pending
' local edits, merges it into the shared table and raises deleted and added events.
' GetCredentialSiteGroups calls Populate before reading. Create, Find, Delete and Save edit rows
' locally and write them back through the adapter, while two direct commands run outside the
' adapter.
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinCredentialSiteGroups
    Protected Shared tableName As String = "CredentialSiteGroups"
    ''' <summary>
    ''' Built once when the class initialises and shared by every caller, so Populate locks its
    ''' SelectCommand while it sets parameter values on that single command object.
    ''' </summary>
    Protected Shared theAdapter As System.Data.Common.DbDataAdapter = CreateCredentialSiteGroupsDataAdapter()


    ''' <summary>
    ''' The arguments are raised in the order group, site, credential, which is not the key order
    ''' used elsewhere in this class.
    ''' </summary>
    Public Shared Event CredentialSiteGroupDeleted(ByVal GroupID As Guid, ByVal SiteID As Guid, ByVal CredentialID As Guid)
    Public Shared Event CredentialSiteGroupAdded As CredentialSiteGroupAddedEventHandler

    ''' <summary>
    ''' Populate checks this table: an empty column set means its schema was never loaded, so
    ''' FillSchema is retried before any query runs.
    ''' </summary>
    Shared table As DataTable = CreateTableAndFillSchema(tableName)


    Private Shared Function CreateCredentialSiteGroupsDataAdapter() As System.Data.Common.DbDataAdapter
        Dim adp As System.Data.Common.DbDataAdapter = GetNewDataAdapter()

        Dim selCmd As System.Data.Common.DbCommand = GetNewCommand(90)
        Dim insCmd As System.Data.Common.DbCommand = GetNewCommand(90)
        Dim updCmd As System.Data.Common.DbCommand = GetNewCommand(90)
        Dim delCmd As System.Data.Common.DbCommand = GetNewCommand(90)

        '**********************************
        'SELECT Command
        selCmd.CommandText = "SELECT * FROM CredentialSiteGroups WHERE Site_ID = @Site_ID AND Credential_ID = @Credential_ID"
        ' Only the select command gets a connection here; Populate opens and closes it around each
        ' fill.
        selCmd.Connection = Common.GetNewConnection

        With selCmd.Parameters
            .Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        End With
        adp.SelectCommand = selCmd

        '**********************************
        'INSERT Command
        insCmd.CommandText = "InsertCredentialSiteGroups"
        insCmd.CommandType = CommandType.StoredProcedure

        With insCmd.Parameters
            .Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        End With
        adp.InsertCommand = insCmd


        '**********************************
        'UPDATE Command

        updCmd.CommandText = "UpdateCredentialSiteGroups"
        updCmd.CommandType = CommandType.StoredProcedure

        With updCmd.Parameters
            .Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The Original-version parameters let the stored procedure find the row by the key it
            ' had when loaded, so a row whose key columns were edited can still be matched.
            .Add(CreateParameter("@Original_Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            .Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            .Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        End With
        adp.UpdateCommand = updCmd

        '**********************************
        'DELETE Command
        delCmd.CommandText = "DELETE FROM CredentialSiteGroups WHERE " & _
                              " Credential_ID = @Original_Credential_ID AND " & _
                              "Site_ID = @Original_Site_ID AND " & _
                              "Group_ID = @Original_Group_ID"

        ' Add parameters.
        With delCmd.Parameters
            ' A deleted row keeps only its Original version, so every delete parameter binds to
            ' that version.
            .Add(CreateParameter("@Original_Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", System.Data.DataRowVersion.Original, False, ParameterDirection.Input))
            .Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", System.Data.DataRowVersion.Original, False, ParameterDirection.Input))
            .Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", System.Data.DataRowVersion.Original, False, ParameterDirection.Input))
        End With
        adp.DeleteCommand = delCmd

        Return adp

    End Function

    Friend Shared Sub Populate(ByVal credentialID As Guid, ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasmodified As Boolean = False)

        ' An early return leaves the shared table as it was, so callers such as
        ' GetCredentialSiteGroups go on reading the in-memory rows.
        If Not DbExtensions.DatabaseState.CanConnect Then Return

        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then Return
        End If

        'Fill table with records from database
        Dim dbTable As DataTable = ds.Tables(tableName).Clone

        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Credential_ID").Value = credentialID
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID

            Try
                ' A SqlException on open is logged and marks the database unreachable, so later
                ' calls return early; other exception types propagate to the caller.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try

            Try
                theAdapter.Fill(dbTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try

        End SyncLock

        ' OriginalRows covers unchanged, modified and deleted rows, so a deleted row also appears
        ' in the second query and can be in the list twice.
        Dim removedRows() As DataRow = ds.Tables(tableName).Select(String.Format("Credential_ID = '{0}' AND Site_ID = '{1}'", credentialID, siteID), Nothing, DataViewRowState.OriginalRows)
        Dim deletedRows() As DataRow = ds.Tables(tableName).Select(String.Format("Credential_ID = '{0}' AND Site_ID = '{1}'", credentialID, siteID), Nothing, DataViewRowState.Deleted)
        Dim deletedList As New List(Of DataRow)(removedRows)
        deletedList.AddRange(deletedRows)

        For Each removed In deletedList

            ' This skips the second copy of a deleted row, which was detached when its first copy
            ' was removed below.
            If removed.RowState = DataRowState.Detached Then Continue For

            ' Deleted rows have no Current version and modified rows may have changed key values,
            ' so both are matched by their Original key.
            Dim pendVersion = If(removed.RowState = DataRowState.Deleted Or removed.RowState = DataRowState.Modified, _
                                DataRowVersion.Original, DataRowVersion.Default)

            'Find the row in the newly repopulated table
            Dim newRow As DataRow = dbTable.Rows.Find(New Object() {removed("Credential_ID", pendVersion), _
                                                                    removed("Site_ID", pendVersion), _
                                                                    removed("Group_ID", pendVersion)})

            'If the existing row doesn't exist in the new data and it's not a new added row, remove it from the dataset
            If newRow Is Nothing And Not removed.RowState = DataRowState.Added Then
                ' row is not in the new CredentialSiteGroup table
                ' this might be because the row had a change marked by the user
                ' and delete was pressed.
                ' we need to superimpose a delete marker over the record in the db
                ' to match what we know to be the state of the database (record gone)
                If keepChanges And wasmodified And removed.RowState = DataRowState.Unchanged Then

                    ' mark the record as one added to db - because we will send a marker
                    Dim matchingrow As DataRow = ds.Tables(tableName).Rows.Find(New Object() {removed("Credential_ID", pendVersion), _
                                                                        removed("Site_ID", pendVersion), _
                                                                        removed("Group_ID", pendVersion)})

                    If matchingrow IsNot Nothing Then
                        ' This turns the unchanged row into a pending insert, so the next save
                        ' writes it back to the database instead of dropping it from memory.
                        matchingrow.SetAdded()
                    End If
                Else
                    ' Example: memory holds G1 unchanged and G2 deleted for credential C and site
                    ' S, and the database returns G1 and G3. G2 is not found in dbTable, so this
                    ' event fires and the row is removed.
                    RaiseEvent CredentialSiteGroupDeleted(removed("Group_ID", pendVersion), removed("Site_ID", pendVersion), removed("Credential_ID", pendVersion))
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(removed)
                    End SyncLock
                End If
            End If
        Next

        Dim newAddedList As New List(Of DataRow)

        ' Continuing the example, G1 matches an entry in deletedList and is skipped. G3 matches
        ' nothing and becomes an added row. Rows removed above are now detached, so they never
        ' count as matches.
        For Each newRow In dbTable.Rows

            Dim groupID As Object = newRow("Group_ID")

            Dim deletedrow As DataRow = deletedList.FirstOrDefault(Function(x)
                                                                       Dim version = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, _
                                                                                        DataRowVersion.Original, DataRowVersion.Default)
                                                                       Return If(x.RowState = DataRowState.Detached Or x.RowState = DataRowState.Added, False, _
                                                                                 Object.Equals(x("Credential_ID", version), credentialID) _
                                                                                 And Object.Equals(x("Site_ID", version), siteID) _
                                                                                 And Object.Equals(x("Group_ID", version), groupID))
                                                                   End Function)

            'If the row was not in the dataset, add it
            If deletedrow Is Nothing Then
                ' The rows collected here belong to dbTable, not to the shared table.
                newAddedList.Add(newRow)
            End If

        Next

        SyncLock ds.Tables(tableName)
            ds.Tables(tableName).BeginLoadData()
            ' Passing False for preserveChanges lets the database values overwrite matching local
            ' rows. New rows such as G3 are appended, and columns that are missing from the schema
            ' are ignored.
            ds.Tables(tableName).Merge(dbTable, False, Data.MissingSchemaAction.Ignore)
            ds.Tables(tableName).EndLoadData()
        End SyncLock

        For Each row In newAddedList
            ' Handlers receive the row from the local clone, so edits made to it do not reach the
            ' shared table.
            RaiseEvent CredentialSiteGroupAdded(row)
        Next

    End Sub

    Public Delegate Sub CredentialSiteGroupAddedEventHandler(ByVal row As DataRow)
    ''' <summary>
    ''' Returns site groups linked to the credential, skipping deleted link rows because reading
    ''' their Current values would throw. Link rows whose Group_ID is not in site.Groups are
    ''' dropped, and if Populate could not connect the result comes from memory alone.
    ''' </summary>
    Public Shared Function GetCredentialSiteGroups(ByVal credentialID As Guid, ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.Group)
        Populate(credentialID, site.ID)

        Return From link In ds.Tables(tableName).AsEnumerable _
            Where Not link.RowState = DataRowState.Deleted _
            Join group In site.Groups _
                On link("Group_ID") Equals group.ID _
                Where (link("Credential_ID") = credentialID And link("Site_ID") = site.ID) _
                Select group

    End Function

    ''' <summary>
    ''' Creates a credential site group row in the table, or returns the existing one with the same key.
    ''' </summary>
    Public Shared Function Create(ByVal credentialID As Guid, ByVal siteID As Guid, ByVal groupID As Guid) As DataRow
        'Checks to see if key already exists in the table, returns it if it does
        Dim row = ds.Tables(tableName).Rows.Find(New Object() {credentialID, siteID, groupID})
        ' The key order is credential, site, group. A new row enters the table in the Added state
        ' and is only inserted when it is saved.
        If row Is Nothing Then
            row = ds.Tables(tableName).NewRow

            row("Credential_ID") = credentialID
            row("Site_ID") = siteID
            row("Group_ID") = groupID

            ds.Tables(tableName).Rows.Add(row)

        End If
        Return row
    End Function

    Public Shared Function Find(ByVal credentialID As Guid, ByVal siteID As Guid, ByVal groupID As Guid) As DataRow
        ' Returns Nothing when no row has that three-part key.
        Return ds.Tables(tableName).Rows.Find(New Object() {credentialID, siteID, groupID})
    End Function

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As System.Data.Common.DbTransaction)

        ' Writes the row through the shared adapter, whose insert, update or delete command is
        ' chosen by the row's state.
        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Copies the current values of the matching row into a new detached row, then removes the
    ''' original from the table and returns the copy. It returns Nothing when no row matches, and
    ''' the copy is not added to the table.
    ''' </summary>
    Public Shared Function CredModifiedDeleted(ByVal credentialID As Guid, ByVal siteID As Guid, ByVal groupID As Guid)
        Dim row = Find(credentialID, siteID, groupID)
        If Not row Is Nothing Then
            Dim newRow = ds.Tables(tableName).NewRow()

            For Each column In ds.Tables(tableName).Columns
                newRow(column) = row(column)
            Next

            ds.Tables(tableName).Rows.Remove(row)

            Return newRow

        End If
        Return Nothing
    End Function

    Friend Shared Function GetMaxRowVersion()
        Return Common.GetMaxRowVersion(tableName)
    End Function

    Public Shared Sub DeleteAssignedGroupsNotInMemory(ByVal transaction As System.Data.Common.DbTransaction, ByVal credentialID As Guid, ByVal siteID As Guid)
        ' Removes every database row for this credential and site inside the caller's transaction,
        ' whatever the in-memory table holds. Rows in memory are not changed, so a following save
        ' can re-insert the rows that are wanted.
        Using cmd = GetNewCommand("DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID", _
                                  transaction.Connection, 90)

            cmd.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
            cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))

            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function AnyCredentialHasOver30Groups() As Boolean
        If Not DbExtensions.DatabaseState.CanConnect Then Return False

        Dim HasResults As Boolean = False

        Using conn As System.Data.Common.DbConnection = GetNewConnection()
            Using cmd As System.Data.Common.DbCommand = conn.CreateCommand
                ' The inner query counts group rows per credential/site pair; the outer query
                ' counts the pairs with more than 30. NOLOCK reads without shared locks, so the
                ' result can include uncommitted rows.
                cmd.CommandText = "SELECT Count(GroupCount) AS Found FROM " +
                    "(SELECT Credential_ID, Site_ID, COUNT(*) AS GroupCount " +
                    "FROM CredentialSiteGroups WITH (NOLOCK) GROUP BY Credential_ID, Site_ID) AS Counts " +
                "WHERE GroupCount > 30"
                Try
                    conn.Open()

                    Using reader As System.Data.Common.DbDataReader = cmd.ExecuteReader
                        If reader.HasRows Then
                            reader.Read()

                            ' COUNT always returns exactly one row, so any pair over 30 gives a
                            ' Found value of at least 1.
                            If reader("Found") > 0 Then
                                HasResults = True
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    ' Any failure is logged, marks the database unreachable and leaves the result
                    ' False.
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Try
                End Try
            End Using
        End Using

        Return HasResults
    End Function

End Class
End Namespace
