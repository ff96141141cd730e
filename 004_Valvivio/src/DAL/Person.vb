Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared cache and adapter for the person rows of the people the logged-in users work with. A
''' person opened on its own (a "direct" person) keeps its row in a table of its own, made by
''' CreateDirect or GetPersonRowFromDb, so it never enters the shared table.
''' </summary>
Friend Class Person
#Region "Events"
    ''' <summary>
    ''' A person held in memory was deleted in the database by someone else.
    ''' </summary>
    Public Shared Event ModifiedPersonRemovedID(ByVal personID As Guid)
    ''' <summary>
    ''' A reload brought a newer copy of the person's row.
    ''' </summary>
    Public Shared Event PersonModified(ByVal personID As Guid)
#End Region

    ''' <summary>
    ''' Names both the database table and the shared ds entry that CreateRow and AddRow receive.
    ''' </summary>
    Private Shared tableName As String = "Person"
    ''' <summary>
    ''' The shared cache of people. MergeRows locks it while Find and GetPeople read it directly,
    ''' and its column count tells whether the schema has been read.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared field initializers run before the body of Shared Sub New, so tableName is already set
    ''' when the table is created there.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreatePersonDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

#Region "Data Adapter Creation"
    Private Shared Function CreatePersonDataAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)

        'Select Command: the people enrolled in the user's working sites, and the people enrolled
        'in no site at all, whom every user sees.
        selectCommand.CommandText = "SELECT P.* FROM Person P WHERE P.Deleted = 0 AND (" &
                                    "EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID " &
                                    "WHERE PSBS.Person_ID = P.ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID) " &
                                    "OR NOT EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS WHERE PSBS.Person_ID = P.ID))"
        ' The select command owns one connection for the life of the adapter; Populate opens and
        ' closes it around each Fill while holding a lock on the command.
        selectCommand.Connection = GetNewConnection()
        ' No source column is given, because Populate sets the value by hand before every Fill.
        selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.SelectCommand = selectCommand

        'Insert Command
        insertCommand.CommandText = "InsertPerson"
        ' Stored procedure: @ID comes from the row, followed by the value parameters shared with
        ' the update.
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Insert and update send the same value columns through AddValueParameters, so a column
        ' added there reaches both InsertPerson and UpdatePerson.
        AddValueParameters(insertCommand)
        newAdapter.InsertCommand = insertCommand

        'Update Command
        updateCommand.CommandText = "UpdatePerson"
        updateCommand.CommandType = CommandType.StoredProcedure
        AddValueParameters(updateCommand)
        ' Original ID and RowVersion go last. They carry the values as loaded, which after a
        ' keepChanges merge are the freshly fetched ones.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        'Delete Command: the person is marked deleted and loses sites, credentials and visits.
        deleteCommand.CommandText = "sp_deletePerson"
        deleteCommand.CommandType = CommandType.StoredProcedure
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This is taken from the Original version of LastUpdateBy, so the procedure receives
        ' whoever last saved the row as it was loaded, not the user who is deleting it.
        deleteCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Original, True, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function

    ''' <summary>
    ''' Each parameter reads the Current version of its source column; ID, RowVersion and Deleted
    ''' are not among them.
    ''' </summary>
    Private Shared Sub AddValueParameters(ByVal command As DbCommand)
        command.Parameters.Add(CreateParameter("@GivenName", DbDataType.NVarChar, 50, "GivenName", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@MiddleName", DbDataType.NVarChar, 50, "MiddleName", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Surname", DbDataType.NVarChar, 50, "Surname", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@PersonType_ID", DbDataType.UniqueIdentifier, 16, "PersonType_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Accessibility", DbDataType.Bit, 1, "Accessibility", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Comment", DbDataType.Image, -1, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, 255, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@SID", DbDataType.NVarChar, 50, "SID", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@ADLinked", DbDataType.Bit, 1, "ADLinked", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@CustomID", DbDataType.NVarChar, 255, "CustomID", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
    End Sub
#End Region

#Region "Populate"
    ''' <summary>
    ''' Reloads the people the principal works with into the shared table. People gone from the
    ''' result leave the table (ModifiedPersonRemovedID is raised for them); newer rows are merged,
    ''' keeping local edits when keepChanges is set, and PersonModified is raised for each.
    ''' Returns False when the database cannot be reached.
    ''' </summary>
    Public Shared Function Populate(ByVal principal As ValvivioPrincipal, Optional ByVal keepChanges As Boolean = False) As Boolean
        ' Returns False without touching the cache when no database or no schema is available.
        If Not DatabaseState.CanConnect Then Return False
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return False

        ' An empty copy with the same columns and primary key; MergeRows looks rows up in it by
        ' ID.
        Dim newTable As DataTable = table.Clone

        ' The adapter, its select command and that command's one connection are shared. The lock
        ' keeps two callers from overwriting each other's principal ID, or from opening and
        ' closing the same connection in the middle of a Fill.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principal.ID
            ' Returning inside the SyncLock releases the lock as the block exits.
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return False
            Try
                theAdapter.Fill(newTable)
            Finally
                ' The connection is closed even when Fill throws, and the exception still reaches
                ' the caller.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' removeMissing is True because newTable holds the principal's full set, so anyone missing
        ' from it is no longer visible to this principal.
        MergeRows(newTable, keepChanges, True)
        Return True
    End Function

    ''' <summary>
    ''' Reloads one person. For a person of the shared table the row is merged there; a direct
    ''' person's row is refreshed in its own table. Returns True when the row was found.
    ''' </summary>
    Public Shared Function RefreshPerson(ByVal id As Guid, ByVal keepChanges As Boolean) As Boolean
        ' Nothing means there is no database or no schema; an empty table means no row has this
        ' ID, whether deleted or not.
        Dim newTable As DataTable = LoadPerson(id)
        If newTable Is Nothing OrElse newTable.Rows.Count = 0 Then Return False

        ' Only a person already in the shared table gets the fetched row merged in. For any other
        ' ID the loaded table is dropped, and True only tells that the row exists.
        Dim sharedRow As DataRow = table.Rows.Find(id)
        If sharedRow IsNot Nothing Then
            ' removeMissing is False because newTable holds one person, and every other cached row
            ' would otherwise count as missing.
            MergeRows(newTable, keepChanges, False)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Merges the fetched rows into the shared table. With removeMissing, rows that were loaded
    ''' from the database and are missing from newTable leave the table.
    ''' </summary>
    Private Shared Sub MergeRows(ByVal newTable As DataTable, ByVal keepChanges As Boolean, ByVal removeMissing As Boolean)
        Dim modifiedIDs As New List(Of Guid)
        Dim removedIDs As New List(Of Guid)

        ' Everything that touches the table happens under its lock, and the events are raised only
        ' after it is released.
        SyncLock table
            If removeMissing Then
                ' ToArray snapshots the rows, since Rows.Remove inside a For Each over the live
                ' collection would throw.
                For Each row As DataRow In table.Rows.Cast(Of DataRow).ToArray
                    ' Unsaved Added rows were never in the database and Deleted rows wait for
                    ' Save, so neither counts as missing.
                    If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Deleted Then Continue For
                    If newTable.Rows.Find(row("ID")) Is Nothing Then
                        removedIDs.Add(CType(row("ID"), Guid))
                        ' Rows.Remove discards the row along with any local edits. The ID is kept
                        ' for ModifiedPersonRemovedID, which is raised for every removed row,
                        ' edited or not.
                        table.Rows.Remove(row)
                    End If
                Next
            End If

            For Each newRow As DataRow In newTable.Rows
                ' Only cached rows count here; a fetched person not yet in the table is merged in
                ' below without raising PersonModified.
                Dim current As DataRow = table.Rows.Find(newRow("ID"))
                ' A row is reported only when the fetched RowVersion compares greater than the
                ' cached one. Example: A is cached and fetched with a newer RowVersion, so
                ' PersonModified(A) is raised; fetched with the same RowVersion, nothing is
                ' raised. A cached row pending deletion is skipped.
                If current IsNot Nothing AndAlso current.RowState <> DataRowState.Deleted AndAlso
                   TimestampOperators.Compare(newRow("RowVersion"), RowVersionToLong(current)) > 0 Then
                    modifiedIDs.Add(CType(newRow("ID"), Guid))
                End If
            Next

            ' Rows are paired by primary key. With keepChanges, edited rows keep their current
            ' values and take the fetched ones as original; otherwise the fetched values replace
            ' them. Extra columns in newTable are ignored.
            table.Merge(newTable, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        ' Removal events come first and modifications second, both on the calling thread, after
        ' the merge is complete and the lock is released.
        For Each id As Guid In removedIDs
            RaiseEvent ModifiedPersonRemovedID(id)
        Next
        For Each id As Guid In modifiedIDs
            RaiseEvent PersonModified(id)
        Next
    End Sub

    ''' <summary>
    ''' Unlike Populate's select, this filters neither on Deleted nor on the principal's sites, so a
    ''' person marked deleted or outside the user's sites is still returned.
    ''' </summary>
    Private Shared Function LoadPerson(ByVal id As Guid) As DataTable
        If Not DatabaseState.CanConnect Then Return Nothing
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

        ' A fresh clone, so the fetched row never lands in the shared table here.
        Dim result As DataTable = table.Clone
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return Nothing
            Using command As DbCommand = GetNewCommand("SELECT * FROM Person WHERE ID = @ID", connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, CommandTimeout)
                    adapter.Fill(result)
                End Using
            End Using
        End Using
        Return result
    End Function
#End Region

#Region "Get Functions"
    ''' <summary>
    ''' The rows of the shared table, loaded for the principal.
    ''' </summary>
    Public Shared Function GetPeople(ByVal principal As ValvivioPrincipal) As IEnumerable(Of DataRow)
        Populate(principal, False)
        ' Populate's result is ignored, so with no database the cached rows are returned as they
        ' are. The Deleted test catches rows that reached the table through RefreshPerson, whose
        ' load does not filter on Deleted. ToList makes a snapshot taken without the lock.
        Return (From row As DataRow In table.Rows Where row.RowState <> DataRowState.Deleted AndAlso Not CBool(row("Deleted")) Select row).ToList
    End Function

    ''' <summary>
    ''' The person's row, read into a table of its own; Nothing when it cannot be read.
    ''' </summary>
    Public Shared Function GetPersonRowFromDb(ByVal id As Guid) As DataRow
        ' Any ID works, including a deleted person or one outside the user's sites. The row lives
        ' in its own clone, so edits leave the shared table alone, and Save adds nothing because
        ' the row is not Detached.
        Dim result As DataTable = LoadPerson(id)
        If result Is Nothing OrElse result.Rows.Count = 0 Then Return Nothing
        Return result.Rows(0)
    End Function

    ''' <summary>
    ''' True when the person is in the database and marked deleted.
    ''' </summary>
    Public Shared Function PersonHasBeenDeleted(ByVal id As Guid) As Boolean
        ' Also returns False when the database is unreachable, so False does not prove the person
        ' exists.
        If Not DatabaseState.CanConnect Then Return False
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return False
            Using command As DbCommand = GetNewCommand("SELECT Deleted FROM Person WHERE ID = @ID", connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
                ' ExecuteScalar gives Nothing when no row matches, so an unknown ID also yields
                ' False.
                Dim deleted As Object = command.ExecuteScalar()
                Return deleted IsNot Nothing AndAlso Not IsDBNull(deleted) AndAlso CBool(deleted)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when another person who is not deleted has this custom ID (compared without case and
    ''' surrounding blanks).
    ''' </summary>
    Public Shared Function CustomPersonIDExists(ByVal customID As String) As Boolean
        ' Blank input and an unreachable database both answer False.
        If String.IsNullOrWhiteSpace(customID) OrElse Not DatabaseState.CanConnect Then Return False
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return False
            ' Counts every non-deleted row whatever its ID, so a person's own stored custom ID is
            ' counted too. Only the given value is trimmed; stored values are compared as saved,
            ' upper-cased on both sides.
            Using command As DbCommand = GetNewCommand("SELECT COUNT(*) FROM Person WHERE Deleted = 0 AND UPPER(CustomID) = UPPER(@CustomID)", connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@CustomID", DbDataType.NVarChar, 255, customID.Trim))
                Return CInt(command.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The shared-table row of the person; Nothing when not loaded.
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' Searches the shared table only, so a direct person's row is never found here.
        Return table.Rows.Find(id)
    End Function
#End Region

#Region "Data Methods"
    ''' <summary>
    ''' A new detached row of the shared table.
    ''' </summary>
    Public Shared Function Create() As DataRow
        ' CreateRow receives only the table name. Save(row, transaction) later adds a Detached row
        ' to the shared table.
        Return CreateRow(tableName)
    End Function

    ''' <summary>
    ''' A new detached row of a table of its own, for a direct person.
    ''' </summary>
    Public Shared Function CreateDirect() As DataRow
        ' A schema is needed because the row's ID column must exist for the assignment below; the
        ' result of FillSchema is not checked.
        If table.Columns.Count = 0 Then FillSchema(table)
        ' Each call clones a new table, and the row's Table property returns it; pass that table
        ' to Save as directTable to keep the person out of the shared table.
        Dim directTable As DataTable = table.Clone
        Dim row As DataRow = directTable.NewRow
        ' The ID is set on the client, so InsertPerson already receives it through @ID.
        row("ID") = Guid.NewGuid
        Return row
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Save(row, transaction, Nothing)
    End Sub

    ''' <summary>
    ''' Writes the row; a new row first joins its table: directTable for a direct person, the
    ''' shared table otherwise.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction, ByVal directTable As DataTable)
        ' Only a Detached row is added; a row already in a table, shared or direct, is saved where
        ' it is.
        If row.RowState = DataRowState.Detached Then
            If directTable IsNot Nothing Then
                SyncLock directTable
                    directTable.Rows.Add(row)
                End SyncLock
            Else
                AddRow(row, tableName)
            End If
        End If
        ' The one adapter serves shared and direct rows alike, because its parameters read the row
        ' by column name and every direct table is a clone of the shared one.
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Marks deleted, inside the site deletion's transaction, the people left enrolled in no site
    ''' that is not deleted.
    ''' </summary>
    Public Shared Sub DeletePeopleNotInSite(ByVal transaction As DbTransaction)
        ' The If passes Nothing instead of reading ID when the thread's principal is not of this
        ' type.
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Acts on the whole Person table, not the cache, and the shared table is not updated.
        ' Example: someone enrolled only in a deleted site is marked deleted; someone in a deleted
        ' and a live site is kept; someone enrolled nowhere is marked too, because NOT EXISTS
        ' finds no row.
        Using command As DbCommand = GetNewCommand("UPDATE Person SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID " &
                                                   "WHERE Deleted = 0 AND NOT EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS JOIN [Site] S ON S.ID = PSBS.Site_ID " &
                                                   "WHERE PSBS.Person_ID = Person.ID AND S.Deleted = 0)", transaction.Connection, CommandTimeoutValue.Delete)
            ' A command on a connection with an open transaction must carry that transaction to
            ' run there.
            command.Transaction = transaction
            command.Parameters.Add(CreateParameterCheckValue("@principalID", DbDataType.UniqueIdentifier, If(principal Is Nothing, Nothing, CType(principal.ID, Object))))
            command.ExecuteNonQuery()
        End Using
    End Sub
#End Region

#Region "Bulk Operations"
    ''' <summary>
    ''' Runs the command text on the transaction with the person's ID as @Person_ID and the other
    ''' parameters given.
    ''' </summary>
    Private Shared Function Execute(ByVal commandText As String, ByVal personID As Guid, ByVal transaction As DbTransaction, ByVal ParamArray parameters() As DbParameter) As Integer
        ' Runs on the transaction's own connection and uses the Delete timeout for every bulk
        ' statement.
        Using command As DbCommand = GetNewCommand(commandText, transaction.Connection, CommandTimeoutValue.Delete)
            command.Transaction = transaction
            ' @Person_ID is always the first parameter, so callers pass only the extra ones; the
            ' function returns the row count that ExecuteNonQuery reports.
            command.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
            command.Parameters.AddRange(parameters)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Marks the person deleted, with his credentials, and removes his links (sp_deletePerson).
    ''' </summary>
    Public Shared Sub BulkDelete(ByVal personID As Guid, ByVal principalID As Guid, ByVal transaction As DbTransaction)
        ' The given principal goes to @principalID, and @Original_RowVersion is passed as NULL
        ' because only an ID is at hand.
        Execute("EXEC sp_deletePerson @Original_ID = @Person_ID, @Original_RowVersion = NULL, @principalID = @principalID", personID, transaction,
                CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, principalID))
    End Sub

    ''' <summary>
    ''' Deletes the people (sp_deletePerson) in the caller's transaction. The panels get the
    ''' deletions person by person, or one full upload per site with fullUpload.
    ''' </summary>
    Public Shared Sub DeletePeople(ByVal peopleIDs As List(Of Guid), ByVal fullUpload As Boolean, ByVal deletedBy As Guid, ByVal transaction As DbTransaction)
        ' The package calls come before the deletions and run in the same transaction, so they
        ' still see the people and credentials as they were before sp_deletePerson. If anything
        ' throws, commit or rollback is left to the caller.
        If fullUpload Then
            ServerPackage.PersonBulkUpdateFullUpload(peopleIDs, transaction)
        Else
            For Each id As Guid In peopleIDs
                ' One package call is made per person, so n people make n calls.
                ServerPackage.UpdateAllPersonCredentialPackages(id, transaction, "D")
            Next
        End If
        ' Each person gets a separate sp_deletePerson call, all in the one transaction.
        For Each id As Guid In peopleIDs
            BulkDelete(id, deletedBy, transaction)
        Next
    End Sub

    ''' <summary>
    ''' Sets one of the person's yes/no columns, IsActive or Accessibility (the property of the
    ''' same name), with the time and user of the change.
    ''' </summary>
    Public Shared Sub BulkUpdate(ByVal personID As Guid, ByVal propertyName As String, ByVal value As Object, ByVal principalID As Guid, ByVal transaction As DbTransaction)
        Dim column As String
        ' The column name is picked from a fixed list because it goes into the SQL text through
        ' String.Format, where a parameter cannot stand. Any other name throws before any SQL
        ' runs.
        Select Case propertyName
            Case "IsActive" : column = "IsActive"
            Case "Accessibility" : column = "Accessibility"
            Case Else : Throw New ArgumentException("This property cannot be changed for many people at once.", "propertyName")
        End Select
        ' CBool turns value into the bit: True or "True" sets 1, and Nothing or False sets 0.
        Execute(String.Format("UPDATE Person SET [{0}] = @Value, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @Person_ID", column), personID, transaction,
                CreateParameterWithValue("@Value", DbDataType.Bit, 1, CBool(value)),
                CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, principalID))
    End Sub

    ''' <summary>
    ''' Enrolls the person in the site unless he is enrolled already.
    ''' </summary>
    Public Shared Sub AddToSite(ByVal personID As Guid, ByVal siteID As Guid, ByVal transaction As DbTransaction)
        ' The IF NOT EXISTS check makes a second call for the same person and site insert nothing,
        ' so callers need not test first.
        Execute("IF NOT EXISTS (SELECT 1 FROM PersonSettingsBySite WHERE Person_ID = @Person_ID AND Site_ID = @Site_ID) " &
                "INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) VALUES (@Person_ID, @Site_ID)", personID, transaction,
                CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
    End Sub

    ''' <summary>
    ''' Takes the person, his credentials and his site optional field values out of the site.
    ''' </summary>
    Public Shared Sub RemoveFromSite(ByVal personID As Guid, ByVal siteID As Guid, ByVal transaction As DbTransaction)
        ' The order is: the group and settings rows of the person's credentials for this site,
        ' then his optional field values there, then the enrollment. The credentials themselves
        ' and rows for other sites are untouched.
        Execute("DELETE CSG FROM CredentialSiteGroups CSG JOIN PersonCredentials PC ON PC.Credential_ID = CSG.Credential_ID WHERE PC.Person_ID = @Person_ID AND CSG.Site_ID = @Site_ID; " &
                "DELETE CSBS FROM CredentialSettingsBySite CSBS JOIN PersonCredentials PC ON PC.Credential_ID = CSBS.Credential_ID WHERE PC.Person_ID = @Person_ID AND CSBS.Site_ID = @Site_ID; " &
                "DELETE FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND Site_ID = @Site_ID; " &
                "DELETE FROM PersonSettingsBySite WHERE Person_ID = @Person_ID AND Site_ID = @Site_ID", personID, transaction,
                CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
    End Sub

    ''' <summary>
    ''' The person's name as the log shows it ("Given Surname").
    ''' </summary>
    Public Shared Function GetName(ByVal personID As Guid, ByVal transaction As DbTransaction) As String
        ' With default settings the concatenation is NULL when either part is NULL. The code below
        ' turns that into an empty string, as it does for an unknown ID.
        Using command As DbCommand = GetNewCommand("SELECT GivenName + ' ' + Surname FROM Person WHERE ID = @Person_ID", transaction.Connection, CommandTimeout)
            command.Transaction = transaction
            command.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
            Dim name As Object = command.ExecuteScalar()
            Return If(name Is Nothing OrElse IsDBNull(name), String.Empty, CStr(name))
        End Using
    End Function
#End Region

#Region "Search"
    ''' <summary>
    ''' The IDs of the people the principal sees that the criteria find, in a table keyed on its
    ''' one column, ID. Text filters match anywhere in their field, without case.
    ''' </summary>
    Public Shared Function GetFilteredPeople(ByVal criteria As Global.Valvivio.PersonSearchCriteria, ByVal principal As ValvivioPrincipal) As DataTable
        ' Keyed on ID so callers can Find a person in it. It is returned empty, never Nothing,
        ' when the database cannot be reached.
        Dim result As New DataTable("People")
        result.Columns.Add("ID", GetType(Guid))
        result.PrimaryKey = New DataColumn() {result.Columns("ID")}
        If Not DatabaseState.CanConnect Then Return result

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            Using command As DbCommand = GetNewCommand(CommandTimeout)
                command.Connection = connection
                ' Every filter below is appended as an AND clause, each only when its criterion is
                ' set; with none set, every non-deleted person visible to the principal is
                ' returned.
                Dim where As New System.Text.StringBuilder("WHERE P.Deleted = 0 ")

                ' Without a principal, the site visibility test is skipped and all people are
                ' searched.
                If principal IsNot Nothing Then
                    where.Append("AND (EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID " &
                                 "WHERE PSBS.Person_ID = P.ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID) " &
                                 "OR NOT EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS WHERE PSBS.Person_ID = P.ID)) ")
                    command.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, principal.ID))
                End If
                If Not String.IsNullOrWhiteSpace(criteria.Name) Then
                    ' Also matches the full name with or without the middle name. The MiddleName
                    ' IS NOT NULL test is there because a NULL middle name would make the
                    ' three-part name NULL.
                    where.Append("AND (P.GivenName LIKE @PName OR P.MiddleName LIKE @PName OR P.Surname LIKE @PName OR (P.GivenName + ' ' + P.Surname) LIKE @PName " &
                                 "OR (P.MiddleName IS NOT NULL AND (P.GivenName + ' ' + P.MiddleName + ' ' + P.Surname) LIKE @PName)) ")
                    ' The value is wrapped in % on both sides, and a %, _ or [ typed by the user
                    ' still acts as a LIKE wildcard. Example: "oan" matches "Joanne".
                    command.Parameters.Add(CreateParameterWithValue("@PName", DbDataType.NVarChar, 152, "%" & criteria.Name.Trim & "%"))
                End If
                If Not String.IsNullOrWhiteSpace(criteria.CardNumber) Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonCredentials PC JOIN Credential C ON C.ID = PC.Credential_ID WHERE PC.Person_ID = P.ID AND C.Deleted = 0 AND C.Number LIKE @CardNumber) ")
                    command.Parameters.Add(CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, 52, "%" & criteria.CardNumber.Trim & "%"))
                End If
                Dim pin As Integer
                ' A PIN that does not parse as an Integer adds no filter at all rather than
                ' matching nobody. Example: "0042" filters on 42, while "12a" is ignored.
                If Not String.IsNullOrWhiteSpace(criteria.PINNumber) AndAlso Integer.TryParse(criteria.PINNumber.Trim, pin) Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonCredentials PC JOIN Credential C ON C.ID = PC.Credential_ID WHERE PC.Person_ID = P.ID AND C.Deleted = 0 AND C.PIN = @PIN) ")
                    command.Parameters.Add(CreateParameterWithValue("@PIN", DbDataType.Int, 4, pin))
                End If
                ' Only ActiveOnly and InactiveOnly add a clause; any other value leaves activity
                ' unfiltered.
                If criteria.AnyActiveType.HasValue Then
                    Select Case criteria.AnyActiveType.Value
                        Case ActiveType.ActiveOnly : where.Append("AND P.IsActive = 1 ")
                        Case ActiveType.InactiveOnly : where.Append("AND P.IsActive = 0 ")
                    End Select
                End If
                ' GroupName and Group are separate EXISTS clauses and may be met by different
                ' credentials of the same person.
                If Not String.IsNullOrWhiteSpace(criteria.GroupName) Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonCredentials PC JOIN CredentialSiteGroups CSG ON CSG.Credential_ID = PC.Credential_ID JOIN [Group] G ON G.ID = CSG.Group_ID " &
                                 "WHERE PC.Person_ID = P.ID AND G.Name LIKE @GName) ")
                    command.Parameters.Add(CreateParameterWithValue("@GName", DbDataType.NVarChar, 52, "%" & criteria.GroupName.Trim & "%"))
                End If
                If criteria.Group IsNot Nothing Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonCredentials PC JOIN CredentialSiteGroups CSG ON CSG.Credential_ID = PC.Credential_ID WHERE PC.Person_ID = P.ID AND CSG.Group_ID = @Group_ID) ")
                    command.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, criteria.Group.ID))
                End If
                If Not String.IsNullOrWhiteSpace(criteria.OptionalField) Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonOptionalFields POF WHERE POF.Person_ID = P.ID AND POF.Value LIKE @OptionalFieldValue) ")
                    command.Parameters.Add(CreateParameterWithValue("@OptionalFieldValue", DbDataType.NVarChar, 102, "%" & criteria.OptionalField.Trim & "%"))
                End If
                If Not String.IsNullOrWhiteSpace(criteria.CustomPersonIdentifier) Then
                    where.Append("AND P.CustomID LIKE @CustomID ")
                    command.Parameters.Add(CreateParameterWithValue("@CustomID", DbDataType.NVarChar, 257, "%" & criteria.CustomPersonIdentifier.Trim & "%"))
                End If
                If criteria.TodaysVisitsOnly Then
                    ' Today is local time; both bounds are converted to UTC, giving a half-open
                    ' range from local midnight to the next midnight.
                    where.Append("AND EXISTS (SELECT 1 FROM PeopleByVisit PBV JOIN Visit V ON V.ID = PBV.Visit_ID WHERE PBV.Person_ID = P.ID AND V.Deleted = 0 AND V.Arrival >= @DayStart AND V.Arrival < @DayEnd) ")
                    command.Parameters.Add(CreateParameterWithValue("@DayStart", DbDataType.DateTime, 8, Utils.ConvertDateToUTCDate(Today)))
                    command.Parameters.Add(CreateParameterWithValue("@DayEnd", DbDataType.DateTime, 8, Utils.ConvertDateToUTCDate(Today.AddDays(1))))
                End If
                If criteria.VisitStatus.HasValue Then
                    where.Append("AND EXISTS (SELECT 1 FROM PeopleByVisit PBV JOIN Visit V ON V.ID = PBV.Visit_ID WHERE PBV.Person_ID = P.ID AND V.Deleted = 0 AND V.Status = @VisitStatus) ")
                    command.Parameters.Add(CreateParameterWithValue("@VisitStatus", DbDataType.Int, 4, CInt(criteria.VisitStatus.Value)))
                End If
                If Not String.IsNullOrWhiteSpace(criteria.SiteName) Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS JOIN [Site] S ON S.ID = PSBS.Site_ID WHERE PSBS.Person_ID = P.ID AND S.Deleted = 0 AND S.Name LIKE @SiteName) ")
                    command.Parameters.Add(CreateParameterWithValue("@SiteName", DbDataType.NVarChar, 102, "%" & criteria.SiteName.Trim & "%"))
                End If
                If criteria.PersonType IsNot Nothing Then
                    where.Append("AND P.PersonType_ID = @PersonType_ID ")
                    command.Parameters.Add(CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, 16, criteria.PersonType.ID))
                End If
                ' Setting both flags together leaves nothing, since a person's one PersonType
                ' cannot be visitor and employee at once.
                If criteria.AnyVisitorPersonType Then where.Append("AND EXISTS (SELECT 1 FROM PersonType PT WHERE PT.ID = P.PersonType_ID AND PT.IsVisitor = 1) ")
                If criteria.AnyEmployeePersonType Then where.Append("AND EXISTS (SELECT 1 FROM PersonType PT WHERE PT.ID = P.PersonType_ID AND PT.IsVisitor = 0) ")
                If criteria.WorkingSite IsNot Nothing Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS WHERE PSBS.Person_ID = P.ID AND PSBS.Site_ID = @WorkingSite_ID) ")
                    command.Parameters.Add(CreateParameterWithValue("@WorkingSite_ID", DbDataType.UniqueIdentifier, 16, criteria.WorkingSite.ID))
                End If
                ' One parameter is made per site, @Site0, @Site1 and so on, and joined into the IN
                ' list; an empty list adds no clause.
                If criteria.SiteIDs IsNot Nothing AndAlso criteria.SiteIDs.Count > 0 Then
                    Dim names As New List(Of String)
                    For index As Integer = 0 To criteria.SiteIDs.Count - 1
                        names.Add("@Site" & index)
                        command.Parameters.Add(CreateParameterWithValue("@Site" & index, DbDataType.UniqueIdentifier, 16, criteria.SiteIDs(index)))
                    Next
                    where.AppendFormat("AND EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS WHERE PSBS.Person_ID = P.ID AND PSBS.Site_ID IN ({0})) ", String.Join(", ", names))
                End If
                ' Combined with WorkingSite, SiteIDs or SiteName, this clause can match nobody.
                If criteria.NoSite Then where.Append("AND NOT EXISTS (SELECT 1 FROM PersonSettingsBySite PSBS WHERE PSBS.Person_ID = P.ID) ")
                ' The start is inclusive from the beginning of its day. The end below is exclusive
                ' at the next midnight, so an end day D becomes ValidTo earlier than D plus one
                ' day at 00:00 local time, in UTC. The two bounds are separate EXISTS clauses, so
                ' different credential settings may satisfy each one.
                If criteria.ExpiryStartDate.HasValue Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonCredentials PC JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = PC.Credential_ID WHERE PC.Person_ID = P.ID AND CSBS.ValidTo >= @ExpiryStart) ")
                    command.Parameters.Add(CreateParameterWithValue("@ExpiryStart", DbDataType.DateTime, 8, Utils.ConvertDateToUTCDate(criteria.ExpiryStartDate.Value.Date)))
                End If
                If criteria.ExpiryEndDate.HasValue Then
                    where.Append("AND EXISTS (SELECT 1 FROM PersonCredentials PC JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = PC.Credential_ID WHERE PC.Person_ID = P.ID AND CSBS.ValidTo < @ExpiryEnd) ")
                    command.Parameters.Add(CreateParameterWithValue("@ExpiryEnd", DbDataType.DateTime, 8, Utils.ConvertDateToUTCDate(criteria.ExpiryEndDate.Value.Date.AddDays(1))))
                End If

                ' Each person appears once, since every filter is an EXISTS or a column test, so
                ' adding the IDs to the keyed table cannot collide.
                command.CommandText = "SELECT P.ID FROM Person P " & where.ToString
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Rows.Add(reader.GetGuid(0))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function
#End Region
End Class
End Namespace
