Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared cache and adapter for the credential rows of the loaded people, and the lookups that
''' keep card numbers, PINs and registration keys unique.
''' </summary>
Friend Class Credential
#Region "Events"
    ''' <summary>
    ''' A reload brought a newer copy of the credential's row.
    ''' </summary>
    Public Shared Event CredentialUpdated(ByVal credentialID As Guid)
    ''' <summary>
    ''' A credential with local changes was deleted in the database by someone else.
    ''' </summary>
    Public Shared Event ModifiedCredentialRemoved(ByVal credentialID As Guid)
#End Region

    ''' <summary>
    ''' Name of the shared table. Create and Save hand it to CreateRow and AddRow, so the rows they
    ''' make and add belong to the same table that Populate fills and merges into.
    ''' </summary>
    Private Shared tableName As String = "Credential"
    ''' <summary>
    ''' One cache shared by all callers and threads. Populate locks it while it removes stale rows
    ''' and merges new ones, so two reloads never change the row collection at the same time.
    ''' </summary>
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateCredentialDataAdapter()

    Shared Sub New()
        ' Shared field initializers run before this body, so theAdapter already exists when the
        ' table is created. If the schema cannot be read here, Populate retries it through
        ' FillSchema when the table still has no columns.
        table = CreateTableAndFillSchema(tableName)
    End Sub

#Region "Data Adapter Creation"
    ''' <summary>
    ''' The adapter has a select command on a connection of its own, plus stored-procedure insert
    ''' and update commands. It has no delete command, because a deletion reaches the database as an
    ''' update that sets Deleted.
    ''' </summary>
    Private Shared Function CreateCredentialDataAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)

        'Select Command: the credentials of one person.
        selectCommand.CommandText = "SELECT C.* FROM Credential C JOIN PersonCredentials PC ON PC.Credential_ID = C.ID WHERE PC.Person_ID = @Person_ID AND C.Deleted = 0"
        ' This connection belongs to the select command for the lifetime of the adapter. Populate
        ' opens it for each fill and closes it afterwards rather than disposing it.
        selectCommand.Connection = GetNewConnection()
        ' No source column is mapped, so the adapter never sets this value from a row. Populate
        ' assigns it by hand before each fill.
        selectCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.SelectCommand = selectCommand

        'Insert Command
        insertCommand.CommandText = "InsertCredential"
        insertCommand.CommandType = CommandType.StoredProcedure
        ' Only the insert sends the row's own ID. The update finds its target through @Original_ID
        ' instead.
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        AddValueParameters(insertCommand)
        newAdapter.InsertCommand = insertCommand

        'Update Command: a credential is deleted by setting Deleted (see Delete), which the
        'procedure carries out.
        updateCommand.CommandText = "UpdateCredential"
        updateCommand.CommandType = CommandType.StoredProcedure
        ' Insert and update share one list of value parameters, so a new credential column is
        ' added in AddValueParameters once and reaches both procedures.
        AddValueParameters(updateCommand)
        updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Original row versions give the procedure the key and the row version as they were
        ' loaded. A key changed locally still targets the stored row.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' The eight-byte size matches a SQL Server rowversion. Because the original version is
        ' sent, the procedure gets the version the cached row was read with, not one changed
        ' since.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        Return newAdapter
    End Function

    ''' <summary>
    ''' Every parameter maps a column of the same name and reads its Current value. The adapter
    ''' therefore writes whatever the row holds at the time of the save.
    ''' </summary>
    Private Shared Sub AddValueParameters(ByVal command As DbCommand)
        command.Parameters.Add(CreateParameter("@Number", DbDataType.NVarChar, 50, "Number", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@HexNumber", DbDataType.NVarChar, 50, "HexNumber", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@EPlexHexNumber", DbDataType.NVarChar, 16, "EPlexHexNumber", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@PIN", DbDataType.Int, 4, "PIN", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 16, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@RegistrationKey", DbDataType.NVarChar, 50, "RegistrationKey", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
    End Sub
#End Region

#Region "Populate"
    ''' <summary>
    ''' Reloads the credentials of the person into the shared table. Rows the database no longer
    ''' has leave the table, except the locally changed ones named in modifiedIDs when
    ''' keepChanges is set (ModifiedCredentialRemoved is raised for those); CredentialUpdated is
    ''' raised for each row that came back newer.
    ''' </summary>
    Public Shared Sub Populate(ByVal personID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' With no database, the cache is left exactly as it was and no events are raised.
        If Not DatabaseState.CanConnect Then Return
        ' A table whose schema failed to load in the shared constructor gets a second try here. If
        ' that fails too, the reload is skipped.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

        ' Clone copies the columns and primary key but no rows. The fresh copy can then be
        ' compared with the cache before the merge.
        Dim newTable As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            ' Set inside the lock, so the value cannot change between the assignment and the Fill.
            theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID
            ' A Return inside SyncLock still releases the lock. When the connection cannot open,
            ' nothing is merged and no events are raised.
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return
            Try
                theAdapter.Fill(newTable)
            Finally
                ' The shared connection is closed in Finally even when Fill throws, so the next
                ' Populate can open it again.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' These are the credentials the cache links to this person, taken from the
        ' PersonCredentials table with deleted links skipped. When that table is absent, the empty
        ' clone gives an empty set, and the removal loop below then touches no row.
        Dim ownIDs As New HashSet(Of Guid)(From row As DataRow In If(ds.Tables("PersonCredentials"), table.Clone).Rows.Cast(Of DataRow)
                                          Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Person_ID"), personID)
                                          Select CType(row("Credential_ID"), Guid))
        ' Events are collected here and raised only after the lock is released, so a handler never
        ' runs while the table is locked.
        Dim updatedIDs As New List(Of Guid)
        Dim removedIDs As New List(Of Guid)

        SyncLock table
            ' ToArray takes a snapshot of the rows, because the loop removes rows and a For Each
            ' over the live collection would fail.
            For Each row As DataRow In table.Rows.Cast(Of DataRow).ToArray
                ' Added rows are not in the database yet, so their absence from the reload means
                ' nothing. The fields of Deleted rows cannot be read.
                If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Deleted Then Continue For
                Dim id As Guid = CType(row("ID"), Guid)
                ' A row survives this test only when it belongs to this person and the database no
                ' longer returned it. Rows that did come back are left for Merge to refresh.
                If Not ownIDs.Contains(id) OrElse newTable.Rows.Find(id) IsNot Nothing Then Continue For
                ' A locally edited row named in modifiedIDs stays in the cache when changes are
                ' kept. The caller then learns through ModifiedCredentialRemoved that the database
                ' copy is gone.
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Contains(id) Then
                    removedIDs.Add(id)
                Else
                    ' Every other vanished row leaves the cache. That includes edited rows when
                    ' keepChanges is False or modifiedIDs is Nothing.
                    table.Rows.Remove(row)
                End If
            Next

            ' Runs before the merge, because after Merge the cached row would already carry the
            ' new row version and no difference would show.
            For Each newRow As DataRow In newTable.Rows
                Dim current As DataRow = table.Rows.Find(newRow("ID"))
                ' Only rows already cached can count as updated. A credential seen for the first
                ' time is merged silently, without a CredentialUpdated event.
                If current IsNot Nothing AndAlso TimestampOperators.Compare(newRow("RowVersion"), RowVersionToLong(current)) > 0 Then
                    updatedIDs.Add(CType(newRow("ID"), Guid))
                End If
            Next
            ' With keepChanges True, Merge keeps the current values of locally modified rows and
            ' refreshes only their original values. With False, the database values replace them.
            ' MissingSchemaAction.Ignore drops any column the cache lacks.
            table.Merge(newTable, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        ' Removal events go out before update events, one per ID, on the thread that called
        ' Populate.
        For Each id As Guid In removedIDs
            RaiseEvent ModifiedCredentialRemoved(id)
        Next
        For Each id As Guid In updatedIDs
            RaiseEvent CredentialUpdated(id)
        Next
    End Sub
#End Region

#Region "Data Methods"
    Public Shared Function Create() As DataRow
        ' The row is made from the shared table's schema but stays detached until Save adds it.
        Return CreateRow(tableName)
    End Function

    ''' <summary>
    ''' Credentials are kept: a deletion sets Deleted, and the save marks the credential deleted and
    ''' takes it out of its sites and off its person (UpdateCredential).
    ''' </summary>
    Public Shared Sub Delete(ByVal row As DataRow)
        ' Fields of a row already deleted from its table cannot be written, so such a row is left
        ' alone.
        If row.RowState = DataRowState.Deleted Then Return
        ' Setting the flag leaves the row in the table as Modified, so the next Save runs
        ' UpdateCredential rather than removing the row.
        row("Deleted") = True
    End Sub

    ''' <summary>
    ''' Writes the row; a new row joins the shared table first.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' The adapter only writes rows that belong to a table. Adding a detached row marks it
        ' Added, and the insert procedure then runs for it.
        If row.RowState = DataRowState.Detached Then AddRow(row, tableName)
        ' The caller's transaction is passed along, so this write commits or rolls back together
        ' with the caller's other steps.
        Common.Save(row, theAdapter, transaction)
    End Sub
#End Region

#Region "Lookups"
    ''' <summary>
    ''' Gives Nothing when the database is unreachable, when the connection fails, and when the
    ''' query returns no row. Count and GetCredentialID treat each of these the same as a NULL
    ''' result.
    ''' </summary>
    Private Shared Function ExecuteScalar(ByVal commandText As String, ByVal ParamArray parameters() As DbParameter) As Object
        If Not DatabaseState.CanConnect Then Return Nothing
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return Nothing
            ' A fresh connection for each lookup keeps these checks apart from the shared select
            ' connection and from any open transaction.
            Using command As DbCommand = GetNewCommand(commandText, connection, CommandTimeout)
                command.Parameters.AddRange(parameters)
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Maps no connection, no row and NULL to 0. The existence checks therefore answer False when
    ''' the database cannot be asked.
    ''' </summary>
    Private Shared Function Count(ByVal commandText As String, ByVal ParamArray parameters() As DbParameter) As Integer
        Dim result As Object = ExecuteScalar(commandText, parameters)
        If result Is Nothing OrElse IsDBNull(result) Then Return 0
        Return CInt(result)
    End Function

    ''' <summary>
    ''' "Site_ID IN (@Site0, @Site1, …)" for the sites, with the parameters added to parameters.
    ''' </summary>
    Private Shared Function SiteList(ByVal siteIDs As List(Of Guid), ByVal parameters As List(Of DbParameter)) As String
        ' Callers call this only with a non-empty site list, and only once per command, because
        ' the parameter names always start again at @Site0.
        Dim names As New List(Of String)
        For index As Integer = 0 To siteIDs.Count - 1
            ' Example: two sites give "Site_ID IN (@Site0, @Site1)", and two parameters are
            ' appended to the caller's list in the same order.
            names.Add("@Site" & index)
            parameters.Add(CreateParameterWithValue("@Site" & index, DbDataType.UniqueIdentifier, 16, siteIDs(index)))
        Next
        Return String.Format("Site_ID IN ({0})", String.Join(", ", names))
    End Function

    ''' <summary>
    ''' True when a credential other than excludeID, not deleted, has this number in its raw or
    ''' its E-Plex hexadecimal form.
    ''' </summary>
    Public Shared Function CredentialExists(ByVal excludeID As Guid, ByVal hexNumber As String) As Boolean
        ' A blank number never counts as taken, and no query is run.
        If String.IsNullOrWhiteSpace(hexNumber) Then Return False
        ' Excluding the credential's own ID lets an edited credential keep its number. Both stored
        ' forms are compared with the one value, so a number entered in either form is caught.
        Return Count("SELECT COUNT(*) FROM Credential WHERE Deleted = 0 AND ID <> @ID AND (HexNumber = @Hex OR EPlexHexNumber = @Hex)",
                     CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, excludeID),
                     CreateParameterWithValue("@Hex", DbDataType.NVarChar, 50, hexNumber)) > 0
    End Function

    ''' <summary>
    ''' True when the number is the command (master) card of a site.
    ''' </summary>
    Public Shared Function CheckIfCommandCard(ByVal rawHex As String, ByVal ePlexHex As String) As Boolean
        ' The check is skipped only when both forms are blank. One blank form still lets the other
        ' be compared.
        If String.IsNullOrWhiteSpace(rawHex) AndAlso String.IsNullOrWhiteSpace(ePlexHex) Then Return False
        ' Nothing is replaced by an empty string, so each parameter always carries a value. Both
        ' forms are matched against the site's single E-Plex column.
        Return Count("SELECT COUNT(*) FROM [Site] WHERE Deleted = 0 AND EPlexHexNumber IS NOT NULL AND (EPlexHexNumber = @EPlexHex OR EPlexHexNumber = @RawHex)",
                     CreateParameterWithValue("@EPlexHex", DbDataType.NVarChar, 50, If(ePlexHex, String.Empty)),
                     CreateParameterWithValue("@RawHex", DbDataType.NVarChar, 50, If(rawHex, String.Empty))) > 0
    End Function

    ''' <summary>
    ''' The credential (not deleted) with this raw hexadecimal number; Guid.Empty when none.
    ''' </summary>
    Public Shared Function GetCredentialID(ByVal hexNumber As String) As Guid
        ' TOP 1 without ORDER BY returns one of the matches when several credentials share the
        ' number.
        Dim id As Object = ExecuteScalar("SELECT TOP 1 ID FROM Credential WHERE Deleted = 0 AND HexNumber = @Hex",
                                         CreateParameterWithValue("@Hex", DbDataType.NVarChar, 50, If(hexNumber, String.Empty)))
        ' Guid.Empty stands for "no such credential", and also for no database or no connection.
        If id Is Nothing OrElse IsDBNull(id) Then Return Guid.Empty
        Return CType(id, Guid)
    End Function

    Public Shared Function RegistrationKeyExists(ByVal registrationKey As String) As Boolean
        If String.IsNullOrWhiteSpace(registrationKey) Then Return False
        Return Count("SELECT COUNT(*) FROM Credential WHERE Deleted = 0 AND RegistrationKey = @RegistrationKey",
                     CreateParameterWithValue("@RegistrationKey", DbDataType.NVarChar, 50, registrationKey)) > 0
    End Function

    ''' <summary>
    ''' The raw hexadecimal numbers of all credentials that are not deleted.
    ''' </summary>
    Public Shared Function GetHexCredentials() As List(Of String)
        Dim result As New List(Of String)
        ' Failure gives an empty list, the same as a database with no credentials.
        If Not DatabaseState.CanConnect Then Return result
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            ' Rows with a NULL number are filtered out in SQL, so GetString never meets DBNull.
            Using command As DbCommand = GetNewCommand("SELECT HexNumber FROM Credential WHERE Deleted = 0 AND HexNumber IS NOT NULL", connection, CommandTimeout)
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Duplicates are kept: two credentials with the same number give two
                        ' entries.
                        result.Add(reader.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' The PINs (column PIN) in use by credentials enrolled in the sites.
    ''' </summary>
    Public Shared Function GetPINs(ByVal siteIDs As List(Of Guid)) As DataTable
        ' The table is built before any check, so callers always get a PIN column, even on early
        ' return.
        Dim result As New DataTable("PINs")
        result.Columns.Add("PIN", GetType(Integer))
        ' No sites means no PINs in use, and no query is run. This also keeps SiteList from ever
        ' being called with an empty list.
        If siteIDs Is Nothing OrElse siteIDs.Count = 0 OrElse Not DatabaseState.CanConnect Then Return result

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            Dim parameters As New List(Of DbParameter)
            Dim sites As String = SiteList(siteIDs, parameters)
            ' PIN 0 is left out, the same value PINExists treats as "no PIN". DISTINCT lists a PIN
            ' shared by several sites or credentials only once.
            Using command As DbCommand = GetNewCommand("SELECT DISTINCT C.PIN FROM Credential C JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = C.ID " &
                                                       "WHERE C.Deleted = 0 AND C.PIN IS NOT NULL AND C.PIN <> 0 AND CSBS." & sites, connection, CommandTimeout)
                command.Parameters.AddRange(parameters.ToArray)
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' PIN is NOT NULL by the WHERE clause, so GetInt32 always has a value.
                        result.Rows.Add(reader.GetInt32(0))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' True when a credential other than credentialID, not deleted, has the PIN and is enrolled in
    ''' one of the sites; with no sites, in any site or none.
    ''' </summary>
    Public Shared Function PINExists(ByVal pin As Integer, ByVal credentialID As Guid, ByVal siteIDs As List(Of Guid)) As Boolean
        ' PIN 0 never conflicts, and no query is run.
        If pin = 0 Then Return False
        Dim parameters As New List(Of DbParameter) From {
            CreateParameterWithValue("@PIN", DbDataType.Int, 4, pin),
            CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, credentialID)}
        ' Without sites, a credential clashes with any other credential holding the PIN, enrolled
        ' or not.
        Dim commandText As String = "SELECT COUNT(*) FROM Credential C WHERE C.Deleted = 0 AND C.PIN = @PIN AND C.ID <> @ID"
        ' With sites, the parameter list grows. For example, two sites add @Site0 and @Site1 after
        ' @PIN and @ID.
        If siteIDs IsNot Nothing AndAlso siteIDs.Count > 0 Then
            ' EXISTS makes a credential enrolled in several of the sites count once.
            commandText &= " AND EXISTS (SELECT 1 FROM CredentialSettingsBySite CSBS WHERE CSBS.Credential_ID = C.ID AND CSBS." & SiteList(siteIDs, parameters) & ")"
        End If
        Return Count(commandText, parameters.ToArray) > 0
    End Function

    ''' <summary>
    ''' True when another credential enrolled in the site has the PIN this credential has saved.
    ''' </summary>
    Public Shared Function PINExists(ByVal credentialID As Guid, ByVal siteID As Guid) As Boolean
        ' The joined row Own supplies the PIN this credential has saved in the database, so an
        ' unsaved edit is not checked. A credential with PIN 0, or with no stored row, finds no
        ' match.
        Return Count("SELECT COUNT(*) FROM Credential C JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = C.ID " &
                     "JOIN Credential Own ON Own.ID = @ID " &
                     "WHERE C.Deleted = 0 AND C.ID <> @ID AND CSBS.Site_ID = @Site_ID AND C.PIN <> 0 AND C.PIN = Own.PIN",
                     CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, credentialID),
                     CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID)) > 0
    End Function

    ''' <summary>
    ''' The highest number of PINs a site can hold: every PIN from 1 to 65535.
    ''' </summary>
    Public Const MaxNumberOfPINs As Integer = 65535

    ''' <summary>
    ''' True when one of the sites has as many different PINs in use as there can be.
    ''' </summary>
    Public Shared Function ReachedMaxNumberOfPINs(ByVal siteIDs As List(Of Guid)) As Boolean
        If siteIDs Is Nothing OrElse siteIDs.Count = 0 Then Return False
        ' @Max goes first in the list and the site parameters follow. The order matches nothing
        ' but the names, so order is free.
        Dim parameters As New List(Of DbParameter) From {CreateParameterWithValue("@Max", DbDataType.Int, 4, MaxNumberOfPINs)}
        Dim sites As String = SiteList(siteIDs, parameters)
        ' Each chosen site whose distinct non-zero PINs reach 65535 adds one row to the derived
        ' table. Any such row makes the result True. Example: sites with 65535 and 120 PINs give a
        ' count of 1.
        Return Count("SELECT COUNT(*) FROM (SELECT CSBS.Site_ID FROM Credential C JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = C.ID " &
                     "WHERE C.Deleted = 0 AND C.PIN <> 0 AND CSBS." & sites & " GROUP BY CSBS.Site_ID HAVING COUNT(DISTINCT C.PIN) >= @Max) Counted",
                     parameters.ToArray) > 0
    End Function
#End Region

#Region "Bulk Operations and Searches"
    Private Shared Function ExecuteOn(ByVal commandText As String, ByVal transaction As DbTransaction, ByVal ParamArray parameters() As DbParameter) As Object
        ' The command uses the caller's connection and runs under the delete timeout. The caller
        ' owns both the connection and the transaction and must keep them open.
        Using command As DbCommand = GetNewCommand(commandText, transaction.Connection, CommandTimeoutValue.Delete)
            ' Enlisting every bulk statement in the one transaction lets a failed step roll back
            ' the steps before it.
            command.Transaction = transaction
            command.Parameters.AddRange(parameters)
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' "(@Name0, @Name1, …)" for the IDs, with the parameters added to parameters.
    ''' </summary>
    Private Shared Function IDList(ByVal prefix As String, ByVal ids As IEnumerable(Of Guid), ByVal parameters As List(Of DbParameter)) As String
        ' The index comes from names.Count, so numbering starts at 0 for each call. Using a
        ' different prefix per list keeps two lists in one command apart.
        Dim names As New List(Of String)
        For Each id As Guid In ids
            ' Example: prefix "Credential" with three IDs gives "(@Credential0, @Credential1,
            ' @Credential2)".
            Dim name As String = String.Format("@{0}{1}", prefix, names.Count)
            names.Add(name)
            parameters.Add(CreateParameterWithValue(name, DbDataType.UniqueIdentifier, 16, id))
        Next
        Return String.Format("({0})", String.Join(", ", names))
    End Function

    ''' <summary>
    ''' Queues for every panel of the credential's sites a package of the type ("U" update, "D"
    ''' deletion), as DAL.ServerPackage.CredentialPackages does for a loaded credential.
    ''' </summary>
    Public Shared Sub QueuePackages(ByVal credentialID As Guid, ByVal updateType As String, ByVal transaction As DbTransaction)
        ' Panels are found through the credential's CredentialSettingsBySite rows. A deletion must
        ' therefore be queued before BulkDelete removes those rows, or no package is queued. One
        ' row is inserted per qualifying panel of each enrolled site, with the credential ID in
        ' MemoryLocation and the update type in Package.
        ExecuteOn("Insert Into ServerPackage (ID, Site_ID, Panel_ID, [Type], AccessType_ID, Status, DateCreated, DateCompleted, Package, RequestedAction, PackageError, MemoryLocation, MemoryBank, Answer, MemoryAmount) " &
                  "Select NEWID(), csbs.Site_ID, p.ID, Null, Null, 1, GETUTCDATE(), Null, @UpdateType, 49, Null, csbs.Credential_ID, 0, Null, 0 " &
                  "From CredentialSettingsBySite csbs Join Panel p On csbs.Site_ID = p.Site_ID Join DeviceStatus ds ON ds.Device_ID = p.ID " &
                  "Where p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND csbs.Credential_ID = @Credential_ID",
                  transaction,
                  CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID),
                  CreateParameterWithValue("@UpdateType", DbDataType.NVarChar, 4000, updateType))
    End Sub

    ''' <summary>
    ''' Marks the credential deleted and takes it out of its sites and off its person.
    ''' </summary>
    Public Shared Sub BulkDelete(ByVal credentialID As Guid, ByVal principalID As Guid, ByVal transaction As DbTransaction)
        ' The credential row is kept and marked Deleted. Its group and site enrollments go, and
        ' open history entries get a removal time. Last, the link to its person is removed, so the
        ' history still records the person who held it. Times use the server's UTC clock.
        ExecuteOn("UPDATE Credential SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @Credential_ID; " &
                  "DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID; " &
                  "DELETE FROM CredentialSettingsBySite WHERE Credential_ID = @Credential_ID; " &
                  "UPDATE PersonCredentialsHistory SET Removed = GETUTCDATE() WHERE Credential_ID = @Credential_ID AND Removed IS NULL; " &
                  "DELETE FROM PersonCredentials WHERE Credential_ID = @Credential_ID",
                  transaction,
                  CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID),
                  CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, principalID))
    End Sub

    ''' <summary>
    ''' Sets IsActive (the one credential property changed for many at once).
    ''' </summary>
    Public Shared Sub BulkUpdate(ByVal credentialID As Guid, ByVal propertyName As String, ByVal value As Object, ByVal principalID As Guid, ByVal transaction As DbTransaction)
        ' Any other property name throws before the database is touched.
        If propertyName <> "IsActive" Then Throw New ArgumentException("This property cannot be changed for many credentials at once.", "propertyName")
        ' CBool converts the value before the query, so a value that is not boolean fails here
        ' rather than in SQL.
        ExecuteOn("UPDATE Credential SET IsActive = @Value, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @Credential_ID",
                  transaction,
                  CreateParameterWithValue("@Value", DbDataType.Bit, 1, CBool(value)),
                  CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, principalID),
                  CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
    End Sub

    ''' <summary>
    ''' Gives the credential the groups of the site (enrolling it in the site when needed), or
    ''' takes them away.
    ''' </summary>
    Public Shared Sub BulkUpdateGroups(ByVal credentialID As Guid, ByVal siteID As Guid, ByVal groupIDs As List(Of Guid), ByVal addGroups As Boolean, ByVal transaction As DbTransaction)
        ' An empty or missing group list changes nothing, and no site enrollment is created.
        If groupIDs Is Nothing OrElse groupIDs.Count = 0 Then Return
        For Each groupID As Guid In groupIDs
            ' New parameter objects are built for every group, and both branches use them.
            Dim parameters() As DbParameter = {CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID),
                                                CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID),
                                                CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, groupID)}
            If addGroups Then
                ' Enrolls the credential in the site as non-temporary only when it is not enrolled
                ' already, then links the group. Both IF NOT EXISTS guards make a repeated call
                ' add nothing.
                ExecuteOn("IF NOT EXISTS (SELECT 1 FROM CredentialSettingsBySite WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID) " &
                          "INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, IsTemporary) VALUES (@Credential_ID, @Site_ID, 0); " &
                          "IF NOT EXISTS (SELECT 1 FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID AND Group_ID = @Group_ID) " &
                          "INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES (@Credential_ID, @Site_ID, @Group_ID)",
                          transaction, parameters)
            Else
                ' Removing groups leaves the site enrollment in place, even when the last group
                ' goes.
                ExecuteOn("DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID AND Group_ID = @Group_ID",
                          transaction, parameters)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The credential's number as the log shows it.
    ''' </summary>
    Public Shared Function GetNumber(ByVal credentialID As Guid, ByVal transaction As DbTransaction) As String
        ' Runs inside the caller's transaction, so it sees changes made earlier in that
        ' transaction.
        Dim number As Object = ExecuteOn("SELECT Number FROM Credential WHERE ID = @Credential_ID", transaction,
                                         CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
        ' A missing credential and a NULL number both give an empty string.
        Return If(number Is Nothing OrElse IsDBNull(number), String.Empty, CStr(number))
    End Function

    ''' <summary>
    ''' One line per credential ("number - owner") enrolled in a site that the user is not enrolled
    ''' in; empty when there is none.
    ''' </summary>
    Public Shared Function InSiteNotSeenByUser(ByVal credentialIDs As List(Of Guid), ByVal principalID As Guid) As String
        Dim errors As New System.Text.StringBuilder
        ' Unreachable database gives an empty string, the same result as "no problem found".
        If Not DatabaseState.CanConnect Then Return String.Empty
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return String.Empty
            Dim parameters As New List(Of DbParameter) From {CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, principalID)}
            Dim ids As String = IDList("Credential", credentialIDs, parameters)
            ' The LEFT JOIN with IS NULL keeps each site enrollment the principal has no
            ' ValvivioPrincipalSites row for. A missing given name or surname turns the
            ' concatenation NULL, so ISNULL leaves the owner part empty. DISTINCT gives one line
            ' per credential and owner, however many such sites there are.
            Using command As DbCommand = GetNewCommand("SELECT DISTINCT C.ID, C.Number + ' - ' + ISNULL(P.GivenName + ' ' + P.Surname, '') AS ErrorLine FROM CredentialSettingsBySite CSBS " &
                                                       "JOIN Credential C ON C.ID = CSBS.Credential_ID LEFT JOIN PersonCredentials PC ON PC.Credential_ID = C.ID LEFT JOIN Person P ON P.ID = PC.Person_ID " &
                                                       "LEFT JOIN ValvivioPrincipalSites VPS ON VPS.Site_ID = CSBS.Site_ID AND VPS.ValvivioPrincipal_ID = @Principal_ID " &
                                                       "WHERE VPS.Site_ID IS NULL AND C.ID IN " & ids, connection, CommandTimeout)
                command.Parameters.AddRange(parameters.ToArray)
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Lines look like "number - given surname", each ended by a line break.
                        errors.AppendLine(CStr(reader("ErrorLine")))
                    End While
                End Using
            End Using
        End Using
        Return errors.ToString
    End Function

    ''' <summary>
    ''' The owners of the credentials who have no credential with a PIN.
    ''' </summary>
    Public Shared Function PeopleWithoutPIN(ByVal credentialIDs As List(Of Guid)) As List(Of Guid)
        ' Unreachable database gives an empty list, the same as "everyone has a PIN".
        Dim result As New List(Of Guid)
        If Not DatabaseState.CanConnect Then Return result
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            Dim parameters As New List(Of DbParameter)
            Dim ids As String = IDList("Credential", credentialIDs, parameters)
            ' A person counts when none of his credentials that are not deleted holds a non-zero
            ' PIN, not just the credentials passed in. DISTINCT lists each person once.
            Using command As DbCommand = GetNewCommand("SELECT DISTINCT PC.Person_ID FROM PersonCredentials PC WHERE PC.Credential_ID IN " & ids & " " &
                                                       "AND NOT EXISTS (SELECT 1 FROM PersonCredentials PC2 JOIN Credential C ON C.ID = PC2.Credential_ID " &
                                                       "WHERE PC2.Person_ID = PC.Person_ID AND C.Deleted = 0 AND C.PIN IS NOT NULL AND C.PIN <> 0)", connection, CommandTimeout)
                command.Parameters.AddRange(parameters.ToArray)
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(reader.GetGuid(0))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' The IDs (column ID, the key) of the credentials of the found people that match the card
    ''' number, PIN and activity of the criteria.
    ''' </summary>
    Public Shared Function GetFilteredCredentials(ByVal people As DataTable, ByVal criteria As Global.Valvivio.PersonSearchCriteria) As DataTable
        Dim result As New DataTable("Credentials")
        result.Columns.Add("ID", GetType(Guid))
        ' The key lets the reading loop use Rows.Find to skip IDs already added.
        result.PrimaryKey = New DataColumn() {result.Columns("ID")}
        ' No people means no credentials, so the query is skipped and the keyed empty table is
        ' returned.
        If people Is Nothing OrElse people.Rows.Count = 0 OrElse Not DatabaseState.CanConnect Then Return result

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            Dim parameters As New List(Of DbParameter)
            Dim commandText As New System.Text.StringBuilder
            commandText.Append("SELECT C.ID FROM Credential C JOIN PersonCredentials PC ON PC.Credential_ID = C.ID WHERE C.Deleted = 0 AND PC.Person_ID IN ")
            ' Every found person adds one @PersonN parameter, so the IN list grows with the size
            ' of the people table.
            commandText.Append(IDList("Person", (From row As DataRow In people.Rows Select CType(row("ID"), Guid)), parameters))
            If Not String.IsNullOrWhiteSpace(criteria.CardNumber) Then
                commandText.Append(" AND C.Number LIKE @CardNumber")
                ' The trimmed text is wrapped in % wildcards, which makes it a substring match. A
                ' % or _ typed by the user also acts as a wildcard.
                parameters.Add(CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, 52, "%" & criteria.CardNumber.Trim & "%"))
            End If
            Dim pin As Integer
            ' PIN text that does not parse as an integer adds no condition, so it filters nothing
            ' rather than excluding everyone.
            If Not String.IsNullOrWhiteSpace(criteria.PINNumber) AndAlso Integer.TryParse(criteria.PINNumber.Trim, pin) Then
                commandText.Append(" AND C.PIN = @PIN")
                parameters.Add(CreateParameterWithValue("@PIN", DbDataType.Int, 4, pin))
            End If
            Using command As DbCommand = GetNewCommand(commandText.ToString, connection, CommandTimeout)
                command.Parameters.AddRange(parameters.ToArray)
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' A credential linked to more than one listed person comes back once per
                        ' link. Find keeps it to one row.
                        If result.Rows.Find(reader.GetGuid(0)) Is Nothing Then result.Rows.Add(reader.GetGuid(0))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' The credentials the criteria find, one row each keyed on id, with the card's number,
    ''' activity and type and its owner (owner_id, owner_givenName, owner_surname,
    ''' owner_middleName; empty for a card without owner).
    ''' </summary>
    Public Shared Function Search(ByVal criteria As Global.Valvivio.CredentialSearchCriteria, ByVal principalID As Guid) As DataTable
        Dim result As New DataTable("Credentials")
        If Not DatabaseState.CanConnect Then Return result

        ' @Principal_ID is always present, because the visibility test below always uses it.
        Dim parameters As New List(Of DbParameter) From {CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, principalID)}
        ' The test on P.ID keeps cards without an owner, which the LEFT JOINs return with NULL
        ' person columns.
        Dim where As New System.Text.StringBuilder("WHERE C.Deleted = 0 AND (P.ID IS NULL OR P.Deleted = 0) ")

        ' The user sees the cards of his working sites and the cards of no site.
        where.Append("AND (EXISTS (SELECT 1 FROM CredentialSettingsBySite CSBS JOIN ValvivioPrincipalWorkingSites KPS ON KPS.Site_ID = CSBS.Site_ID " &
                     "WHERE CSBS.Credential_ID = C.ID AND KPS.ValvivioPrincipal_ID = @Principal_ID) " &
                     "OR NOT EXISTS (SELECT 1 FROM CredentialSettingsBySite CSBS WHERE CSBS.Credential_ID = C.ID)) ")
        ' Each filter appends an AND condition. Blank criteria add nothing, so an empty search
        ' returns every card the user can see.
        If Not String.IsNullOrWhiteSpace(criteria.CardNumber) Then
            where.Append("AND C.Number LIKE @CardNumber ")
            parameters.Add(CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, 52, "%" & criteria.CardNumber.Trim & "%"))
        End If
        If Not String.IsNullOrWhiteSpace(criteria.Name) Then
            ' The combined given name and surname lets a full name such as "given surname" match,
            ' which no single column would.
            where.Append("AND (P.GivenName LIKE @PName OR P.MiddleName LIKE @PName OR P.Surname LIKE @PName OR (P.GivenName + ' ' + P.Surname) LIKE @PName) ")
            parameters.Add(CreateParameterWithValue("@PName", DbDataType.NVarChar, 152, "%" & criteria.Name.Trim & "%"))
        End If
        If Not String.IsNullOrWhiteSpace(criteria.Description) Then
            where.Append("AND C.Name LIKE @Description ")
            parameters.Add(CreateParameterWithValue("@Description", DbDataType.NVarChar, 52, "%" & criteria.Description.Trim & "%"))
        End If
        ' Only the two listed values narrow the search. Any other value adds no activity
        ' condition.
        If criteria.AnyActiveType.HasValue Then
            Select Case criteria.AnyActiveType.Value
                Case ActiveType.ActiveOnly : where.Append("AND C.IsActive = 1 ")
                Case ActiveType.InactiveOnly : where.Append("AND C.IsActive = 0 ")
            End Select
        End If
        ' WorkingSite and SiteIDs both apply when both are set, so a card must be enrolled in the
        ' working site and in one of the listed sites.
        If criteria.WorkingSite IsNot Nothing Then
            where.Append("AND EXISTS (SELECT 1 FROM CredentialSettingsBySite CSBS WHERE CSBS.Credential_ID = C.ID AND CSBS.Site_ID = @WorkingSite_ID) ")
            parameters.Add(CreateParameterWithValue("@WorkingSite_ID", DbDataType.UniqueIdentifier, 16, criteria.WorkingSite.ID))
        End If
        ' The list is checked as non-empty first, so IDList never produces an empty IN list here.
        If criteria.SiteIDs IsNot Nothing AndAlso criteria.SiteIDs.Count > 0 Then
            where.Append("AND EXISTS (SELECT 1 FROM CredentialSettingsBySite CSBS WHERE CSBS.Credential_ID = C.ID AND CSBS.Site_ID IN " & IDList("Site", criteria.SiteIDs, parameters) & ") ")
        End If
        ' Conditions combine with AND, so NoSite together with a site filter matches no card.
        If criteria.NoSite Then where.Append("AND NOT EXISTS (SELECT 1 FROM CredentialSettingsBySite CSBS WHERE CSBS.Credential_ID = C.ID) ")

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            Using command As DbCommand = GetNewCommand("SELECT C.ID AS id, C.Number AS card_number, C.IsActive AS card_active, C.[Type] AS card_type, " &
                                                       "P.ID AS owner_id, P.GivenName AS owner_givenName, P.Surname AS owner_surname, P.MiddleName AS owner_middleName " &
                                                       "FROM Credential C LEFT JOIN PersonCredentials PC ON PC.Credential_ID = C.ID LEFT JOIN Person P ON P.ID = PC.Person_ID " &
                                                       where.ToString, connection, CommandTimeout)
                command.Parameters.AddRange(parameters.ToArray)
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, CommandTimeout)
                    adapter.Fill(result)
                End Using
            End Using
        End Using
        ' Fill creates the columns from the query, and the check guards against a table that has
        ' none. Keying on id lets callers use Rows.Find by credential.
        If result.Columns.Contains("id") Then result.PrimaryKey = New DataColumn() {result.Columns("id")}
        Return result
    End Function
#End Region
End Class
End Namespace
