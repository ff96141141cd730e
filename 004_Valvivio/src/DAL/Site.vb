' Manages site data: a shared in-memory table of sites that is kept in step with the database,
' plus standalone queries about sites. A single shared adapter loads the sites linked to a
' principal and writes changes back through the InsertSite, UpdateSite and sp_deleteSite stored
' procedures. Populate and GetSites read from the database, merge the result into the shared
' table, and raise SiteChanged with the IDs whose RowVersion differs from the cached copy. Create,
' Save, Delete and AcceptChanges pass the work on to Common; Delete must run before the Save that
' sends the deletion, because it sets the principal parameter of the delete command. The other
' functions open their own connection, and when that connection fails to open they log the error,
' set DatabaseState.CanConnect to False and return a fallback value.
Imports Valvivio.Enums

Imports System.Data.Common
Imports System.Text

Namespace DAL
''' <summary>
''' Every member is Shared, so the cached table, the adapter and the SiteChanged event each exist
''' once in the application domain and are shared by all callers and threads.
''' </summary>
Friend Class Site
    ''' <summary>
    ''' Shared fields are initialised in the order they are declared, so tableName has to stay above
    ''' the table initialiser that reads it.
    ''' </summary>
    Private Shared tableName As String = "Site"
    ''' <summary>
    ''' Built once, the first time the class is used, and reused for every Populate and Save, which
    ''' is why its select and delete parameters are set again on each call.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateSiteDataAdapter()

    ''' <summary>
    ''' The shared cache that Populate and GetSites merge into; its primary key lets Rows.Find and
    ''' Merge match rows by ID.
    ''' </summary>
    Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

    ''' <summary>
    ''' Raised by Populate and GetSites with the cached table as sender, and only when at least one
    ''' cached row's RowVersion differs from the database or is DBNull.
    ''' </summary>
    Friend Shared Event SiteChanged As EventHandler(Of SiteChangedEventArgs)


    ''' <summary>
    ''' Builds the shared adapter: a select query for each principal and stored-procedure commands
    ''' for insert, update and delete, with every parameter mapped to a column of the Site row.
    ''' </summary>
    Private Shared Function CreateSiteDataAdapter() As Data.Common.DbDataAdapter
        Dim adapter As DbDataAdapter = Common.GetNewDataAdapter

        'Create Select Parameters
        Dim selectCommand As DbCommand = Common.GetNewCommand(90)

        ' Only sites linked to the principal through ValvivioPrincipalSites are loaded, sorted by
        ' name. Deleted sites are not filtered out here.
        selectCommand.CommandText = "SELECT [Site].* FROM   [Site]        INNER JOIN ValvivioPrincipalSites ON [Site].ID = ValvivioPrincipalSites.Site_ID WHERE  ValvivioPrincipalSites.ValvivioPrincipal_ID = @ValvivioPrincipal_ID  ORDER BY [Site].Name"
        ' One connection object belongs to the select command for its whole life; Populate opens
        ' and closes it around each Fill while holding the command lock.
        selectCommand.Connection = Common.GetNewConnection

        ' Has no value at build time; Populate sets it to the requested principal ID before every
        ' Fill.
        selectCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))


        adapter.SelectCommand = selectCommand

        'Create Insert Parameters
        Dim insertCommand As DbCommand = Common.GetNewCommand(90)

        ' Inserts use the stored procedure, and each parameter reads the Current version of its
        ' column, so ID and every non-null field must already be set in the row when it is saved.
        insertCommand.CommandText = "InsertSite"
        insertCommand.CommandType = CommandType.StoredProcedure

        insertCommand.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 100, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Description", DbDataType.NVarChar, 255, "Description", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@PollingSuspended", DbDataType.Bit, 1, "PollingSuspended", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@AutoUpdate", DbDataType.Bit, 1, "AutoUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@DefaultTimeZone_ID", DbDataType.UniqueIdentifier, 16, "DefaultTimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@ADAgent", DbDataType.Bit, 1, "ADAgent", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@ExtendedMemory", DbDataType.Bit, 1, "ExtendedMemory", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@ResetAntiPassbackTime", DbDataType.Int, 4, "ResetAntiPassbackTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@EPlexMasterPIN", DbDataType.Int, 4, "EPlexMasterPIN", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SiteCode", DbDataType.NVarChar, 50, "SiteCode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@CardNumber", DbDataType.NVarChar, 50, "CardNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@EPlexHexNumber", DbDataType.NVarChar, 50, "EPlexHexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@CustomID", DbDataType.NVarChar, 255, "CustomID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SiteNotes", DbDataType.NVarChar, 500, "SiteNotes", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@DefaultCredentialType", DbDataType.Int, 4, "DefaultCredentialType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        ' LastUpdate and LastUpdateBy are taken from the row as it stands; nothing in this class
        ' fills them, so the caller has to set them before Save.
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

        adapter.InsertCommand = insertCommand

        'Create Update Parameters
        Dim updateCommand As DbCommand = Common.GetNewCommand(90)

        ' Updates send the Current values of the editable columns, while the row to change is
        ' identified by the Original parameters at the end of the list.
        updateCommand.CommandText = "UpdateSite"
        updateCommand.CommandType = CommandType.StoredProcedure

        ' SiteCode is sent on insert but is not a parameter of the update command.
        updateCommand.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 100, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Description", DbDataType.NVarChar, 255, "Description", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@PollingSuspended", DbDataType.Bit, 1, "PollingSuspended", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@AutoUpdate", DbDataType.Bit, 1, "AutoUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@DefaultTimeZone_ID", DbDataType.UniqueIdentifier, 16, "DefaultTimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@ADAgent", DbDataType.Bit, 1, "ADAgent", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@ExtendedMemory", DbDataType.Bit, 1, "ExtendedMemory", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@ResetAntiPassbackTime", DbDataType.Int, 4, "ResetAntiPassbackTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@EPlexMasterPIN", DbDataType.Int, 4, "EPlexMasterPIN", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@CardNumber", DbDataType.NVarChar, 50, "CardNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@EPlexHexNumber", DbDataType.NVarChar, 50, "EPlexHexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@CustomID", DbDataType.NVarChar, 255, "CustomID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SiteNotes", DbDataType.NVarChar, 500, "SiteNotes", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@DefaultCredentialType", DbDataType.Int, 4, "DefaultCredentialType", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Taken from the Original version, so the stored procedure targets the database row with
        ' the ID the row had when it was loaded, even if the in-memory ID was changed.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' The RowVersion the row had when it was loaded is passed as an 8-byte binary value, which
        ' lets the stored procedure compare it with the current database value.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.UpdateCommand = updateCommand

        ' Create Delete Parameters
        Dim deleteCommand As DbCommand = Common.GetNewCommand(90)

        deleteCommand.CommandText = "sp_deleteSite"
        deleteCommand.CommandType = CommandType.StoredProcedure
        deleteCommand.CommandTimeout = 600 'Deleting a site can take a lot of time due to triggers, so I increased the timeout here (10 mins)

        ' A deleted DataRow has no Current version, so the ID has to come from the Original
        ' version for the adapter to read it.
        deleteCommand.Parameters.Add(Common.CreateParameter("@siteID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16)) 'No input value because we don't know it here, but we will in the manager Delete function

        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function


    ''' <summary>
    ''' Loads the sites of one principal and merges them into the cache; with preserveChanges True,
    ''' local edits that have not been saved keep their current values, and otherwise the database
    ''' values replace them.
    ''' </summary>
    Public Shared Sub Populate(ByVal principalID As Guid, ByVal preserveChanges As Boolean)
        ' When the database is known to be unreachable, the cache is left unchanged and no event
        ' is raised.
        If Not DatabaseState.CanConnect Then
            Return
        End If

        ' An empty column set means the schema has not been loaded yet; if loading it fails, the
        ' method ends without touching the database.
        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table) Then
                Exit Sub
            End If
        End If

        ' Clone copies only the schema and primary key, so dbtable starts empty and after Fill
        ' holds only rows from this query.
        Dim dbtable As DataTable = Common.ds.Tables(tableName).Clone

        ' The adapter and its select command are shared by every caller. The lock keeps one thread
        ' from changing @ValvivioPrincipal_ID or using the connection while another is filling.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID

            Try
                ' A failed open logs the error, marks the database unreachable so later calls
                ' return early, and leaves through the SyncLock, which releases the lock.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Try
                ' The Finally closes the shared connection even when Fill throws; the exception
                ' then leaves the method and the cache is not merged.
                theAdapter.Fill(dbtable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' GetChanges returns Nothing when no rows are added, modified or deleted, which skips the
        ' reconciliation below.
        Dim changes As DataTable = table.GetChanges

        If changes IsNot Nothing Then
            ' Merges the database rows into the pending changes: with preserveChanges True, a
            ' locally edited row keeps its Current values and takes the database values as its
            ' Original, so a later update sends the new RowVersion.
            changes.Merge(dbtable, preserveChanges)
            ' Copies the reconciled pending rows back over the fresh database rows, so the final
            ' merge into the cache brings back the local edits instead of discarding them.
            dbtable.Merge(changes, False)
        End If

        ' A snapshot taken before the merge; the RowVersion comparison below needs the values the
        ' cache held before they were overwritten.
        Dim originalTable As DataTable = table.Copy

        ' Locks on the table itself, so other code that also locks it does not read it halfway
        ' through the merge; preserveChanges False lets incoming values replace the cached ones,
        ' and MissingSchemaAction.Ignore drops columns the cache does not have.
        SyncLock table
            'Merge in the changes that were read from the database.
            table.Merge(dbtable, False, MissingSchemaAction.Ignore)
        End SyncLock

        ' Example: a cached row with RowVersion 0x01 that the database now holds at 0x02 is
        ' listed, a row whose RowVersion is unchanged is not, and a cached row with DBNull
        ' RowVersion is always listed; rows found only in the database are left out by the join.
        Dim updatedRowIDs As IEnumerable(Of Guid) = From orow In originalTable.Rows.Cast(Of DataRow)
                                                    Join dbrow In dbtable.Rows.Cast(Of DataRow)
                                                      On orow("ID") Equals dbrow("ID")
                                                    Where IsDBNull(orow("RowVersion")) _
                                                        OrElse TimestampOperators.Compare(dbrow("RowVersion"), orow("RowVersion")) <> 0
                                                    Select orow.Field(Of Guid)("ID")

        ' The query runs lazily, so it is evaluated here by Count and again by ToList, both over
        ' the snapshot and dbtable, which are no longer changed at this point.
        If updatedRowIDs.Count > 0 Then
            RaiseEvent SiteChanged(table, New SiteChangedEventArgs(updatedRowIDs.ToList))
        End If
    End Sub

    ''' <summary>
    ''' The new row is returned detached; Save adds it to the cached table before writing, so that
    ''' the adapter sees it as Added and calls InsertSite.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Return Common.CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        ' Sets the shared delete parameter from the calling thread's principal before the row is
        ' deleted. DirectCast throws InvalidCastException if that principal is not a
        ' ValvivioPrincipal.
        theAdapter.DeleteCommand.Parameters("@principalID").Value = DirectCast(Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID
        Common.DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Single-row save: a detached row (for example one from Create) is first added to the cached
    ''' table, then saved through the shared adapter inside the caller's transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row.RowState = DataRowState.Detached Then
            Common.AddRow(row, tableName, True)
        End If

        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Unlike the single-row overload, this one does not add detached rows to the table first; the
    ''' rows are passed to Common.Save as they are.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Usually called after a successful Save, so that saved rows become Unchanged and their
    ''' Original values match the database.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Lets callers compare the highest RowVersion stored for sites with an earlier value and tell
    ''' whether anything has changed since then.
    ''' </summary>
    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

    ''' <summary>
    ''' Removes the rows from the DataSet table without marking them Deleted, so the adapter never
    ''' sends sp_deleteSite for them; this only drops them from memory.
    ''' </summary>
    Friend Shared Sub RemoveRows(ByVal rows As List(Of DataRow))
        For Each row As DataRow In rows
            Common.ds.Tables(tableName).Rows.Remove(row) 'This will cause .RowState to become Detached. 
        Next
    End Sub

    ''' <summary>
    ''' Looks up one name on a new connection; returns Nothing when the database is unreachable,
    ''' when opening fails, or when no site has that ID.
    ''' </summary>
    Public Shared Function GetSiteName(ByVal site_ID As Guid) As String
        Dim returnData As String = Nothing

        'Check if we can connect to the database and get out of here fast, else try to connect
        If Not DatabaseState.CanConnect Then
            Return returnData
        End If

        ' This method opens its own connection and disposes of it in the Using blocks, apart from
        ' the shared adapter's connection.
        Using cn As DbConnection = Common.GetNewConnection
            Using cm As DbCommand = Common.GetNewCommand("SELECT Name FROM Site WHERE ID = @ID", cn, 90)
                cm.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", site_ID))

                Try
                    cn.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return returnData
                End Try

                ' CloseConnection closes the connection when the reader closes, and SingleRow
                ' tells the provider that at most one row is expected.
                Using r As DbDataReader = cm.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                    If r.Read Then
                        returnData = CStr(r.Item(0))
                    End If

                    r.Close()
                End Using
            End Using
        End Using

        Return returnData
    End Function

    ''' <summary>
    ''' Runs on a connection the caller supplies, which must already be open, and neither opens nor
    ''' closes it; returns String.Empty, not Nothing, when no site matches.
    ''' </summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Dim result As String = String.Empty
        Using command As DbCommand = Common.GetNewCommand(90)
            command.CommandText = "SELECT [Name] FROM Site WHERE ID = @ID"
            command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            ' No transaction is attached, so the command runs on the connection as it is given.
            command.Connection = connection

            Using reader As DbDataReader = command.ExecuteReader
                If reader.HasRows Then
                    ' The loop keeps overwriting result, so if more than one row came back, the
                    ' last one read would be returned.
                    While reader.Read
                        result = CStr(reader("Name"))
                    End While
                End If
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Counts the active groups linked to the site through SiteGroups; the database state is not
    ''' checked first, but a failed open still marks it unreachable and returns 0.
    ''' </summary>
    Public Shared Function GetActiveGroupCount(ByVal siteID As Guid) As Integer
        Dim sql As String = "SELECT Count(Group_ID) FROM   SiteGroups Join [Group] ON SiteGroups.Group_ID = [Group].ID Where  SiteGroups.Site_ID = @SiteID and [Group].Active = 1 "

        Using connection As DbConnection = Common.GetNewConnection

            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return 0
            End Try

            Using cmd As DbCommand = Common.GetNewCommand(sql, connection, 90)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))

                Using r As DbDataReader = cmd.ExecuteReader
                    ' COUNT always returns exactly one row, so Read is True in practice; in an
                    ' Integer function, Return Nothing gives 0.
                    If r.Read Then
                        Return CType(r.GetValue(0), Integer)
                    Else
                        Return Nothing
                    End If
                End Using

            End Using

        End Using

        Return 0
    End Function

    ''' <summary>
    ''' Counts the distinct non-deleted credentials that have settings for the site, are active, and
    ''' belong to at least one active person.
    ''' </summary>
    Public Shared Function GetActiveCredentialCount(ByVal siteID As Guid) As Integer
        ' DISTINCT makes a credential held by two active people count once, not twice, because the
        ' PersonCredentials join returns one row per holder.
        Dim sql As String = ("SELECT Count(DISTINCT(Credential.ID)) " &
"FROM   Credential " &
"       INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
"       INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID " &
"       INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
"WHERE  (Credential.IsActive = 1 And Credential.Deleted = 0) " &
"       AND (Person.IsActive = 1 And Credential.Deleted = 0) " &
"       AND CredentialSettingsBySite.Site_ID = @SiteID")


        Using connection As DbConnection = Common.GetNewConnection

            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return 0
            End Try

            Using cmd As DbCommand = Common.GetNewCommand(sql, connection, 90)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))

                Using r As DbDataReader = cmd.ExecuteReader
                    If r.Read Then
                        Return CType(r.GetValue(0), Integer)
                    Else
                        Return Nothing
                    End If
                End Using

            End Using

        End Using

        Return 0
    End Function

    ''' <summary>
    ''' Counts the distinct non-deleted credentials with settings for the site where the credential
    ''' or one of its people is inactive.
    ''' </summary>
    Public Shared Function GetInactiveCredentialCount(ByVal siteID As Guid) As Integer
        ' This count and the active count are worked out separately, so a credential linked to
        ' both an active and an inactive person is counted by both.
        Dim sql As String = ("SELECT Count(DISTINCT(Credential.ID)) " &
"FROM   Credential " &
"       INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
"       INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID " &
"       INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
"WHERE  (Credential.IsActive = 0 OR Person.IsActive = 0 ) " &
"       AND Credential.Deleted = 0 " &
"       AND CredentialSettingsBySite.Site_ID = @SiteID")


        Using connection As DbConnection = Common.GetNewConnection

            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return 0
            End Try

            Using cmd As DbCommand = Common.GetNewCommand(sql, connection, 90)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))

                Using r As DbDataReader = cmd.ExecuteReader
                    If r.Read Then
                        Return CType(r.GetValue(0), Integer)
                    Else
                        Return Nothing
                    End If
                End Using

            End Using

        End Using

        Return 0
    End Function

    ''' <summary>
    ''' Reports whether the PIN matches the master PIN of any non-deleted site for which the given
    ''' credential has settings; returns False when the database is unreachable.
    ''' </summary>
    Friend Shared Function IsMasterPIN(ByVal pin As Integer, ByVal currentCredentialID As Guid) As Boolean
        If Not DatabaseState.CanConnect Then
            Return False
        End If

        Using connection As DbConnection = Common.GetNewConnection

            Dim sql As New StringBuilder
            ' The temporary table belongs to this connection's session, so several callers on
            ' separate connections do not interfere with each other.
            sql.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")
            sql.Append("INSERT INTO #SiteIDs (ID) (SELECT Site_ID FROM CredentialSettingsBySite WHERE Credential_ID = @currentCredentialID); ")
            ' Compares the first five digits of the master PIN, zero-padded to eight digits, with
            ' the PIN zero-padded to five: a master PIN of 1234567 becomes 01234567 and then
            ' 01234, which matches a PIN of 1234, padded to 01234.
            sql.Append("SELECT TOP 1 [Site].ID FROM [Site] INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = [Site].ID WHERE LEFT(RIGHT('00000000' + CONVERT(varchar(8), [Site].EPlexMasterPIN), 8), 5) = RIGHT('00000' + CONVERT(varchar(5), @Number), 5) AND [Deleted] = 0 ; ")
            sql.Append("DROP TABLE #SiteIDs;")

            Using command As DbCommand = Common.GetNewCommand(sql.ToString, connection, 90)
                command.Parameters.Add(Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, CType(pin, Object)))
                command.Parameters.Add(Common.CreateParameterWithValue("@currentCredentialID", DbDataType.UniqueIdentifier, 16, currentCredentialID))

                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return False
                End Try

                Using reader As DbDataReader = command.ExecuteReader
                    ' CREATE and INSERT produce no result set, so HasRows reports whether the
                    ' SELECT found a matching site.
                    Return reader.HasRows
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Does the same master PIN check as the overload above, but on a list of site IDs the caller
    ''' supplies; an empty list leaves the temporary table empty, so the result is False.
    ''' </summary>
    Friend Shared Function IsMasterPIN(ByVal pin As Integer, ByVal SiteIDs As List(Of Guid)) As Boolean
        If Not DatabaseState.CanConnect Then
            Return False
        End If

        Using connection As DbConnection = Common.GetNewConnection

            Dim sql As New StringBuilder
            sql.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")
            ' Each Guid is written as its own INSERT statement, so the batch gets longer with
            ' every site in the list.
            For Each ID As Guid In SiteIDs
                sql.Append(String.Format("INSERT INTO #SiteIDs (ID) VALUES ('{0}'); ", ID.ToString))
            Next
            sql.Append("SELECT TOP 1 [Site].ID FROM [Site] INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = [Site].ID WHERE LEFT(RIGHT('00000000' + CONVERT(varchar(8), [Site].EPlexMasterPIN), 8), 5) = RIGHT('00000' + CONVERT(varchar(5), @Number), 5) AND [Deleted] = 0 ; ")
            sql.Append("DROP TABLE #SiteIDs;")

            Using command As DbCommand = Common.GetNewCommand(sql.ToString, connection, 90)
                command.Parameters.Add(Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, CType(pin, Object)))

                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return False
                End Try

                Using reader As DbDataReader = command.ExecuteReader
                    Return reader.HasRows
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Reads the SiteCode of a non-deleted site and converts it to an Integer; returns 0 when
    ''' opening fails or when the site is missing or deleted.
    ''' </summary>
    Public Shared Function GetEPlexExternalCode(ByVal Site As Valvivio.Site) As Integer
        Dim sql As String = "SELECT SiteCode FROM [Site] WHERE Deleted = 0 AND ID = @Site_ID "

        Using connection As DbConnection = Common.GetNewConnection

            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return 0
            End Try

            Using cmd As DbCommand = Common.GetNewCommand(sql, connection, 90)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", Site.ID))

                Using r As DbDataReader = cmd.ExecuteReader
                    If r.Read Then
                        ' SiteCode is sent as NVarChar by the insert command, so CType parses the
                        ' string here, and a value that is not a number throws
                        ' InvalidCastException.
                        Return CType(r.GetValue(0), Integer)
                    Else
                        Return Nothing
                    End If
                End Using

            End Using

        End Using

        Return 0
    End Function

    ''' <summary>
    ''' Returns the non-zero master PINs of all non-deleted sites, or Nothing when the database is
    ''' unreachable or the connection fails to open.
    ''' </summary>
    Friend Shared Function GetMasterPINs() As IEnumerable(Of Integer)
        Dim returnData As IEnumerable(Of Integer) = Nothing

        'Check if we can connect to the database and get out of here fast, else try to connect
        If Not DatabaseState.CanConnect Then
            Return returnData
        End If

        ' The connection and command are typed as SqlClient classes, so this method relies on
        ' Common handing back SQL Server objects.
        Using connection As SqlClient.SqlConnection = Common.GetNewConnection

            ' In SQL, a NULL EPlexMasterPIN fails the <> 0 test, so no DBNull reaches Field(Of
            ' Integer) below.
            Dim sql As String = "SELECT [EPlexMasterPIN] FROM [Site] WHERE [Deleted] = 0 AND [EPlexMasterPIN] <> 0"

            Using command As SqlClient.SqlCommand = Common.GetNewCommand(sql, connection, 90)

                'Get the table from the database
                If Common.OpenConnection(connection) Then
                    Dim selectDataset As New DataSet
                    Dim selectAdapter As SqlClient.SqlDataAdapter = Common.GetNewDataAdapter(command, 90)

                    Try
                        selectAdapter.Fill(selectDataset)

                        ' The query is lazy but runs over the in-memory DataSet, so the caller can
                        ' still enumerate it after the connection is closed and disposed.
                        returnData = (From r In selectDataset.Tables(0)
                                      Select r.Field(Of Integer)("EPlexMasterPIN"))
                    Finally
                        connection.Close()
                    End Try
                Else
                    Return Nothing
                End If

            End Using

        End Using

        Return returnData
    End Function

    'String is a Hexadecimal value of the internal code that identifies the site.
    Friend Shared Function GetMasterEPlexHexCredentials() As List(Of String)
        ' The list is filled only after both checks pass; the caller gets Nothing for a database
        ' failure and an empty list when no site has a hex number.
        Dim cards As New List(Of String)()

        If Not DatabaseState.CanConnect Then
            Return Nothing
        End If

        Using connection As DbConnection = Common.GetNewConnection
            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return Nothing
            End Try

            ' NOLOCK reads without waiting for locks held by other transactions, so changes that
            ' are not yet committed can appear in the list.
            Using command As DbCommand = Common.GetNewCommand("SELECT EPlexHexNumber FROM [Site] WITH (NOLOCK) WHERE [Deleted] = 0 AND EPlexHexNumber IS NOT NULL", connection, 90)
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            cards.Add(CStr(reader(0)))
                        End While
                    End If
                End Using
            End Using

        End Using

        Return cards
    End Function

    'Values are: Unique Master EPlexHexNumber
    Friend Shared Function IsMasterCredential(ByVal EPlexHex As String) As Boolean
        ' When the database cannot be reached, the value is treated as a master credential and
        ' True is returned, both here and when opening fails below.
        If Not DatabaseState.CanConnect Then
            Return True
        End If

        Using connection As DbConnection = Common.GetNewConnection
            ' The command comes straight from the connection rather than from
            ' Common.GetNewCommand, so the 90 passed elsewhere is not applied here.
            Using command As DbCommand = connection.CreateCommand

                command.CommandText = "SELECT Top 1 * FROM [Site] WITH (NOLOCK) WHERE EPlexHexNumber = @EPlexHexNumber AND [Deleted] = 0"
                command.Parameters.Add(Common.CreateParameterWithValue("@EPlexHexNumber", DbDataType.NVarChar, 50, EPlexHex))

                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return True
                End Try

                Using dr As DbDataReader = command.ExecuteReader
                    ' True when any non-deleted site has this exact hex number.
                    Return dr.HasRows
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Reloads all non-deleted sites into the cache and returns two lists: the first holds sites
    ''' found in the database that were not cached before, the second holds cached sites the query
    ''' did not return.
    ''' </summary>
    Friend Shared Function GetSites() As List(Of List(Of Valvivio.Site))
        ' A schema-only clone of the cache, so it has the same primary key, which the Rows.Find
        ' calls below need.
        Dim ds As DataTable = table.Clone

        ' No DatabaseState check happens before this; a failed open still marks the database
        ' unreachable and returns Nothing.
        Using connection As DbConnection = Common.GetNewConnectionNoSQLServerCheck
            Using adapter As DbDataAdapter = Common.GetNewDataAdapter("SELECT  * FROM Site Where [Deleted] =  0", connection, 90)
                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Try
                    adapter.Fill(ds)
                Catch
                    Return Nothing
                End Try

            End Using
        End Using

        'Get a copy of the table so we know exactly what is changing.
        Dim originalTable As DataTable = table.Copy

        SyncLock table
            'Merge in the changes that were read from the database.
            table.Merge(ds, False, MissingSchemaAction.Ignore)
        End SyncLock

        ' Uses the same RowVersion comparison as Populate, against the snapshot taken before the
        ' merge.
        Dim updatedRowIDs As IEnumerable(Of Guid) = From orow In originalTable.Rows.Cast(Of DataRow)
                                                    Join dbrow In ds.Rows.Cast(Of DataRow)
                                                      On orow("ID") Equals dbrow("ID")
                                                    Where IsDBNull(orow("RowVersion")) _
                                                         OrElse TimestampOperators.Compare(dbrow("RowVersion"), orow("RowVersion")) <> 0
                                                    Select orow.Field(Of Guid)("ID")

        ' Rows returned by the database whose ID was not in the snapshot; they are taken from the
        ' cache after the merge, so they are the cached instances.
        Dim StoredSites As New List(Of DataRow)

        For Each dsrow As DataRow In ds.Rows
            If originalTable.Rows.Find(dsrow("ID")) Is Nothing Then
                Dim orow As DataRow = table.Rows.Find(dsrow("ID"))
                If orow IsNot Nothing Then
                    StoredSites.Add(orow)
                End If
            End If
        Next

        ' Cached rows the query did not return, such as rows marked Deleted in the database or
        ' rows added locally that have not been saved.
        Dim NewSites As New List(Of DataRow)

        For Each orow As DataRow In originalTable.Rows
            If ds.Rows.Find(orow("ID")) Is Nothing Then
                Dim row As DataRow = table.Rows.Find(orow("ID"))

                If row IsNot Nothing Then
                    NewSites.Add(row)
                End If
            End If
        Next

        ' Either list can stay Nothing, so callers must check each entry of the result for
        ' Nothing.
        Dim stored As List(Of Valvivio.Site) = Nothing
        Dim added As List(Of Valvivio.Site) = Nothing

        If StoredSites.Count > 0 Then
            stored = New List(Of Valvivio.Site)(From r As DataRow In StoredSites
                                              Select New Valvivio.Site(r))
        End If

        ' The test is on the snapshot, not on NewSites: with an empty cache, added stays Nothing,
        ' and otherwise it is a list that may be empty.
        If originalTable.Rows.Count > 0 Then
            added = New List(Of Valvivio.Site)(From r As DataRow In NewSites
                                              Select New Valvivio.Site(r))
        End If

        ' The order is fixed, index 0 for stored and index 1 for added, and callers depend on it.
        Dim returnValue As New List(Of List(Of Valvivio.Site))
        returnValue.Add(stored)
        returnValue.Add(added)

        ' The event is raised after the result is built and before it is returned, so handlers see
        ' the cache already merged.
        If updatedRowIDs.Count > 0 Then
            RaiseEvent SiteChanged(table, New SiteChangedEventArgs(updatedRowIDs.ToList))
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' True when a non-deleted site already uses this custom ID; returns False when no site matches
    ''' or when the connection cannot be opened.
    ''' </summary>
    Public Shared Function CustomSiteIDExists(ByVal id As String) As Boolean
        Using cnUser As DbConnection = Common.GetNewConnection
            Using cmdUser As DbCommand = Common.GetNewCommand("SELECT CustomID FROM [Site] WHERE [CustomID] = @CustomID And Deleted = 0", cnUser, 90)
                cmdUser.Parameters.Add(Common.CreateParameterWithValue("@CustomID", DbDataType.NVarChar, 255, "CustomID", id))

                Try
                    cnUser.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return False
                End Try

                Using dr As DbDataReader = cmdUser.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                    If dr.Read Then
                        ' The WHERE clause excludes NULL CustomID values, so any row that is read
                        ' makes this expression True.
                        Return If(IsDBNull(dr("CustomID")), 0, 1) = 1
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using
    End Function

End Class
End Namespace
