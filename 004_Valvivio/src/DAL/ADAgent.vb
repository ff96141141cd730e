' Keeps Person, Credential and site-enrollment rows in step with directory user entries, and
' caches the single ADAgent settings row in the shared Common.ds. The ADAgent table is loaded
' through a shared adapter that is built once when the class is first used. Populate merges it
' incrementally by RowVersion, and GetADAgent reads it. The sync routines work per directory user:
' they create or update the Person row, create credentials, add or remove site and group
' enrollment, copy optional fields, and delete people whose SID no longer resolves. Most of them
' open their own connection and transaction, read candidate rows, write changes, and queue
' ServerPackage rows through CreatePersonPackage. They write history through
' SystemTransaction.InsertNew only after the commit. A few take the caller's DbTransaction instead
' and leave the commit to the caller.
Imports System.Text
Imports System.Data.Common
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement


Namespace DAL
''' <summary>
''' Every member is Shared, so the class holds no per-instance state, only the cached ADAgent table
''' and the adapter that loads and saves it.
''' </summary>
Friend Class ADAgent

    ''' <summary>
    ''' Declared before the adapter and table fields because Shared initializers run in textual
    ''' order, and the table initializer below reads this name.
    ''' </summary>
    Private Shared tableName As String = "ADAgent"
    ''' <summary>
    ''' Shared by Populate and Save for the lifetime of the class. Its select command and that
    ''' command's connection are reused on every call, which is why Populate locks on the command
    ''' before opening it.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateADAgentDataAdapter()
    Public Delegate Sub ADAgentDeletedEventHandler(row As DataRow)
    Public Delegate Sub ADAgentAddedEventHandler(row As DataRow)
    Public Shared Event ADAgentDeleted As ADAgentDeletedEventHandler
    Public Shared Event ADAgentAdded As ADAgentAddedEventHandler
    ''' <summary>
    ''' Created with its schema when the class is first touched. If the schema read failed, the
    ''' table has no columns: Populate retries FillSchema, and GetADAgent treats zero columns as no
    ''' agent.
    ''' </summary>
    Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

    ''' <summary>
    ''' Builds the adapter once: a plain SELECT for loading, the InsertADAgent and UpdateADAgent
    ''' stored procedures, and a text DELETE. Parameters bind to DataRow columns by source column
    ''' name. DataRowVersion.Current supplies the values being written, and DataRowVersion.Original
    ''' supplies the key and RowVersion the row had when it was read.
    ''' </summary>
    Private Shared Function CreateADAgentDataAdapter() As DbDataAdapter

        Dim da As DbDataAdapter = Common.GetNewDataAdapter()

        Dim selectCommand As DbCommand = Common.GetNewCommand
        selectCommand.CommandText = "SELECT * FROM ADAgent"
        ' Only the select command is given a connection here; the insert, update and delete
        ' commands are created without one.
        selectCommand.Connection = Common.GetNewConnection
        da.SelectCommand = selectCommand

        Dim insertCommand As DbCommand = Common.GetNewCommand
        insertCommand.CommandText = "InsertADAgent"
        insertCommand.CommandType = CommandType.StoredProcedure
        ' The insert takes ID from the row itself, so a new row must already hold its Guid when it
        ' is saved; RowVersion is not sent and is left to the database.
        insertCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@CredentialType", Enums.DbDataType.Int, 4, "CredentialType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@CredentialProperty", Enums.DbDataType.NVarChar, 50, "CredentialProperty", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@OnCredentialChange", Enums.DbDataType.Int, 4, "OnCredentialChange", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SiteProperty", Enums.DbDataType.NVarChar, 50, "SiteProperty", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SyncGroup", Enums.DbDataType.NVarChar, 50, "SyncGroup", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))


        da.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = Common.GetNewCommand
        updateCommand.CommandText = "UpdateADAgent"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@CredentialType", Enums.DbDataType.Int, 4, "CredentialType", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@CredentialProperty", Enums.DbDataType.NVarChar, 50, "CredentialProperty", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@OnCredentialChange", Enums.DbDataType.Int, 4, "OnCredentialChange", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SiteProperty", Enums.DbDataType.NVarChar, 50, "SiteProperty", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SyncGroup", Enums.DbDataType.NVarChar, 50, "SyncGroup", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update procedure gets the ID and RowVersion the row had when it was loaded, not the
        ' edited values, so it can tell which stored version the edit was based on.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))


        da.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = Common.GetNewCommand
        ' Deletes only when both ID and RowVersion still equal the loaded values. A row changed in
        ' the database since it was read therefore stays in place, and the statement affects zero
        ' rows.
        deleteCommand.CommandText = "DELETE FROM ADAgent WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        da.DeleteCommand = deleteCommand

        CreateADAgentDataAdapter = da

    End Function

    ''' <summary>
    ''' Fetches ADAgent rows whose RowVersion is newer than the newest local one and merges them
    ''' into Common.ds. With KeepChanges True, locally edited rows keep their pending edits and
    ''' unedited rows are refreshed; with False, fetched rows overwrite local ones. Returns quietly
    ''' when the database is marked unreachable, when the schema cannot be read, or when the
    ''' connection fails to open.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal KeepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)

        ' Skipped when an earlier failure cleared CanConnect; the failed connection open below is
        ' one place that clears it.
        If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

        ' A table without columns means the schema read at class load failed, so it is retried
        ' here before any data is loaded.
        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table) Then
                Exit Sub
            End If
        End If


        Dim tempTable As DataTable
        ' Fill goes into an empty clone with the same schema, so the shared table is not touched
        ' until the merge at the end.
        tempTable = Common.ds.Tables(tableName).Clone()
        ' Serializes use of the shared select command so two threads never open, fill and close
        ' the same connection at the same time.
        SyncLock theAdapter.SelectCommand
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Marks the database unreachable. Later Populate calls skip loading, and the
                ' existence checks in this class return False without trying to connect.
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Try
                theAdapter.Fill(tempTable)
            Finally
                ' Closed in Finally so a failed Fill still releases the shared connection before
                ' the lock is released.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' A deferred query over the live table: it is enumerated again on each use, so the lookup
        ' inside the loop below scans the table's current rows.
        Dim localRows As IEnumerable(Of DataRow) = Common.ds.Tables(tableName).AsEnumerable.Select(Function(r) r)
        ' The highest RowVersion among local rows is the cutoff for what counts as new.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(localRows)

        ' Keeps only fetched rows whose RowVersion is strictly greater than the local maximum.
        ' Example: with a local maximum of 1000, fetched versions 998, 1000 and 1005 leave just
        ' the 1005 row.
        Dim remoteRows As New List(Of DataRow)(tempTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))

        Dim changedRows As New List(Of DataRow)
        ' Iterates a copy because matched rows are removed from remoteRows inside the loop.
        For Each remoteRow As DataRow In remoteRows.ToArray
            Dim remoteID As Object = remoteRow("ID")
            If localRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), remoteID)) IsNot Nothing Then
                ' With KeepChanges False, every fetched row stays in remoteRows and is merged with
                ' overwrite; this split only applies when keeping changes.
                If KeepChanges Then
                    '### We need this so that the modified version of a row is not replaced by the repository version...it creates nothing but confusion
                    Dim localRow As DataRow = Common.ds.Tables(tableName).Rows.Find(remoteRow("id"))
                    ' An unchanged local row has no pending edits to protect, so its fetched
                    ' version moves to changedRows to be overwritten. Rows with local edits stay
                    ' in remoteRows and are merged preserving those edits.
                    If localRow.RowState = DataRowState.Unchanged Then
                        changedRows.Add(remoteRow)
                        remoteRows.Remove(remoteRow)
                    End If
                End If
            End If
        Next

        ' The merge runs under a lock on the shared table, so it is serialized with any other code
        ' that locks the same table object.
        SyncLock Common.ds.Tables(tableName)
            If changedRows.Count > 0 Then
                ' preserveChanges False makes the fetched values replace both the current and
                ' original values of the matching unchanged local rows.
                Common.ds.Merge(changedRows.ToArray, preserveChanges:=False, missingSchemaAction:=MissingSchemaAction.Ignore)
            End If
            ' With KeepChanges True, rows carrying local edits keep their current values and take
            ' the fetched values as their original version; rows not held locally are added either
            ' way. MissingSchemaAction.Ignore drops fetched columns the local table lacks.
            Common.ds.Merge(remoteRows.ToArray, preserveChanges:=KeepChanges, missingSchemaAction:=MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Calls Populate with its defaults, so fetched rows overwrite local copies, edited or not,
    ''' before the agent object is built from the cached table.
    ''' </summary>
    Public Shared Function GetADAgent() As Valvivio.ADAgent

        Populate()
        ' The agent is built from the first row only. Nothing is returned when the schema is
        ' missing or no row is held, as when none is configured or the database is unreachable.
        If table.Columns.Count = 0 OrElse table.Rows.Count = 0 Then Return Nothing
        Return New Valvivio.ADAgent(Common.ds.Tables(tableName).Rows(0))

    End Function

    ''' <summary>
    ''' Thin wrappers: each of Create, Delete, Add, Save, GetMaxRowVersion and AcceptChanges passes
    ''' this class's table name, row or adapter straight to the matching Common helper.
    ''' </summary>
    Public Shared Function Create() As DataRow

        Return Common.CreateRow(tableName)

    End Function

    Public Shared Sub Delete(ByVal row As DataRow)

        Common.DeleteRow(row)

    End Sub

    ''' <summary>
    ''' Looks up by primary key in the shared table. DataRowCollection.Find throws when the table
    ''' has no primary key, and returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function Find(ByVal ID As Guid) As DataRow

        Return Common.ds.Tables(tableName).Rows.Find(ID)

    End Function

    Public Shared Sub Add(ByVal row As DataRow)

        Common.AddRow(row, tableName)

    End Sub

    ''' <summary>
    ''' Writes the row through this class's adapter inside the transaction the caller supplies.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

    Public Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    ''' <summary>
    ''' True when any non-deleted person already holds this SID. The early Return False inside the
    ''' Using blocks still disposes the reader, command and connection.
    ''' </summary>
    Public Shared Function SIDAssignedToPerson(ByVal SID As String) As Boolean

        ' NOLOCK reads uncommitted data, so a person inserted by a transaction that is still open
        ' elsewhere already counts.
        Dim Sql As String = "SELECT SID FROM PERSON WITH (NOLOCK) WHERE SID = @SID AND DELETED = 0"

        Using cn As DbConnection = Common.GetNewConnection()
            Using cmd As DbCommand = Common.GetNewCommand(Sql, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, SID))
                cn.Open()
                Using rdr As DbDataReader = cmd.ExecuteReader
                    If Not rdr.HasRows Then Return False
                End Using
            End Using
        End Using

        Return True

    End Function

    ''' <summary>
    ''' Returns ADLinked of the first matching non-deleted person. A SID with no such person returns
    ''' True, so an unknown SID is treated as allowing directory updates.
    ''' </summary>
    Public Shared Function PersonAllowingADUpdates(ByVal SID As String) As Boolean

        Dim Sql As String = "SELECT ADLinked FROM PERSON WITH (NOLOCK) WHERE SID = @SID AND DELETED = 0"

        Using cn As DbConnection = Common.GetNewConnection
            Using cmd As DbCommand = Common.GetNewCommand(Sql, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, SID))
                cn.Open()
                Using rdr As DbDataReader = cmd.ExecuteReader
                    If rdr.HasRows Then
                        rdr.Read()
                        ' CBool on a NULL ADLinked value throws rather than returning False.
                        Return CBool(rdr("ADLinked"))
                    Else
                        Return True
                    End If
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Compares the stored person for the user's SID with the directory's given name, surname,
    ''' email and enabled state. When anything differs, it writes the directory values back and
    ''' records one history entry listing each difference. Returns the person's ID, or Guid.Empty
    ''' when no non-deleted person has the SID; in that case nothing is written.
    ''' </summary>
    Public Shared Function ADToDBPersonCompare(ByVal agent As Valvivio.ADAgent, ByVal User As DirectoryEntry) As Guid

        Dim fname As String = agent.GetPropertyInfo(Enums.ADAgentProperties.GivenName, User)
        Dim LName As String = agent.GetPropertyInfo(Enums.ADAgentProperties.Surname, User)
        Dim Active As Boolean = agent.IsAccountActive(User)
        Dim email As String = agent.GetPropertyInfo(Enums.ADAgentProperties.Email, User)

        Dim sb As New StringBuilder
        Dim IncludeInHistory As Boolean = False
        Dim PersonRequiresUpdate As Boolean = False
        Dim personID As Guid = Guid.Empty

        ' Directory values are compared after truncation to column width: 50 characters for names
        ' and 255 for email. A 60-character directory name whose first 50 characters match the
        ' stored name therefore counts as unchanged. A NULL stored email is read as Nothing for
        ' its comparison.
        Dim PersonSql As String = "SELECT ID, GivenName, Surname, IsActive, Email FROM Person WITH (NOLOCK) WHERE SID = @SID AND DELETED = 0"

        Using cn As DbConnection = Common.GetNewConnection
            Using cmd As DbCommand = Common.GetNewCommand(PersonSql, cn)

                cmd.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User)))
                cn.Open()

                Using reader As DbDataReader = cmd.ExecuteReader()

                    If reader.HasRows Then

                        reader.Read()

                        ' personID stays Guid.Empty unless a row is read, which is how callers
                        ' learn that no person holds the SID.
                        personID = reader("ID")

                        'logic to determine if a user's given name has changed
                        If reader("GivenName") <> Left(fname, 50) Then
                            IncludeInHistory = True
                            ' Placeholders: {0} newline, {1} indent, {2} and {3} the labels, {4}
                            ' stored value, {5} directory value. Example: stored Ann and directory
                            ' Anna give a Given Name header followed by indented Old Value: Ann
                            ' and New Value: Anna lines.
                            sb.AppendLine(String.Format("Given Name{0}{1}{2}{4}{0}{1}{3}{5}", Environment.NewLine, "   ", "Old Value: ", "New Value: ", reader("GivenName"), (fname)))
                        End If
                        'logic to determine if a user's surname has changed
                        If reader("Surname") <> Left(LName, 50) Then
                            IncludeInHistory = True
                            sb.AppendLine(String.Format("Surname{0}{1}{2}{4}{0}{1}{3}{5}", Environment.NewLine, "   ", "Old Value: ", "New Value: ", reader("Surname"), (LName)))
                        End If
                        'logic to determine if a users email has changed
                        If If(IsDBNull(reader("Email")), Nothing, reader("Email")) <> Left(email, 255) Then
                            IncludeInHistory = True
                            sb.AppendLine(String.Format("Email{0}{1}{2}{4}{0}{1}{3}{5}", Environment.NewLine, "   ", "Old Value: ", "New Value: ", reader("Email"), (email)))
                        End If

                        ' Only a change of enabled state sets PersonRequiresUpdate. Name or email
                        ' changes alone update the row and history but queue no packages and mark
                        ' no doors.
                        If reader("IsActive") <> Active Then
                            PersonRequiresUpdate = True
                            IncludeInHistory = True
                            sb.AppendLine(String.Format("Active{0}{1}{2}{4}{0}{1}{3}{5}", Environment.NewLine, "   ", "Old Value: ", "New Value: ", reader("IsActive"), Active))
                        End If

                    End If
                    '### Ends If Rdr.HasRows
                End Using
                '### Ends Rdr = Cmd.ExecuteReader
            End Using
            '### Ends CMD
        End Using
        '### Ends CN

        If IncludeInHistory Then
            ' Runs on its own connection after the reader has closed. When the directory lacks a
            ' given name or surname, it logs and writes nothing, but the history entry below is
            ' still recorded.
            UpdatePersonInformation(agent, User)
            If PersonRequiresUpdate Then '### Happens when active state in AD changes
                ' Queues update packages for every site where the person's credentials have site
                ' settings, on a separate connection outside any transaction.
                CreatePersonPackage(agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User), "U")
                'Update all the eplex doors with ppl
                Using updateCn As DbConnection = Common.GetNewConnection
                    updateCn.Open()
                    Using updateTx As DbTransaction = updateCn.BeginTransaction
                        Try
                            ' Marks the person's ePlex doors in a short transaction of its own. A
                            ' failure is logged and rolled back without stopping the history entry
                            ' that follows.
                            DeviceStatus.MarkEPlexDoorDirtyByPeople(updateTx, New List(Of Guid) From {personID})
                            updateTx.Commit()
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            updateTx.Rollback()
                        End Try
                    End Using
                End Using
            End If
            ' One history entry holds all differences found, under the display name built from
            ' given name and surname joined by a space.
            SystemTransaction.InsertNew(SystemTransaction.CategoryName.UserChanges, Enums.ObjectType.ADPeople, Guid.Empty, Guid.Empty, DateTime.MinValue, Guid.Empty, Nothing, sb.ToString, fname & " " & LName)
        End If

        Return personID
    End Function

    ''' <summary>
    ''' Overwrites names, email, enabled state and the last-update stamp of every Person row with
    ''' this SID; the WHERE clause does not exclude deleted rows. When the directory lacks a given
    ''' name or surname, it logs the SID and leaves the row unchanged.
    ''' </summary>
    Public Shared Sub UpdatePersonInformation(ByVal agent As Valvivio.ADAgent, ByVal User As DirectoryEntry)

        If String.IsNullOrWhiteSpace(agent.GetPropertyInfo(Enums.ADAgentProperties.GivenName, User)) OrElse
            String.IsNullOrWhiteSpace(agent.GetPropertyInfo(Enums.ADAgentProperties.Surname, User)) Then
            ErrorManagement.LogError(String.Format("Given name and surname are required{0}SID: {1}", Environment.NewLine, agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User)))
            Exit Sub
        End If

        Dim Sql As String = "UPDATE Person SET " &
                            "GivenName = @GivenName, " &
                            "Surname = @Surname, " &
                            "IsActive = @IsActive, " &
                            "Email = @Email, " &
                            "LastUpdate = @LastUpdate, " &
                            "LastUpdateBy = @LastUpdateBy " &
                            "WHERE SID = @SID "

        Dim cmd As DbCommand = Common.GetNewCommand(Sql, Common.GetNewConnection, 90)
        cmd.Parameters.Add(Common.CreateParameterWithValue("@GivenName", Enums.DbDataType.NVarChar, 50, agent.GetPropertyInfo(Enums.ADAgentProperties.GivenName, User)))
        cmd.Parameters.Add(Common.CreateParameterWithValue("@Surname", Enums.DbDataType.NVarChar, 50, agent.GetPropertyInfo(Enums.ADAgentProperties.Surname, User)))
        ' A directory email that compares equal to Nothing, which in Visual Basic also covers an
        ' empty string, is stored as NULL.
        cmd.Parameters.Add(Common.CreateParameterWithValue("@Email", Enums.DbDataType.NVarChar, 255, If(agent.GetPropertyInfo(Enums.ADAgentProperties.Email, User) = Nothing, DBNull.Value, agent.GetPropertyInfo(Enums.ADAgentProperties.Email, User))))
        cmd.Parameters.Add(Common.CreateParameterWithValue("@IsActive", Enums.DbDataType.Bit, 1, agent.IsAccountActive(User)))
        cmd.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User)))
        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", Enums.DbDataType.DateTime, 8, DateTime.UtcNow))
        ' The last-update principal is a fixed Guid; the same value stamps every directory-driven
        ' write in this class.
        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
        cmd.Connection.Open()
        ' Finally closes the connection and disposes the command whether or not the update throws.
        Try
            cmd.ExecuteNonQuery()
        Finally
            cmd.Connection.Close()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sends the user's directory group names as a table-valued parameter to sp_AddPersonToSites
    ''' and turns each returned site row into a history entry. HasChanges becomes True once the
    ''' commit succeeds, whether or not any site came back; an exception from the procedure escapes
    ''' instead of returning False.
    ''' </summary>
    Public Shared Function ADToDBAddSiteEnrollment(ByVal agent As Valvivio.ADAgent, ByVal Person_ID As Guid, ByVal User As DirectoryEntry) As Boolean

        Dim sitesEnrolled As New Dictionary(Of Guid, String)
        Dim sb As New StringBuilder
        Dim HasChanges As Boolean = False

        Dim groupsT As New DataTable()
        ' The single string column must match the server table type CustomIDsTable named on the
        ' parameter; each row holds one directory group name.
        groupsT.Columns.Add("CustomID", GetType(String))

        For Each groupName As String In agent.GetGroups(User)
            Dim groupRow As DataRow = groupsT.NewRow()
            groupRow.SetField(0, groupName)
            groupsT.Rows.Add(groupRow)
        Next

        Dim t As New DataTable

        Using cn As DbConnection = Common.GetNewConnection
            cn.Open()
            Using tx As DbTransaction = cn.BeginTransaction
                Dim cmd As DbCommand = tx.Connection.CreateCommand
                cmd.Transaction = tx
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "sp_AddPersonToSites"

                cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                ' Table-valued parameters need SqlClient's SqlParameter with SqlDbType.Structured
                ' and a TypeName, which the provider-neutral DbParameter does not offer, so this
                ' relies on the command being a SqlClient command.
                Dim groupNames As SqlClient.SqlParameter = cmd.CreateParameter()
                groupNames.ParameterName = "@Sites"
                groupNames.TypeName = "CustomIDsTable"
                groupNames.SqlDbType = SqlDbType.Structured
                groupNames.Direction = ParameterDirection.Input
                groupNames.Value = groupsT
                cmd.Parameters.Add(groupNames)

                Using rdr As DbDataReader = cmd.ExecuteReader()
                    If rdr.HasRows Then
                        While rdr.Read
                            sb.Clear()
                            sb.Append(String.Format("Enrolled Into Site {0}{1}", Environment.NewLine, rdr("Name")))
                            ' Keyed by site ID, so a result set that repeats a site makes Add
                            ' throw, and the transaction is disposed uncommitted.
                            sitesEnrolled.Add(rdr("ID"), sb.ToString)
                        End While
                    End If

                End Using
                tx.Commit()
                HasChanges = True
            End Using
        End Using

        If HasChanges Then
            For Each site As KeyValuePair(Of Guid, String) In sitesEnrolled
                ' Written after the commit, one entry per enrolled site, under the user's full
                ' name from the directory.
                SystemTransaction.InsertNew(SystemTransaction.CategoryName.UserChanges, Enums.ObjectType.ADPeople, Guid.Empty, site.Key, DateTime.MinValue, Guid.Empty, Nothing, site.Value, agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User))
            Next
        End If

        Return HasChanges

    End Function

    ''' <summary>
    ''' Calls sp_RemovePersonFromSites for the person and logs one history entry per site row the
    ''' procedure returns. As with enrollment, HasChanges is True after any successful commit, even
    ''' when no rows came back.
    ''' </summary>
    Public Shared Function ADToDBRemoveSiteEnrollment(ByVal agent As Valvivio.ADAgent, ByVal Person_ID As Guid, ByVal User As DirectoryEntry) As Boolean

        Dim sitesT As New Dictionary(Of Guid, String)
        Dim sb As New StringBuilder
        Dim HasChanges As Boolean = False

        Using cn As DbConnection = Common.GetNewConnection
            cn.Open()
            Using tx As DbTransaction = cn.BeginTransaction
                Dim cmd As DbCommand = tx.Connection.CreateCommand
                cmd.Transaction = tx
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "sp_RemovePersonFromSites"

                cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))

                Using rdr As DbDataReader = cmd.ExecuteReader
                    If rdr.HasRows Then
                        While rdr.Read
                            sb.Clear()
                            sb.Append(String.Format("Removed From Site: {0}", rdr("Name")))
                            sitesT.Add(rdr("ID"), sb.ToString)
                        End While
                    End If
                End Using

                tx.Commit()
                HasChanges = True
            End Using
        End Using

        If HasChanges Then
            For Each site As KeyValuePair(Of Guid, String) In sitesT
                SystemTransaction.InsertNew(SystemTransaction.CategoryName.UserChanges, Enums.ObjectType.ADPeople, Guid.Empty, site.Key, DateTime.MinValue, Guid.Empty, Nothing, site.Value, agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User))
            Next
        End If

        Return HasChanges

    End Function

    ''' <summary>
    ''' Removes the credential from every group in AD-agent sites whose name is not among the user's
    ''' current directory groups. Example: with groups A, B and C assigned and the user now only in
    ''' A, B and C are deleted from CredentialSiteGroups. Door status is marked, an update package
    ''' is queued per affected site, and each site gets a history entry listing its removed groups.
    ''' </summary>
    Public Shared Function ADToDBRemoveGroup(ByVal agent As Valvivio.ADAgent, ByVal Person_ID As Guid, ByVal User As DirectoryEntry, ByVal CredentialNumber As String) As Boolean

        Dim sitesEnrolled As New Dictionary(Of Guid, String)
        Dim sb As New StringBuilder
        Dim HasChanges As Boolean = False
        Dim Credential_ID As Guid = Guid.Empty
        Dim Site_ID As Guid = Guid.Empty
        Dim sb1 As New StringBuilder
        Using cn As DbConnection = Common.GetNewConnection
            cn.Open()

            Using tx As DbTransaction = cn.BeginTransaction

                Dim cmd As DbCommand = tx.Connection.CreateCommand
                Dim groupChecker As String = Nothing
                Dim parmIndex As Integer = 0

                For Each groupName As String In agent.GetGroups(User)
                    ' Each group name becomes its own parameter, @Group0, @Group1 and so on, and
                    ' groupChecker collects the parameter names for the IN list, so the names
                    ' themselves never enter the SQL text.
                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Group{0}", parmIndex), Enums.DbDataType.NVarChar, 50, groupName))
                    groupChecker += String.Format("@Group{0},", parmIndex)
                    parmIndex += 1
                Next

                ' Drops the trailing comma, so two groups give @Group0,@Group1. With no groups,
                ' the list becomes a subquery that returns no rows. NOT IN an empty set is true
                ' for every group, so then all of the credential's AD-agent site groups are
                ' selected for removal.
                If groupChecker IsNot Nothing Then groupChecker = groupChecker.Remove(groupChecker.Length - 1, 1) Else groupChecker = "SELECT NULL WHERE 1 = 0"


                ' Ordered by site, so each site's groups arrive together, which the grouping loop
                ' below relies on to build one history text per site.
                cmd.CommandText = String.Format("SELECT [Group].ID AS Group_ID, [Group].Number, [Group].Name AS Group_Name, Site.ID AS Site_ID, Site.Name AS Site_Name, CredentialSiteGroups.Credential_ID  FROM [Group] WITH (NOLOCK) INNER JOIN CredentialSiteGroups WITH (NOLOCK) ON CredentialSiteGroups.Group_ID = [Group].ID INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = CredentialSiteGroups.Credential_ID INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = CredentialSiteGroups.Site_ID WHERE PersonCredentials.Person_ID = @Person_ID AND Credential.HexNumber = @HexNumber AND Credential.Deleted = 0 AND Site.ADAgent = 1 AND [Group].Name NOT IN ({0}) ORDER BY Site_ID , [Group].Number", groupChecker)
                cmd.Transaction = tx
                cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                ' The credential is matched by its raw hex form, derived from the number and the
                ' agent's credential type, not by the number as typed.
                cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))

                Using rdr As DbDataReader = cmd.ExecuteReader
                    If rdr.HasRows Then

                        While rdr.Read
                            ' Overwritten on each row; the value from the last row read is the one
                            ' the delete below uses.
                            Credential_ID = rdr("Credential_ID")
                            ' Collects each group ID as a quoted literal, giving 'id1','id2' after
                            ' trimming. The list is spliced into the delete batch, and its values
                            ' come from this query rather than from the directory.
                            sb1.Append(String.Format("'{0}',", rdr("Group_ID").ToString))
                            ' A change of site starts a new history text after saving the previous
                            ' site's one. Comparing a Guid with Nothing tests for Guid.Empty,
                            ' which holds only before the first row is taken.
                            If Site_ID <> CType(rdr("Site_ID"), Guid) Then
                                If Not Site_ID = Nothing Then sitesEnrolled.Add(Site_ID, sb.ToString)
                                Site_ID = rdr("Site_ID")
                                sb.Clear()
                                sb.Append(String.Format("Credential ({0}) in Site ({1}) removed from groups:{2} ", CredentialNumber, rdr("Site_Name"), Environment.NewLine))
                            End If
                            sb.AppendLine(String.Format("Group #{0}: {1}", rdr("Number"), rdr("Group_Name")))
                        End While
                        ' The loop saves a site only when the next site starts, so the last site's
                        ' text is saved here.
                        sitesEnrolled.Add(Site_ID, sb.ToString)
                        ' Trims the trailing comma from the quoted ID list.
                        If sb1.Length > 0 Then sb1.Remove(sb1.Length - 1, 1)
                    End If
                End Using

                ' Without any matching row, Credential_ID stays Guid.Empty and the update and
                ' delete are skipped.
                If Not Credential_ID = Nothing Then
                    Using upd As DbCommand = tx.Connection.CreateCommand
                        upd.Transaction = tx
                        ' Marks the status of ePlex doors reached through the removed groups as
                        ' dirty before deleting the CredentialSiteGroups rows, because the update
                        ' finds those doors by joining the rows the delete removes. The door
                        ' update runs only when the person's type has EPlexPersonType above -1,
                        ' and skips access levels with the fixed TimeZone_ID shown.
                        upd.CommandText = String.Format("IF (SELECT pt.EPlexPersonType FROM PersonType pt INNER JOIN Person p ON p.PersonType_ID = pt.ID WHERE p.ID = @Person_ID) > -1 UPDATE DeviceStatus SET Dirty = 1 FROM [CredentialSiteGroups] csg INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = csg.Group_ID AND EGAL.TimeZone_ID != '846E966E-0000-0000-0000-0000846E966E' INNER JOIN [Group] grp ON grp.ID = EGAL.Group_ID INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID WHERE grp.IsEPlex = 1 AND csg.Credential_ID = @Credential_ID AND grp.ID IN ({0}) ; DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Group_ID IN ({0})", sb1)

                        upd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                        upd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, Credential_ID))

                        upd.ExecuteNonQuery()
                    End Using
                End If

                '### Update Eplex doors enrolled in by agent groups to push aligning credentials
                For Each siteKey As Guid In sitesEnrolled.Keys
                    ' Queued inside the same transaction, so the packages are written or discarded
                    ' together with the group removal.
                    ADAgent.CreatePersonPackage(agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User), "U", siteKey, tx)
                Next

                tx.Commit()
                HasChanges = True
            End Using
        End Using

        If HasChanges Then
            For Each site As KeyValuePair(Of Guid, String) In sitesEnrolled
                ' History entries go out only after the commit, one per site, each listing the
                ' groups removed there.
                SystemTransaction.InsertNew(SystemTransaction.CategoryName.UserChanges,
                                            Enums.ObjectType.ADPeople,
                                            Guid.Empty,
                                            site.Key,
                                            DateTime.MinValue,
                                            Guid.Empty,
                                            Nothing,
                                            site.Value,
                                            agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User)
                                            )
            Next
        End If

        Return HasChanges
    End Function

    ''' <summary>
    ''' Adds the credential to groups named after the user's directory groups, in AD-agent sites
    ''' where it has site settings. No site may end up above agent.MaxGroups, counting groups the
    ''' credential already holds there. Returns False without writing when the user has no groups,
    ''' and leaves out sites where adding would push an ePlex door over its cap.
    ''' </summary>
    Public Shared Function ADToDBAddGroup(ByVal agent As Valvivio.ADAgent, ByVal Person_ID As Guid, ByVal User As DirectoryEntry, ByVal CredentialNumber As String) As Boolean

        Dim sitesEnrolled As New Dictionary(Of Guid, String)
        Dim siteGroupCounts As New Dictionary(Of Guid, Integer)
        Dim sb As New StringBuilder
        Dim HasChanges As Boolean = False
        Dim Credential_ID As Guid = Guid.Empty
        Dim Site_ID As Guid = Guid.Empty
        Dim sb1 As New StringBuilder

        Using cn As DbConnection = Common.GetNewConnection
            cn.Open()

            Using tx As DbTransaction = cn.BeginTransaction

                Using cmd = tx.Connection.CreateCommand
                    cmd.Transaction = tx
                    ' Counts the groups the credential already holds in each AD-agent site; these
                    ' counts are the starting point of the per-site limit in the reading loop.
                    cmd.CommandText = "SELECT CredentialSiteGroups.Site_ID, Count(CredentialSiteGroups.Group_ID) AS GroupCount FROM CredentialSiteGroups WITH (NOLOCK) INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = CredentialSiteGroups.Credential_ID INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = CredentialSiteGroups.Site_ID WHERE PersonCredentials.Person_ID = @Person_ID AND Credential.HexNumber = @HexNumber AND Credential.Deleted = 0 AND Site.ADAgent = 1 GROUP BY CredentialSiteGroups.Site_ID "

                    cmd.Transaction = tx

                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))

                    Using rdr = cmd.ExecuteReader
                        If rdr.HasRows Then
                            While rdr.Read
                                ' A site missing from this dictionary holds no groups yet, and the
                                ' lookup in the loop then yields 0.
                                siteGroupCounts.Add(rdr("Site_ID"), rdr("GroupCount"))
                            End While
                        End If
                    End Using
                End Using

                Dim cmd2 As DbCommand = tx.Connection.CreateCommand
                Dim groupsCounter As Integer = 0
                Dim groupChecker As String = Nothing

                For Each groupName As String In agent.GetGroups(User)
                    cmd2.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Group{0}", groupsCounter), Enums.DbDataType.NVarChar, 50, groupName))
                    groupChecker += String.Format("@Group{0},", groupsCounter)
                    groupsCounter += 1
                Next

                ' With no directory groups there is nothing to add. The Return inside the Using
                ' blocks disposes the transaction uncommitted, and only reads have run by then.
                If groupChecker IsNot Nothing Then groupChecker = groupChecker.Remove(groupChecker.Length - 1, 1) Else Return False

                '### begin check to see who is going to go over the cap
                Dim EPlexDoorsOverCap As List(Of Guid) = EPlexDoor.ADAgentPushingEPlexDoorOverCap(Credential.GetCredentialID(Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)), agent.GetGroups(User))
                Dim CapCheck As String = String.Empty
                If EPlexDoorsOverCap.Count > 0 Then
                    For Each overCapSiteID As Guid In EPlexDoorsOverCap
                        siteGroupCounts.Remove(overCapSiteID)
                    Next
                    ' The temp table is created and dropped within the one command text, so it
                    ' exists only while that batch runs.
                    CapCheck &= "CREATE TABLE #siteIDs([ID] [uniqueidentifier] NOT NULL); "
                    For Each overCapSiteID As Guid In EPlexDoorsOverCap
                        ' Each excluded ID is written into the batch as a Guid literal.
                        CapCheck &= String.Format("INSERT INTO #siteIDs (id) VALUES('{0}'); ", overCapSiteID.ToString)
                    Next
                End If

                ' Candidates are groups of each AD-agent site whose names match the directory
                ' groups, for sites where the credential has site settings. Groups the credential
                ' already holds in any AD-agent site are excluded, and the rest are numbered per
                ' site by group number.
                CapCheck &= "SELECT * FROM (SELECT [Group].ID AS Group_ID, [Group].Number, [Group].Name AS Group_Name, Site.ID AS Site_ID, Site.Name AS Site_Name, Credential.ID AS Credential_ID, ROW_NUMBER() OVER (Partition BY Site.ID ORDER BY [Group].Number) AS RowNumber FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Site_ID = SiteGroups.Site_ID " &
                            " INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = CredentialSettingsBySite.Credential_ID" &
                            " INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = CredentialSettingsBySite.Credential_ID" &
                            " INNER JOIN Site WITH (NOLOCK) ON Site.ID = SiteGroups.Site_ID "
                If EPlexDoorsOverCap.Count > 0 Then
                    ' Appended right after the Site join, so the filter becomes part of that
                    ' join's ON condition, and rows from excluded sites never join.
                    CapCheck &= "AND [Site].ID NOT IN (SELECT ID FROM #siteIDs) "
                End If
                ' RowNumber up to MaxGroups keeps at most MaxGroups candidates per site, before
                ' existing groups are counted; the loop trims further. Example: with MaxGroups 4
                ' and a site already holding 3, five candidates shrink to 4 here, and the loop
                ' then keeps one.
                CapCheck &= String.Format("WHERE Site.ADAgent = 1 AND Site.Deleted = 0 AND PersonCredentials.Person_ID = @Person_ID" &
                                          " AND Credential.HexNumber = @HexNumber" &
                                          " AND Credential.Deleted = 0" &
                                          " AND [Group].Name IN ({0})" &
                                          " AND [Group].ID NOT IN (SELECT CredentialSiteGroups.Group_ID FROM CredentialSiteGroups WITH (NOLOCK) INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = CredentialSiteGroups.Credential_ID INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = CredentialSiteGroups.Site_ID WHERE PersonCredentials.Person_ID = @Person_ID AND Credential.HexNumber = @HexNumber AND Credential.Deleted = 0 AND Site.ADAgent = 1 )) AS Groups " &
                                          "WHERE Groups.RowNumber <= {1} ORDER BY Groups.Site_ID , Groups.Number; ", groupChecker, agent.MaxGroups)
                If EPlexDoorsOverCap.Count > 0 Then
                    CapCheck &= "DROP TABLE #siteIDs; "
                End If

                cmd2.CommandText = CapCheck
                cmd2.Transaction = tx
                cmd2.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                cmd2.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))

                ' Rows arrive ordered by site, then group number. GroupsAdded holds the current
                ' site's existing groups plus those taken so far.
                Using rdr2 As DbDataReader = cmd2.ExecuteReader

                    If rdr2.HasRows Then

                        Dim GroupsAdded As Integer = 0

                        While rdr2.Read
                            ' Once the current site has reached MaxGroups, its remaining rows are
                            ' skipped.
                            If GroupsAdded >= agent.MaxGroups Then
                                If Site_ID = CType(rdr2("Site_ID"), Guid) Then
                                    Continue While
                                End If
                            End If

                            Credential_ID = rdr2("Credential_ID")
                            sb1.Append(String.Format("'{0}',", rdr2("Group_ID").ToString))
                            If Site_ID <> CType(rdr2("Site_ID"), Guid) Then
                                ' On a new site the count restarts from the groups that site
                                ' already holds. List.Find returns a default pair with Value 0
                                ' when the site has no entry.
                                GroupsAdded = siteGroupCounts.ToList.Find(Function(x) x.Key = CType(rdr2("Site_ID"), Guid)).Value
                                If GroupsAdded >= agent.MaxGroups Then
                                    ' A site already at the limit is skipped without becoming the
                                    ' current site, so each of its later rows passes through this
                                    ' same check again.
                                    Continue While
                                End If
                                ' Saves the previous site's text before switching; Site_ID equals
                                ' Nothing, that is Guid.Empty, only before the first site is
                                ' taken.
                                If Not Site_ID = Nothing Then sitesEnrolled.Add(Site_ID, sb.ToString)
                                Site_ID = rdr2("Site_ID")
                                sb.Clear()
                                sb.Append(String.Format("Credential ({0}) in Site ({1}) added to groups:{2} ", CredentialNumber, rdr2("Site_Name"), Environment.NewLine))
                            End If
                            sb.AppendLine(String.Format("Group #{0}: {1}", rdr2("Number"), rdr2("Group_Name")))
                            GroupsAdded += 1
                        End While
                        ' Saves the last site's text, since the loop stores a site only when the
                        ' next one starts.
                        sitesEnrolled.Add(Site_ID, sb.ToString)

                        If sb1.Length > 0 Then sb1.Remove(sb1.Length - 1, 1)
                    End If
                End Using

                ' Runs only when at least one candidate row was read.
                If Not Credential_ID = Nothing Then
                    Using ins As DbCommand = tx.Connection.CreateCommand
                        ins.Transaction = tx
                        ' For each site, inserts CredentialSiteGroups rows for the collected group
                        ' IDs that are groups of that site, then marks ePlex door status dirty for
                        ' those groups. The insert comes first because the door update finds the
                        ' doors through the rows just inserted.
                        ins.CommandText = String.Format("INSERT INTO CredentialSiteGroups  (Credential_ID, Site_ID, Group_ID) SELECT @Credential_ID, @Site_ID, Group_ID FROM SiteGroups WHERE Site_ID = @Site_ID AND Group_ID IN ({0}); " & _
                                                        "IF (SELECT pt.EPlexPersonType FROM PersonType pt INNER JOIN Person p ON p.PersonType_ID = pt.ID WHERE p.ID = @personID) > -1 UPDATE DeviceStatus SET Dirty = 1 FROM [CredentialSiteGroups] csg INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = csg.Group_ID AND EGAL.TimeZone_ID != '846E966E-0000-0000-0000-0000846E966E' INNER JOIN [Group] grp ON grp.ID = EGAL.Group_ID INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID WHERE grp.IsEPlex = 1 AND csg.Site_ID = @Site_ID AND csg.Credential_ID = @Credential_ID AND grp.ID IN ({0}); ", sb1.ToString)
                        ins.Transaction = tx
                        ins.Parameters.Add(Common.CreateParameterWithValue("@personID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                        ins.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, Credential_ID))
                        ' Created without a value and set once per site in the loop, so the same
                        ' batch text runs once for each enrolled site.
                        ins.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

                        For Each siteKey As Guid In sitesEnrolled.Keys
                            ins.Parameters("@Site_ID").Value = siteKey
                            ins.ExecuteNonQuery()
                        Next
                    End Using
                End If

                '### Update Eplex doors enrolled in by agent groups to push aligning credentials
                For Each siteKey As Guid In sitesEnrolled.Keys
                    ' Queued in the same transaction after the inserts, so packages and group
                    ' changes commit or roll back together.
                    ADAgent.CreatePersonPackage(agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User), "U", siteKey, tx)
                Next

                tx.Commit()
                ' Set once the commit succeeds, whether or not any group was actually added.
                HasChanges = True
            End Using
        End Using
        If HasChanges Then
            For Each site As KeyValuePair(Of Guid, String) In sitesEnrolled
                SystemTransaction.InsertNew(SystemTransaction.CategoryName.UserChanges, Enums.ObjectType.ADPeople, Guid.Empty, site.Key, DateTime.MinValue, Guid.Empty, Nothing, site.Value, agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User))
            Next
        End If

        Return HasChanges

    End Function

    ''' <summary>
    ''' Enrolls the credential into AD-agent sites that have one of the user's directory groups,
    ''' where it has no site settings yet and the site still has room. It then adds up to MaxGroups
    ''' of the matching groups per site. Sites where an ePlex door would go over its cap, or where
    ''' the credential's PIN is already in use, are dropped. Returns False with no database call
    ''' when the user has no groups.
    ''' </summary>
    Public Shared Function ADToDBAddCredentialSettingsSiteEnrollment(ByVal agent As Valvivio.ADAgent, ByVal Person_ID As Guid, ByVal User As DirectoryEntry, ByVal CredentialNumber As String) As Boolean

        Dim sites As New Dictionary(Of Guid, String)
        Dim sb As New StringBuilder
        Dim HasChanges As Boolean = False

        Dim Sql As String
        Dim count As Integer = 0
        Dim groupChecker As String = Nothing
        Dim params As New List(Of DbParameter)

        For Each group As String In agent.GetGroups(User)
            ' Built once and added to two commands in turn: first the query, then the insert
            ' batch; the Clear between them makes that possible.
            params.Add(Common.CreateParameterWithValue(String.Format("@Group{0}", count), Enums.DbDataType.NVarChar, 50, group))
            groupChecker += String.Format("@Group{0},", count)
            count += 1
        Next

        If groupChecker IsNot Nothing Then groupChecker = groupChecker.Remove(groupChecker.Length - 1, 1) Else Return False

        ' A site qualifies only while its site-settings count is below 90000 when ExtendedMemory
        ' is 1, or 45000 otherwise. Example: a site without extended memory qualifies with 44999
        ' rows but not with 45000. Groups are numbered per site, so at most MaxGroups rows per
        ' site come back.
        Sql = String.Format("SELECT * FROM " & _
                                "(SELECT Site.ID, Site.Name, [Group].Number, [Group].Name AS Group_Name, ROW_NUMBER() OVER (Partition BY Site.ID ORDER BY [Group].Number) AS RowNumber " & _
                                "FROM Site WITH (NOLOCK) " & _
                                "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Site_ID = Site.ID " & _
                                "INNER JOIN [Group] WITH (NOLOCK) ON [Group].ID = SiteGroups.Group_ID " & _
                                "WHERE Site.Deleted = 0 " & _
                                "AND Site.ADAgent = 1 " & _
                                "AND [Group].Name IN ({0}) " & _
                                "AND NOT EXISTS (" & _
                                    "SELECT CredentialSettingsBySite.Credential_ID FROM CredentialSettingsBySite WITH (NOLOCK) " & _
                                    "INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = CredentialSettingsBySite.Credential_ID " & _
                                    "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = CredentialSettingsBySite.Credential_ID " & _
                                    "WHERE PersonCredentials.Person_ID = @Person_ID " & _
                                    "AND Credential.Deleted = 0 " & _
                                    "AND Credential.HexNumber = @HexNumber " & _
                                    "  AND CredentialSettingsBySite.Site_ID = site.ID) " & _
                                    "AND (SELECT CAST( CASE  WHEN ExtendedMemory = 1 THEN 90000 ELSE 45000 END AS bigint ) AS MaxNumCred FROM Site AS MemSite WITH (NOLOCK) WHERE MemSite.ID = Site.ID) > (SELECT Count(Site_ID) FROM CredentialSettingsBySite WITH (NOLOCK) WHERE Site_ID = Site.ID)) AS Groups " & _
                                "WHERE Groups.RowNumber <= {1} ORDER BY Groups.ID, Groups.Number ", groupChecker, agent.MaxGroups)
        Using cn As DbConnection = Common.GetNewConnection
            cn.Open()

            Using tx As DbTransaction = cn.BeginTransaction
                Dim cmd As DbCommand = tx.Connection.CreateCommand
                cmd.CommandText = Sql
                cmd.Transaction = tx

                cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))

                cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))
                For Each param As DbParameter In params
                    cmd.Parameters.Add(param)
                Next

                Dim lastGuid As Guid = Guid.Empty
                Using rdr As DbDataReader = cmd.ExecuteReader()
                    If rdr.HasRows Then
                        sb.Clear()
                        While rdr.Read
                            If Not CredentialNumber Is Nothing Then
                                ' Rows come ordered by site ID; each change of site saves the
                                ' previous site's text under its ID before starting a new one.
                                If lastGuid <> CType(rdr("ID"), Guid) Then
                                    If Not lastGuid.Equals(Guid.Empty) Then sites.Add(lastGuid, sb.ToString)
                                    lastGuid = rdr("ID")
                                    sb.Clear()
                                    sb.Append(String.Format("Credential ({0}) in site ({1}) added to groups: {2}", CredentialNumber, rdr("Name"), Environment.NewLine))
                                End If
                            End If
                            sb.AppendLine(String.Format("Group #{0}: {1}", rdr("Number"), rdr("Group_Name")))
                        End While
                        ' Saves the last site read, since sites are otherwise stored only on a
                        ' change of site.
                        sites.Add(lastGuid, sb.ToString)
                    End If
                End Using

                ' Detaches the shared group parameters from this command. SqlClient refuses to add
                ' a parameter that still belongs to another command's collection, and the same
                ' objects are added to the insert command next.
                cmd.Parameters.Clear()

                Using ins As DbCommand = tx.Connection.CreateCommand
                    Dim PeopleInSiteSql As New StringBuilder
                    Dim HexNumber As String
                    Dim CardID As Guid

                    HexNumber = Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)
                    ' The credential is looked up by hex; Guid.Empty means none matched, and the
                    ' cap check is then skipped.
                    CardID = Credential.GetCredentialID(HexNumber)

                    '### begin check to see who is going to go over the cap
                    If Not CardID.Equals(Guid.Empty) Then
                        ' Each returned ID is removed from the sites dictionary, so the IDs are
                        ' treated as site IDs here too.
                        Dim CapCheck As List(Of Guid) = EPlexDoor.ADAgentPushingEPlexDoorOverCap(CardID, agent.GetGroups(User))
                        For Each EPlexDoor As Guid In CapCheck
                            sites.Remove(EPlexDoor)
                        Next
                    End If

                    ins.Transaction = tx
                    ins.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                    ins.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                    ins.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, HexNumber))

                    For Each param As DbParameter In params
                        ins.Parameters.Add(param)
                    Next

                    ' Batch step one: a site settings row for the person's non-deleted credential
                    ' with this hex, numbered by NextAvailableCSBSNumber for the site.
                    PeopleInSiteSql.Append("Insert Into [CredentialSettingsBySite] (Credential_ID, Site_ID, CredentialNumber) " & _
                    "SELECT Credential.ID, @Site_ID, [dbo].[NextAvailableCSBSNumber](@Site_ID) " & _
                    "FROM Credential INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID " & _
                    "WHERE PersonCredentials.Person_ID = @Person_ID AND Credential.Deleted = 0 AND Credential.HexNumber = @HexNumber ; ")

                    ' Step two: the credential joins at most MaxGroups of the site's groups whose
                    ' names match the directory groups, lowest group numbers first. The credential
                    ' ID comes from a scalar subquery, which raises an error if the person has
                    ' more than one non-deleted credential with this hex.
                    PeopleInSiteSql.Append( _
                        String.Format("Insert Into [CredentialSiteGroups] (Credential_ID, Site_ID, Group_ID) " & _
                                        "SELECT TOP {1} (SELECT Credential.ID FROM Credential " & _
                                        " INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID " & _
                                        " WHERE PersonCredentials.Person_ID = @Person_ID " & _
                                        " AND Credential.Deleted = 0" & _
                                        " AND Credential.HexNumber = @HexNumber " & _
                                        " ) AS Credential_ID, @Site_ID AS Site_ID, [Group].ID AS Group_ID FROM [Group] INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Name IN ({0}) AND SiteGroups.Site_ID = @Site_ID ORDER BY [Group].Number; ", groupChecker, agent.MaxGroups))

                    ' Step three marks door status dirty for the ePlex groups just inserted. It
                    ' must follow the insert because it reaches the doors through those rows, and
                    ' it is skipped when the person's type has EPlexPersonType of -1 or less.
                    PeopleInSiteSql.Append( _
                        String.Format("IF (SELECT pt.EPlexPersonType FROM PersonType pt INNER JOIN Person p ON p.PersonType_ID = pt.ID WHERE p.ID = @Person_ID) > -1 UPDATE DeviceStatus SET Dirty = 1 FROM [CredentialSiteGroups] csg INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = csg.Group_ID AND EGAL.TimeZone_ID != '846E966E-0000-0000-0000-0000846E966E' INNER JOIN [Group] grp ON grp.ID = EGAL.Group_ID INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID WHERE grp.IsEPlex = 1 AND csg.Site_ID = @Site_ID AND csg.Credential_ID = (SELECT Credential.ID FROM Credential INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID WHERE PersonCredentials.Person_ID = @Person_ID AND Credential.Deleted = 0 AND Credential.HexNumber = @HexNumber) AND grp.Name IN ({0}); ", groupChecker))

                    ins.CommandText = PeopleInSiteSql.ToString


                    'Proper care must be taken to ensure credentials being enrolled are done so if there's room in the site
                    For Each siteid As Guid In sites.Keys.ToList
                        If Not CanEnrollSitePIN(siteid, HexNumber, agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User), CredentialNumber) Then
                            sites.Remove(siteid)
                        End If
                    Next

                    For Each site_id As Guid In sites.Keys
                        ' The same three-step batch runs once per remaining site, with only
                        ' @Site_ID changed.
                        ins.Parameters("@Site_ID").Value = site_id
                        ins.ExecuteNonQuery()
                    Next
                End Using

                For Each site As Guid In sites.Keys
                    ' Queued in the same transaction after the inserts, so the package query,
                    ' which joins site settings rows, sees the rows just added for each site.
                    ADAgent.CreatePersonPackage(agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User), "N", site, tx)
                Next

                tx.Commit()
                HasChanges = True
            End Using
        End Using

        If HasChanges Then
            ' History goes out only for sites left after the cap and PIN filters, each with the
            ' group list built from the first query.
            For Each site As KeyValuePair(Of Guid, String) In sites
                SystemTransaction.InsertNew(SystemTransaction.CategoryName.UserChanges, Enums.ObjectType.ADPeople, Guid.Empty, site.Key, DateTime.MinValue, Guid.Empty, Nothing, site.Value, agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User))
            Next
        End If

        Return HasChanges

    End Function

    ''' <summary>
    ''' Removes site settings for the credential in AD-agent sites where it no longer holds any
    ''' group, queuing a delete package for each site first. Sites are matched by hex number alone,
    ''' not by person. The first transaction only reads; a second one on the same connection does
    ''' the writes.
    ''' </summary>
    Public Shared Function ADToDBRemoveCredentialSettingsSiteEnrollment(ByVal agent As Valvivio.ADAgent, ByVal User As DirectoryEntry, ByVal CredentialNumber As String) As Boolean

        Dim sites As New Dictionary(Of Guid, String)
        Dim sb As New StringBuilder
        Dim HasChanges As Boolean = False

        ' The LEFT JOIN with Group_ID IS NULL keeps only sites where the credential has site
        ' settings but no CredentialSiteGroups row.
        Dim Sql As String = "SELECT Site.ID, Site.Name FROM Site WITH (NOLOCK) INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Site_ID = Site.ID INNER JOIN Credential WITH (NOLOCK) On Credential.ID = CredentialSettingsBySite.Credential_ID LEFT JOIN CredentialSiteGroups WITH (NOLOCK) ON CredentialSiteGroups.Credential_ID = Credential.ID AND CredentialSiteGroups.Site_ID = Site.ID WHERE Site.Deleted = 0 AND Site.ADAgent = 1 AND Credential.Deleted = 0 AND Credential.HexNumber = @HexNumber AND CredentialSiteGroups.Group_ID IS NULL"

        Using cn As DbConnection = Common.GetNewConnection
            cn.Open()
            Using tx As DbTransaction = cn.BeginTransaction
                Dim cmd As DbCommand = tx.Connection.CreateCommand
                cmd.CommandText = Sql
                cmd.Transaction = tx

                cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))

                Dim Credential_ID As Guid = Guid.Empty
                Using rdr As DbDataReader = cmd.ExecuteReader
                    If rdr.HasRows Then
                        While rdr.Read
                            sb.Clear()
                            sb.Append(String.Format("Credential ({0}) in site ({1}) removed ", CredentialNumber, rdr("Name"), Environment.NewLine))
                            ' One entry per site; a site returned twice would make Add throw
                            ' before anything is written.
                            sites.Add(rdr("ID"), sb.ToString)
                        End While
                    End If
                End Using
            End Using

            ' Begun only after the read transaction has been disposed, since a SqlClient
            ' connection allows one open transaction at a time.
            Using delc As DbTransaction = cn.BeginTransaction
                Dim del As DbCommand = delc.Connection.CreateCommand
                For Each site_id As Guid In sites.Keys
                    ' The package is queued before the delete because its query finds the
                    ' credential through the site settings row this loop is about to remove.
                    CreatePersonPackage(agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User), "D", site_id, delc)
                    Using delc2 As DbCommand = delc.Connection.CreateCommand
                        delc2.Transaction = delc
                        delc2.CommandText = "DELETE CredentialSettingsBySite " & _
                                            "FROM CredentialSettingsBySite " & _
                                            "INNER JOIN Credential ON Credential.ID = CredentialSettingsBySite.Credential_ID " & _
                                            "WHERE Credential.Deleted = 0 AND Credential.HexNumber = @HexNumber AND CredentialSettingsBySite.Site_ID = @Site_ID;"
                        delc2.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))
                        delc2.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, site_id))

                        delc2.ExecuteNonQuery()
                    End Using
                Next
                ' All packages and deletes commit together. An exception before this point leaves
                ' the transaction uncommitted when it is disposed.
                delc.Commit()

                HasChanges = True
            End Using
        End Using

        If HasChanges Then
            For Each site As KeyValuePair(Of Guid, String) In sites
                SystemTransaction.InsertNew(SystemTransaction.CategoryName.UserChanges, Enums.ObjectType.ADPeople, Guid.Empty, site.Key, DateTime.MinValue, Guid.Empty, Nothing, site.Value, agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User))
            Next
        End If

        Return HasChanges

    End Function

    ''' <summary>
    ''' Inserts an AD-linked person for the directory user inside the caller's transaction and
    ''' returns the new ID. Returns Guid.Empty when CheckPersonSiteRules is False or a name is
    ''' missing. The row persists only if the caller commits.
    ''' </summary>
    Public Shared Function CreateNewPersonWithSID(ByVal agent As Valvivio.ADAgent, ByVal User As DirectoryEntry, ByVal transaction As DbTransaction) As Guid

        ' Checked on a separate connection before anything is written in the caller's transaction.
        If CheckPersonSiteRules() Then

            Dim newID As Guid = Guid.NewGuid

            If String.IsNullOrWhiteSpace(agent.GetPropertyInfo(Enums.ADAgentProperties.GivenName, User)) OrElse
                String.IsNullOrWhiteSpace(agent.GetPropertyInfo(Enums.ADAgentProperties.Surname, User)) Then
                ErrorManagement.LogError(String.Format("Given name and surname are required{0}SID: {1}", Environment.NewLine, agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User)))
                Return Guid.Empty
            End If

            Dim Create As DbCommand = transaction.Connection.CreateCommand

            Create.CommandText = "INSERT INTO Person " & _
                "(ID, GivenName, Surname, PersonType_ID, Accessibility, IsActive, Email, SID, ADLinked, SecurityLevel, LastUpdate, LastUpdateBy)" & _
                " VALUES " & _
                "(@ID, @GivenName, @Surname, @PersonType_ID, @Accessibility, @IsActive, @Email, @SID, @ADLinked, @SecurityLevel, @LastUpdate, @LastUpdateBy)"

            Create.Parameters.Add(Common.CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, newID))
            Create.Parameters.Add(Common.CreateParameterWithValue("@GivenName", Enums.DbDataType.NVarChar, 50, agent.GetPropertyInfo(Enums.ADAgentProperties.GivenName, User)))
            Create.Parameters.Add(Common.CreateParameterWithValue("@Surname", Enums.DbDataType.NVarChar, 50, agent.GetPropertyInfo(Enums.ADAgentProperties.Surname, User)))
            Create.Parameters.Add(Common.CreateParameterWithValue("@Email", Enums.DbDataType.NVarChar, 255, If(agent.GetPropertyInfo(Enums.ADAgentProperties.Email, User) = Nothing, DBNull.Value, agent.GetPropertyInfo(Enums.ADAgentProperties.Email, User))))
            Create.Parameters.Add(Common.CreateParameterWithValue("@IsActive", Enums.DbDataType.Bit, 1, agent.IsAccountActive(User)))
            Create.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, agent.GetPropertyInfo(Enums.ADAgentProperties.SID, User)))
            Create.Parameters.Add(Common.CreateParameterWithValue("@ADLinked", Enums.DbDataType.Bit, 1, True))
            ' Every new person gets this fixed person type ID, along with Accessibility False,
            ' SecurityLevel 0 and ADLinked True.
            Create.Parameters.Add(Common.CreateParameterWithValue("@PersonType_ID", Enums.DbDataType.UniqueIdentifier, 16, New Guid("7e750688-7e00-eeee-0000-007e7506887e")))
            Create.Parameters.Add(Common.CreateParameterWithValue("@Accessibility", Enums.DbDataType.Bit, 1, False))
            Create.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", Enums.DbDataType.Int, 4, 0))
            Create.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", Enums.DbDataType.DateTime, 8, DateTime.UtcNow))
            Create.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))

            Create.Transaction = transaction
            Create.ExecuteNonQuery()

            Return newID

        Else

            Return Guid.Empty

        End If

    End Function

    ''' <summary>
    ''' Enrolls the person into sites inside the caller's transaction. Without site links, every
    ''' non-deleted AD-agent site is used. With links, the sites used are those whose CustomID
    ''' matches a link, whether or not their ADAgent flag is set.
    ''' </summary>
    Public Shared Sub AddToSites(ByVal personID As Guid, ByVal user As DirectoryEntry, ByVal siteLinks As IEnumerable(Of String), ByVal trans As DbTransaction)

        Dim CreateFromAD As DbCommand = trans.Connection.CreateCommand
        CreateFromAD.Transaction = trans

        'This will pay attention to enable Access Groups flag. (Enable Access Groups -> PersonType.AccessGroups=true)
        If siteLinks Is Nothing OrElse siteLinks.Count = 0 Then
            ' A Nothing or empty sequence takes this branch. Nothing is tested first, so Count is
            ' never called on it.
            CreateFromAD.CommandText = "INSERT INTO [PersonSettingsBySite] (Person_ID, Site_ID) " &
                "SELECT   @Person_ID, [Site].ID " &
                "FROM     [Site] WITH (NOLOCK) " &
                "WHERE    [Site].Deleted = 0 " &
                "         AND [Site].ADAgent = 1; "

            CreateFromAD.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, personID))

        Else
            Dim SiteIDs As New DataTable
            ' Rows go to the server as the CustomIDsTable table type, so the table keeps that
            ' type's single-column shape; the join reads the column as cid.CustomID.
            SiteIDs.Columns.Add("SiteID", GetType(String))
            For Each siteLink As String In siteLinks
                Dim siteRow As DataRow = SiteIDs.NewRow
                siteRow.SetField(0, siteLink)
                SiteIDs.Rows.Add(siteRow)
            Next

            CreateFromAD.CommandText = "INSERT INTO [PersonSettingsBySite] (Person_ID, Site_ID) " &
                "SELECT   @Person_ID, [Site].ID " &
                "FROM     [Site] WITH (NOLOCK) " &
                "         JOIN @ADSiteIDs cid ON [Site].[CustomID] = cid.[CustomID] " &
                "WHERE    [Site].Deleted = 0 ;"
            CreateFromAD.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, personID))
            Dim viewSiteParam As SqlClient.SqlParameter = CreateFromAD.CreateParameter()
            viewSiteParam.ParameterName = "@ADSiteIDs"
            viewSiteParam.TypeName = "CustomIDsTable"
            viewSiteParam.SqlDbType = SqlDbType.Structured
            viewSiteParam.Direction = ParameterDirection.Input
            viewSiteParam.Value = SiteIDs
            CreateFromAD.Parameters.Add(viewSiteParam)
        End If

        CreateFromAD.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Creates a credential for the person inside the caller's transaction and links it to the
    ''' person with a history row. It then hands site enrollment to sp_AD_AddCredentialToSites along
    ''' with the user's group names. Returns the new credential ID; the caller commits.
    ''' </summary>
    Public Shared Function CreateCredential(ByVal agent As Valvivio.ADAgent, ByVal Person_ID As Guid, ByVal CredentialNumber As String, ByVal User As DirectoryEntry, ByVal transaction As DbTransaction) As Guid


        ' When the agent is set to deactivate or delete the person's other credentials,
        ' sp_ADCredentialChange runs first, before the new credential exists, so the procedure
        ' cannot affect it.
        If agent.OnCredentialChange = Enums.ADCredentialChangedOption.DeactivateAllOthers Or agent.OnCredentialChange = Enums.ADCredentialChangedOption.DeleteAllOthers Then

            Using cmd As DbCommand = transaction.Connection.CreateCommand
                cmd.Transaction = transaction
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "sp_ADCredentialChange"
                cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", Enums.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ChangeOption", Enums.DbDataType.Int, 4, agent.OnCredentialChange))
                cmd.Parameters.Add(Common.CreateParameterWithValue("@Workstation", Enums.DbDataType.NVarChar, 255, Environment.MachineName))
                cmd.ExecuteNonQuery()
            End Using

        End If

        Dim createCredentials As DbCommand = transaction.Connection.CreateCommand
        createCredentials.Transaction = transaction
        createCredentials.CommandText =
                        "INSERT INTO Credential " &
                            "(ID, Number, PIN, Type, HexNumber, EPlexHexNumber, IsActive, SecurityLevel, LastUpdate, LastUpdateBy, Deleted)" &
                        " VALUES " &
                            "(@ID, @Number, @PIN, @Type, @HexNumber, @EPlexHexNumber, @IsActive, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted); "

        Dim ID As Guid = Guid.NewGuid

        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, ID))
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@Number", Enums.DbDataType.NVarChar, 50, CredentialNumber))
        ' New credentials start with PIN 0, active, security level 0 and not deleted.
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@PIN", Enums.DbDataType.Int, 4, 0))
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@Type", Enums.DbDataType.Int, 4, agent.CredentialType))
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))

        ' EPlexHexNumber is stored as NULL when the ePlex formatter returns empty or whitespace
        ' for this number and type.
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@EPlexHexNumber", Enums.DbDataType.NVarChar, 50, If(Not String.IsNullOrWhiteSpace(Valvivio.Credential.FormatCredentialToEplexHex(CredentialNumber, agent.CredentialType)), Valvivio.Credential.FormatCredentialToEplexHex(CredentialNumber, agent.CredentialType), DBNull.Value)))


        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@IsActive", Enums.DbDataType.Bit, 1, 1))
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", Enums.DbDataType.Int, 4, 0))
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", Enums.DbDataType.DateTime, 8, DateTime.UtcNow))
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@Deleted", Enums.DbDataType.Int, 4, 0))
        createCredentials.ExecuteNonQuery()

        ' The same command is reused for the link inserts, so its parameters are cleared first to
        ' avoid clashes with the new statement's parameter names.
        createCredentials.Parameters.Clear()

        createCredentials.CommandText = "INSERT INTO [PersonCredentials] (Person_ID, Credential_ID) " &
                       "       VALUES (@Person_ID, @Credential_ID); INSERT INTO PersonCredentialsHistory (Person_ID, Credential_ID, Assigned) " &
                       "       VALUES (@Person_ID, @Credential_ID, @Assigned); "

        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, ID))
        ' The assignment time is stored in UTC, like the LastUpdate stamps.
        createCredentials.Parameters.Add(Common.CreateParameterWithValue("@Assigned", Enums.DbDataType.DateTime, 8, Now.ToUniversalTime))

        createCredentials.ExecuteNonQuery()

        Dim t As New DataTable
        t.Columns.Add("Name", GetType(String))
        For Each groupName As String In agent.GetGroups(User)
            Dim row As DataRow = t.NewRow
            row.SetField(0, groupName)
            t.Rows.Add(row)
        Next

        Dim createCommand As DbCommand = transaction.Connection.CreateCommand
        createCommand.Transaction = transaction
        createCommand.CommandType = CommandType.StoredProcedure
        createCommand.CommandText = "sp_AD_AddCredentialToSites"

        createCommand.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
        createCommand.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, ID))
        ' Two fixed credential limits and the agent's MaxGroups are passed to the procedure as
        ' given.
        createCommand.Parameters.Add(Common.CreateParameterWithValue("@MaxNumOfCreds", Enums.DbDataType.Int, 4, 2998))
        createCommand.Parameters.Add(Common.CreateParameterWithValue("@7900MaxNumOfCreds", Enums.DbDataType.Int, 4, 9998))
        createCommand.Parameters.Add(Common.CreateParameterWithValue("@MaxGroups", Enums.DbDataType.Int, 4, agent.MaxGroups))
        ' CreateParameter only builds an unattached parameter, so creating it from another command
        ' is fine; it is added to createCommand below. Its rows must match the NamesTable table
        ' type.
        Dim groupsParam As SqlClient.SqlParameter = createCredentials.CreateParameter()
        groupsParam.ParameterName = "@GroupNames"
        groupsParam.TypeName = "NamesTable"
        groupsParam.SqlDbType = SqlDbType.Structured
        groupsParam.Direction = ParameterDirection.Input
        groupsParam.Value = t
        createCommand.Parameters.Add(groupsParam)
        createCommand.ExecuteNonQuery()

        Return ID

    End Function

    ''' <summary>
    ''' Queues one ServerPackage row for each pair of enrolled credential and panel. This covers
    ''' every site where the person's credentials have site settings, and every non-deleted panel of
    ''' a listed type whose device status is not 1. Runs on its own connection outside any
    ''' transaction, so the rows stay even if the caller later rolls back.
    ''' </summary>
    Public Shared Sub CreatePersonPackage(ByVal SID As String, ByVal Action As String)

        ' The Action text goes into the Package column and the credential ID into MemoryLocation;
        ' status 1 and requested action 49 are fixed. The person is matched through any Person row
        ' with the SID, but only a non-deleted person yields rows.
        Dim Sql As String = "Insert Into ServerPackage (ID, Site_ID, Panel_ID, [Type], AccessType_ID, Status, DateCreated, DateCompleted, Package, RequestedAction, PackageError, MemoryLocation, MemoryBank, Answer, MemoryAmount) " &
            "Select NEWID(), csbs.Site_ID, p.ID, Null, Null, 1, GETUTCDATE(), Null, @Action, 49, Null, csbs.Credential_ID, 0, Null, 0 " &
            "From CredentialSettingsBySite csbs  WITH (NOLOCK) " &
            "Join PersonCredentials pc  WITH (NOLOCK) On pc.Credential_ID = csbs.Credential_ID " &
            "Join Person WITH (NOLOCK) On Person.ID = pc.Person_ID " &
            "Join Panel p WITH (NOLOCK) On csbs.Site_ID = p.Site_ID " &
            "Join DeviceStatus ds WITH (NOLOCK) ON ds.Device_ID = p.ID " &
            "Where Person.Deleted = 0 AND p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND pc.Person_ID in (SELECT ID FROM Person WHERE SID = @SID); "

        Dim cmd As DbCommand = Common.GetNewCommand(Sql, Common.GetNewConnection, 90)
        cmd.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, SID))
        cmd.Parameters.Add(Common.CreateParameterWithValue("@Action", Enums.DbDataType.NVarChar, 50, Action))
        cmd.Connection.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            cmd.Connection.Close()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' The same package insert, limited to one site and run inside the caller's transaction. The
    ''' packages commit or roll back with the caller's changes, and the query sees rows that
    ''' transaction has already written.
    ''' </summary>
    Public Shared Sub CreatePersonPackage(ByVal SID As String, ByVal Action As String, ByVal Site_ID As Guid, ByVal Transaction As DbTransaction)

        Using PersonPackageCommand As DbCommand = Transaction.Connection.CreateCommand

            PersonPackageCommand.Transaction = Transaction

            PersonPackageCommand.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, SID))
            PersonPackageCommand.Parameters.Add(Common.CreateParameterWithValue("@Action", Enums.DbDataType.NVarChar, 50, Action))
            PersonPackageCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, Site_ID))

            PersonPackageCommand.CommandText = "Insert Into ServerPackage (ID, Site_ID, Panel_ID, [Type], AccessType_ID, Status, DateCreated, DateCompleted, Package, RequestedAction, PackageError, MemoryLocation, MemoryBank, Answer, MemoryAmount) " & _
                "Select NEWID(), csbs.Site_ID, p.ID, Null, Null, 1, GETUTCDATE(), Null, @Action, 49, Null, csbs.Credential_ID, 0, Null, 0 " & _
                "From CredentialSettingsBySite csbs  WITH (NOLOCK) " & _
                "Join PersonCredentials pc  WITH (NOLOCK) On pc.Credential_ID = csbs.Credential_ID " & _
                "Join Person WITH (NOLOCK) On Person.ID = pc.Person_ID Join Panel p WITH (NOLOCK) On csbs.Site_ID = p.Site_ID " & _
                "Join DeviceStatus ds WITH (NOLOCK) ON ds.Device_ID = p.ID " & _
                "Where csbs.Site_ID = @Site_ID AND Person.Deleted = 0 AND p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND pc.Person_ID in (SELECT ID FROM Person WHERE SID = @SID); "
            PersonPackageCommand.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Only reads and writes history. For each AD-agent site, it lists the groups matching the
    ''' user's directory groups that the credential's site settings reach, capped at MaxGroups per
    ''' site. It then writes one credential history entry per site, and returns early when the user
    ''' has no groups.
    ''' </summary>
    Public Shared Sub GroupsForNewlyCreatedCredentialsPublic(ByVal agent As Valvivio.ADAgent, ByVal Person_ID As Guid, ByVal CredentialNumber As String, ByVal User As DirectoryEntry)

        Dim sitesT As New Dictionary(Of Guid, String)
        Dim sb As New StringBuilder
        Dim Site_ID As Guid = Guid.Empty

        Using cn As DbConnection = Common.GetNewConnection
            cn.Open()

            Using tx As DbTransaction = cn.BeginTransaction

                Dim cmd As DbCommand = tx.Connection.CreateCommand
                Dim groupChecker As String = Nothing
                Dim parmIndex As Integer = 0

                For Each groupName As String In agent.GetGroups(User)
                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Group{0}", parmIndex), Enums.DbDataType.NVarChar, 50, groupName))
                    groupChecker += String.Format("@Group{0},", parmIndex)
                    parmIndex += 1
                Next

                ' Exit Sub inside the Using blocks still disposes the transaction and the
                ' connection.
                If groupChecker IsNot Nothing Then groupChecker = groupChecker.Remove(groupChecker.Length - 1, 1) Else Exit Sub

                ' RowNumber counts per site by group number, so a site with six matching groups
                ' and MaxGroups 4 reports its four lowest-numbered groups.
                cmd.CommandText = String.Format("SELECT * FROM " & _
                                                    "(SELECT [Group].Number, [Group].Name AS Group_Name, Site.ID AS Site_ID, Site.Name AS Site_Name, ROW_NUMBER() OVER (Partition BY Site.ID ORDER BY [Group].Number) AS RowNumber " & _
                                                    "FROM [Group] WITH (NOLOCK) " & _
                                                    "INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID " & _
                                                    "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Site_ID = SiteGroups.Site_ID " & _
                                                    " INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = CredentialSettingsBySite.Credential_ID" & _
                                                    " INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = CredentialSettingsBySite.Credential_ID" & _
                                                    " INNER JOIN Site WITH (NOLOCK) ON Site.ID = SiteGroups.Site_ID" & _
                                                    " WHERE Site.ADAgent = 1 AND PersonCredentials.Person_ID = @Person_ID" & _
                                                    " AND Credential.HexNumber = @HexNumber" & _
                                                    " AND Credential.Deleted = 0" & _
                                                    " AND [Group].Name IN ({0})) AS Groups " & _
                                                "WHERE Groups.RowNumber <= {1}" & _
                                                "ORDER BY Groups.Site_ID , Groups.Number ", groupChecker, agent.MaxGroups)

                cmd.Transaction = tx
                cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))

                Using rdr As DbDataReader = cmd.ExecuteReader
                    If rdr.HasRows Then

                        While rdr.Read
                            If Site_ID <> CType(rdr("Site_ID"), Guid) Then
                                If Not Site_ID = Nothing Then sitesT.Add(Site_ID, sb.ToString)
                                Site_ID = rdr("Site_ID")
                                sb.Clear()
                                sb.Append(String.Format("Credential ({0}) in Site ({1}) added to groups:{2} ", CredentialNumber, rdr("Site_Name"), Environment.NewLine))
                            End If
                            sb.AppendLine(String.Format("Group #{0}: {1}", rdr("Number"), rdr("Group_Name")))
                        End While
                        sitesT.Add(Site_ID, sb.ToString)

                    End If
                End Using

            End Using

        End Using

        For Each site As KeyValuePair(Of Guid, String) In sitesT
            ' Filed under credential changes rather than user changes, unlike the other history
            ' entries in this class.
            SystemTransaction.InsertNew(SystemTransaction.CategoryName.CredentialChanges, Enums.ObjectType.Credential, Guid.Empty, site.Key, DateTime.MinValue, Guid.Empty, Nothing, site.Value, agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User))
        Next

    End Sub

    ''' <summary>
    ''' Deletes every AD-linked, non-deleted person whose SID no longer resolves to a directory
    ''' user, all within one transaction.
    ''' </summary>
    Public Shared Sub DeletePeople()

        Dim PeopleToDelete As New List(Of Guid)
        Dim DeletedBy As Guid

        Using cn As DbConnection = Common.GetNewConnection()
            cn.Open()
            Using tx As DbTransaction = cn.BeginTransaction

                Dim getPeople As String = "SELECT ID, SID FROM Person WHERE SID IS NOT NULL AND ADLinked = 1 AND Deleted = 0"

                ' All IDs are collected while the reader is open and deleted only after it closes,
                ' because the deletion uses the same connection.
                Using cmd As DbCommand = Common.GetNewCommand(getPeople, tx.Connection, 90)
                    cmd.Transaction = tx
                    Using rdr As DbDataReader = cmd.ExecuteReader
                        If rdr.HasRows Then
                            While rdr.Read
                                ' One directory lookup per person; the returned entry is disposed
                                ' at once, and only a Nothing result marks the person for
                                ' deletion.
                                Using User As DirectoryEntry = Valvivio.ApplicationSettings.ADAgentSettings.FindUserBySID(CType(rdr("SID"), String))
                                    If User Is Nothing Then
                                        PeopleToDelete.Add(rdr("ID"))
                                    End If
                                End Using
                            End While
                        End If
                    End Using
                End Using

                ' With nobody to delete, the transaction is disposed uncommitted; only reads have
                ' run.
                If PeopleToDelete.Count > 0 Then
                    ' The default principal is used unless the current thread runs under a
                    ' ValvivioPrincipal.
                    DeletedBy = ValvivioPrincipal.DefaultPrincipalID
                    If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
                        DeletedBy = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
                    End If
                    ' Deletes the collected people and commits in the same transaction that read
                    ' them.
                    Person.DeletePeople(PeopleToDelete, False, DeletedBy, tx)
                    tx.Commit()
                End If

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This function is used to add or update a person's optional fields values. For certain fields, this updates
    ''' the value of the field with the corresponding value that the person has in active directory. These fields
    ''' are matched by name:
    ''' "phone number", "work number", "street address", "address", "town" "city", "state", "province", "zip", "zip code", "postal code", 
    ''' "country", "mobile", and "cell". Any other field is looked up in active directory by its name without spaces.
    ''' </summary>
    ''' <param name="agent"></param>
    ''' <param name="Person_ID"></param>
    ''' <param name="User"></param>
    ''' <returns>True if one or more fields where updated; false if no field was updated.</returns>
    ''' <remarks></remarks>
    Public Shared Function ADToDBOptionalFields(ByVal agent As Valvivio.ADAgent, ByVal Person_ID As Guid, ByVal User As DirectoryEntry) As Boolean
        ' This verifies if there was at least one field updated.
        Dim fieldUpdated As Boolean = False

        ' Sql string to change value of specific field
        ' {0} - value of field. {1} - Id of field.
        Dim alterString As String = "UPDATE PersonOptionalFields SET Value = {0} WHERE Person_ID = @Person_ID AND OptionalField_ID = {1}; "
        ' Sql string to delete a specific field
        ' {0} - Id of field
        Dim deleteString As String = "DELETE FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND OptionalField_ID = {0}; "
        ' Sql string to insert a new row
        ' {0} - Id of Optional Field
        ' {1} - Value of or Paramater for the Value of the Optional Field
        Dim insertValueString As String = "INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Value) VALUES (NEWID(), @Person_ID, {0}, {1}); "
        ' Statements for every changed field are appended here and run as one batch. Nothing means
        ' no field changed.
        Dim updString As String = Nothing

        ' One command gathers the parameters of all fields; its connection and transaction are
        ' attached just before it runs.
        Dim cmd As DbCommand = Common.GetNewCommand(90)
        cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
        Dim optionalFieldCounter As Integer = 0
        Dim sb As String
        Dim changeLog As StringBuilder = New StringBuilder

        Using cn As DbConnection = Common.GetNewConnection()
            cn.Open()
            Using trans As DbTransaction = cn.BeginTransaction()
                Dim optionalFiledsCmd As DbCommand = trans.Connection.CreateCommand

                ' A scalar subquery fetches the person's stored value for each global field. It
                ' raises an error if the person has more than one row for the same field.
                optionalFiledsCmd.CommandText = "SELECT OptionalField.ID, OptionalField.Name, OptionalField.Type, " & _
                        "(SELECT Value FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND OptionalField_ID = OptionalField.ID) AS Value " & _
                        "FROM OptionalField " & _
                        "WHERE OptionalField.IsGlobal = 1 "
                optionalFiledsCmd.Transaction = trans

                optionalFiledsCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))

                Using rdr As DbDataReader = optionalFiledsCmd.ExecuteReader()
                    If rdr.HasRows Then
                        Dim dbValue As String ' Value retrieved from database for field

                        Dim WorkNumber As String
                        Dim StreetAddress As String
                        Dim City As String
                        Dim Province As String
                        Dim PC_ZC As String
                        Dim Country As String
                        Dim Cell As String
                        Dim Custom As String

                        While rdr.Read()
                            ' We get the names and values of the current field
                            Dim fieldName As String = rdr("Name")

                            ' DBNull becomes Nothing, which marks a field with no stored row for
                            ' this person; the insert-or-update choice in each case depends on it.
                            dbValue = If(IsDBNull(rdr("Value")),
                                    Nothing,
                                    CType(rdr("Value"), String))

                            ' The counter makes parameter names unique per field row: the third
                            ' row uses @ID_3 and @Value_3, so different fields never collide in
                            ' the batch.
                            optionalFieldCounter += 1
                            fieldName = LTrim(fieldName)
                            fieldName = RTrim(fieldName)

                            ' Names are trimmed and lowercased, so ' Phone Number ' selects the
                            ' work-number case.
                            Select Case fieldName.ToLower

                                Case "work number", "phone number"
                                    WorkNumber = agent.GetPropertyInfo(Enums.ADAgentProperties.WorkNumber, User)
                                    ' Truncated to 50, the width of the value parameters. Visual
                                    ' Basic string comparison treats Nothing as empty, so an empty
                                    ' directory value and a missing stored row count as equal, and
                                    ' nothing is written.
                                    If WorkNumber IsNot Nothing Then WorkNumber = Left(WorkNumber, 50)

                                    ' We check if the ad value is the same as the db value for the field
                                    If WorkNumber <> dbValue Then
                                        ' We check if the string from ad can be updated or set to the optional field according to type
                                        If IsValidOptionalFieldValue(CType(rdr("Type"), String), WorkNumber) Then


                                            ' Reached only when the values differ and the
                                            ' directory value passes the type check; a value
                                            ' failing the check leaves the field untouched and
                                            ' unlogged.
                                            cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", optionalFieldCounter),
                                                                                          Enums.DbDataType.UniqueIdentifier, 16, rdr("ID")))

                                            'If the column paramater for the value is empty or nothing, either
                                            'delete the row that matches the current optional field id and person
                                            'id, or update it to empty or nothing(we think this should be deleted).
                                            If (WorkNumber Is Nothing) Or (WorkNumber = String.Empty) Then
                                                'deletes the corresponding row from database for that Optional field id and person
                                                updString = updString & String.Format(deleteString, String.Format("@ID_{0}", optionalFieldCounter))
                                            Else
                                                ' Checks if the value is set or not for a corresponding row in the database 
                                                If dbValue Is Nothing Then
                                                    ' The value is not set for the corresponding row in the database and an insert is performed.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, WorkNumber))

                                                    ' No stored row yet, so a row is inserted; for the
                                                    ' third field this appends an INSERT with @ID_3 and
                                                    ' @Value_3.
                                                    updString = updString &
                                                        String.Format(insertValueString, String.Format("@ID_{0}", optionalFieldCounter), String.Format("@Value_{0}", optionalFieldCounter))
                                                Else
                                                    ' The corresponding row in the database exist but with a different value, therefore this value is changed
                                                    ' to the one stored in the active directory.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, WorkNumber))

                                                    ' A stored row with a different value is updated in
                                                    ' place.
                                                    updString = updString &
                                                        String.Format(alterString, String.Format("@Value_{0}", optionalFieldCounter), String.Format("@ID_{0}", optionalFieldCounter))
                                                End If
                                            End If

                                            ' Placeholders: {0} field name, {1} newline, {2}
                                            ' indent, {3} and {4} the labels, {5} stored value,
                                            ' {6} directory value.
                                            sb = "Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}"
                                            changeLog.AppendLine(String.Format(sb, fieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", dbValue, WorkNumber))
                                        End If
                                    End If
                                Case "street address", "address"
                                    ' Same steps as the work-number case, reading the directory's
                                    ' street address.
                                    StreetAddress = agent.GetPropertyInfo(Enums.ADAgentProperties.StreetAddress, User)
                                    If StreetAddress IsNot Nothing Then StreetAddress = Left(StreetAddress, 50)

                                    ' We check if the ad value is the same as the db value for the field
                                    If StreetAddress <> dbValue Then
                                        ' We check if the string from ad can be updated or set to the optional field according to type
                                        If IsValidOptionalFieldValue(CType(rdr("Type"), String), StreetAddress) Then


                                            cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", optionalFieldCounter),
                                                                                          Enums.DbDataType.UniqueIdentifier, 16, rdr("ID")))

                                            'If the column paramater for the value is empty or nothing, either
                                            'delete the row that matches the current optional field id and person
                                            'id, or update it to empty or nothing(we think this should be deleted).
                                            If (StreetAddress Is Nothing) Or (StreetAddress = String.Empty) Then 'deletes the corresponding row from database for that Optional field id and person
                                                ' An empty or missing directory value deletes the
                                                ' stored row instead of storing an empty string.
                                                updString = updString & String.Format(deleteString, String.Format("@ID_{0}", optionalFieldCounter))
                                            Else
                                                ' Checks if the value is set or not for a corresponding row in the database 
                                                If dbValue Is Nothing Then
                                                    ' The value is not set for the corresponding row in the database and an insert is performed.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, StreetAddress))

                                                    updString = updString &
                                                        String.Format(insertValueString, String.Format("@ID_{0}", optionalFieldCounter), String.Format("@Value_{0}", optionalFieldCounter))
                                                Else
                                                    ' The corresponding row in the database exist but with a different value, therefore this value is changed
                                                    ' to the one stored in the active directory.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, StreetAddress))

                                                    updString = updString &
                                                        String.Format(alterString, String.Format("@Value_{0}", optionalFieldCounter), String.Format("@ID_{0}", optionalFieldCounter))
                                                End If
                                            End If

                                            sb = "Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}"
                                            changeLog.AppendLine(String.Format(sb, fieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", dbValue, StreetAddress))

                                        End If
                                    End If

                                Case "city", "town"

                                    ' Same steps, reading the directory's city for fields named
                                    ' city or town.
                                    City = agent.GetPropertyInfo(Enums.ADAgentProperties.City, User)
                                    If City IsNot Nothing Then City = Left(City, 50)

                                    'Checks if the ad value is the same as the db value for the field
                                    If City <> dbValue Then
                                        'We check if the string from ad can be updated or set to the optional field according to type.
                                        If IsValidOptionalFieldValue(CType(rdr("Type"), String), City) Then

                                            cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", optionalFieldCounter),
                                                                                                              Enums.DbDataType.UniqueIdentifier, 16, rdr("ID")))

                                            'If the column paramater for the value is empty or nothing, either
                                            'delete the row that matches the current optional field id and person
                                            'id, or update it to empty or nothing(we think this should be deleted).
                                            If (City Is Nothing) Or (City = String.Empty) Then 'deletes the corresponding row from database for that Optional field id and person
                                                updString = updString & String.Format(deleteString, String.Format("@ID_{0}", optionalFieldCounter))
                                            Else
                                                'Checks if the value is set or not for a corresponding row in the database 
                                                If dbValue Is Nothing Then
                                                    'The value is not set for the corresponding row in the database and an insert is performed.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, City))

                                                    updString = updString &
                                                        String.Format(insertValueString, String.Format("@ID_{0}", optionalFieldCounter), String.Format("@Value_{0}", optionalFieldCounter))
                                                Else
                                                    ' The corresponding row in the database exist but with a different value, therefore this value is changed
                                                    ' to the one stored in the active directory.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, City))

                                                    updString = updString &
                                                        String.Format(alterString, String.Format("@Value_{0}", optionalFieldCounter), String.Format("@ID_{0}", optionalFieldCounter))
                                                End If
                                            End If

                                            sb = "Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}"
                                            changeLog.AppendLine(String.Format(sb, fieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", dbValue, City))

                                        End If
                                    End If

                                Case "province", "state"
                                    ' Same steps, reading the directory's province for fields
                                    ' named province or state.
                                    Province = agent.GetPropertyInfo(Enums.ADAgentProperties.Province, User)
                                    If Province IsNot Nothing Then Province = Left(Province, 50)

                                    ' Checks if the ad value is the same as the db value for the field
                                    If Province <> dbValue Then
                                        ' We check if the string from ad can be updated or set to the optional field according to type
                                        If IsValidOptionalFieldValue(CType(rdr("Type"), String), Province) Then

                                            cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", optionalFieldCounter),
                                                                                          Enums.DbDataType.UniqueIdentifier, 16, rdr("ID")))
                                            ' If the column paramater for the value is empty or nothing, either delete the row that matches the current optional field
                                            ' id and person id, or update it to empty or nothing(we think this should be deleted).
                                            If (Province Is Nothing) Or (Province = String.Empty) Then 'deletes the corresponding row from database for that Optional field id and person id
                                                updString = updString & String.Format(deleteString, String.Format("@ID_{0}", optionalFieldCounter))
                                            Else
                                                ' Checks if the value is set or not for a corresponding row in the database
                                                If dbValue Is Nothing Then
                                                    ' The value is not set for the corresponding row in the database and an insert is performed.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, Province))

                                                    updString = updString &
                                                        String.Format(insertValueString, String.Format("@ID_{0}", optionalFieldCounter), String.Format("@Value_{0}", optionalFieldCounter))
                                                Else
                                                    ' The corresponding row in the database exist but with a different value,
                                                    ' therefore this value is changed to the one stored in the active directory.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, Province))
                                                    updString = updString &
                                                        String.Format(alterString, String.Format("@Value_{0}", optionalFieldCounter), String.Format("@ID_{0}", optionalFieldCounter))
                                                End If
                                            End If

                                            sb = "Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}"
                                            changeLog.AppendLine(String.Format(sb, fieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", dbValue, Province))

                                        End If
                                    End If

                                Case "postal code", "zip code", "zip"
                                    ' Same steps for the three postal-code spellings; a directory
                                    ' postal code that is not a number still passes for a field
                                    ' typed Double only if it parses.
                                    PC_ZC = agent.GetPropertyInfo(Enums.ADAgentProperties.PostalCode, User)
                                    If PC_ZC IsNot Nothing Then PC_ZC = Left(PC_ZC, 50)

                                    ' Checks if the ad value is the same as the db value for the field
                                    If PC_ZC <> dbValue Then
                                        ' We check if the string from ad can be updated or set to the optional field according to type
                                        If IsValidOptionalFieldValue(CType(rdr("Type"), String), PC_ZC) Then
                                            cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", optionalFieldCounter),
                                                                                          Enums.DbDataType.UniqueIdentifier, 16, rdr("ID")))
                                            ' If the column paramater for the value is empty or nothing, either delete the row that matches the current optional field
                                            ' id and person id, or update it to empty or nothing(we think this should be deleted).
                                            If (PC_ZC Is Nothing) Or (PC_ZC = String.Empty) Then 'deletes the corresponding row from database for that Optional field id and person id
                                                updString = updString & String.Format(deleteString, String.Format("@ID_{0}", optionalFieldCounter))
                                            Else
                                                '  Checks if the value is set or not for a corresponding row in the database
                                                If dbValue Is Nothing Then
                                                    ' The value is not set for the corresponding row in the database and an insert is performed.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, PC_ZC))

                                                    updString = updString &
                                                        String.Format(insertValueString, String.Format("@ID_{0}", optionalFieldCounter), String.Format("@Value_{0}", optionalFieldCounter))
                                                Else
                                                    ' The corresponding row in the database exist but with a different value,
                                                    ' therefore this value is changed to the one stored in the active directory.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, PC_ZC))

                                                    updString = updString &
                                                        String.Format(alterString, String.Format("@Value_{0}", optionalFieldCounter), String.Format("@ID_{0}", optionalFieldCounter))
                                                End If
                                            End If

                                            sb = "Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}"
                                            changeLog.AppendLine(String.Format(sb, fieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", dbValue, PC_ZC))

                                        End If
                                    End If

                                    ' end of case "postal code","zip code","zip" 
                                Case "country"
                                    ' Same steps, reading the directory's country.
                                    Country = agent.GetPropertyInfo(Enums.ADAgentProperties.Country, User)
                                    If Country IsNot Nothing Then Country = Left(Country, 50)

                                    ' Checks if the ad value is the same as the db value for the field
                                    If Country <> dbValue Then
                                        ' We check if the string from ad can be updated or set to the optional field according to type
                                        If IsValidOptionalFieldValue(CType(rdr("Type"), String), Country) Then

                                            cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", optionalFieldCounter),
                                                                                          Enums.DbDataType.UniqueIdentifier, 16, rdr("ID")))
                                            ' If the column paramater for the value is empty or nothing, either delete the row that matches the current optional field
                                            ' id and person id, or update it to empty or nothing(we think this should be deleted).
                                            If (Country Is Nothing) Or (Country = String.Empty) Then 'deletes the corresponding row from database for that Optional field id and person id
                                                updString = updString & String.Format(deleteString, String.Format("@ID_{0}", optionalFieldCounter))
                                            Else
                                                ' Checks if the value is set or not for a corresponding row in the database
                                                If dbValue Is Nothing Then
                                                    ' The value is not set for the corresponding row in the database and an insert is performed.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, Country))

                                                    updString = updString &
                                                        String.Format(insertValueString, String.Format("@ID_{0}", optionalFieldCounter), String.Format("@Value_{0}", optionalFieldCounter))
                                                Else
                                                    ' The corresponding row in the database exist but with a different value,
                                                    ' therefore this value is changed to the one stored in the active directory.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, Country))
                                                    updString = updString &
                                                        String.Format(alterString, String.Format("@Value_{0}", optionalFieldCounter), String.Format("@ID_{0}", optionalFieldCounter))
                                                End If
                                            End If

                                            sb = "Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}"
                                            changeLog.AppendLine(String.Format(sb, fieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", dbValue, Country))

                                        End If
                                    End If

                                Case "mobile", "cell"
                                    ' Same steps, reading the directory's mobile number for fields
                                    ' named mobile or cell.
                                    Cell = agent.GetPropertyInfo(Enums.ADAgentProperties.Mobile, User)
                                    If Cell IsNot Nothing Then Cell = Left(Cell, 50)

                                    ' Checks if the ad value is the same as the db value for the field
                                    If Cell <> dbValue Then
                                        ' We check if the string from ad can be updated or set to the optional field according to type
                                        If IsValidOptionalFieldValue(CType(rdr("Type"), String), Cell) Then
                                            cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", optionalFieldCounter),
                                                                                          Enums.DbDataType.UniqueIdentifier, 16, rdr("ID")))
                                            ' If the column paramater for the value is empty or nothing, either delete the row that matches the current optional field
                                            ' id and person id, or update it to empty or nothing(we think this should be deleted).
                                            If (Cell Is Nothing) Or (Cell = String.Empty) Then 'deletes the corresponding row from database for that Optional field id and person
                                                updString = updString & String.Format(deleteString, String.Format("@ID_{0}", optionalFieldCounter))
                                            Else
                                                ' Checks if the value is set or not for a corresponding row in the database
                                                If dbValue Is Nothing Then
                                                    ' The value is not set for the corresponding row in the database and an insert is performed.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, Cell, 50))

                                                    updString = updString &
                                                        String.Format(insertValueString, String.Format("@ID_{0}", optionalFieldCounter), String.Format("@Value_{0}", optionalFieldCounter))
                                                Else
                                                    ' The corresponding row in the database exist but with a different value, therefore this value is changed
                                                    ' to the one stored in the active directory.
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, Cell, 50))

                                                    updString = updString & String.Format(alterString, String.Format("@Value_{0}", optionalFieldCounter), String.Format("@ID_{0}", optionalFieldCounter))
                                                End If
                                            End If

                                            sb = "Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}"
                                            changeLog.AppendLine(String.Format(sb, fieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", dbValue, Cell))

                                        End If
                                    End If

                                Case Else ' Case else: it is none of the fields above.

                                    ' This first try catch checks if the custom command created with a valid format.
                                    Try
                                        ' Any other field asks the directory for an attribute
                                        ' named after the field with its spaces removed, so
                                        ' 'Employee Number' is read as EmployeeNumber. Any
                                        ' exception in this case, including from the lookup, skips
                                        ' the field silently.
                                        Custom = agent.GetPropertyInfo(Enums.ADAgentProperties.Custom, User, rdr("Name").ToString.Replace(" ", ""))
                                        If Custom IsNot Nothing Then Custom = Left(Custom, 50)

                                        ' Checks if the ad value is the same as the db value for the field
                                        If Custom <> dbValue Then
                                            ' We check if the string from ad can be updated or set to the optional field according to type
                                            If IsValidOptionalFieldValue(CType(rdr("Type"), String), Custom) Then
                                                cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", optionalFieldCounter),
                                                                                          Enums.DbDataType.UniqueIdentifier, 16, rdr("ID")))
                                                ' If the column paramater for the value is empty or nothing, either delete the row that matches the current optional field
                                                ' id and person id, or update it to empty or nothing(we think this should be deleted).
                                                If (Custom Is Nothing) Or (Custom = String.Empty) Then 'deletes the corresponding row from database for that Optional field id and person
                                                    updString = updString & String.Format(deleteString, String.Format("@ID_{0}", optionalFieldCounter))
                                                Else
                                                    '  Checks if the value is set or not for a corresponding row in the database
                                                    If dbValue Is Nothing Then
                                                        ' The value is not set for the corresponding row in the database and an insert is performed.
                                                        cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, Custom))

                                                        updString = updString &
                                                            String.Format(insertValueString, String.Format("@ID_{0}", optionalFieldCounter), String.Format("@Value_{0}", optionalFieldCounter))
                                                    Else
                                                        ' The corresponding row in the database exist but with a different value,
                                                        ' therefore this value is changed to the one stored in the active directory.
                                                        cmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", optionalFieldCounter), Enums.DbDataType.NVarChar, 50, Custom))

                                                        updString = updString &
                                                            String.Format(alterString, String.Format("@Value_{0}", optionalFieldCounter), String.Format("@ID_{0}", optionalFieldCounter))
                                                    End If
                                                End If

                                                sb = "Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}"
                                                changeLog.AppendLine(String.Format(sb, fieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", dbValue, Custom))

                                            End If
                                        End If

                                    Catch ex As Exception
                                        'The custom ad command is not in a valid format, no optional fields could be updated this way.
                                    End Try

                            End Select
                        End While
                    End If
                End Using

                ' Compared with Nothing, an empty or missing batch counts as no change, so nothing
                ' runs, and the transaction is disposed uncommitted.
                If updString <> Nothing Then

                    cmd.Connection = cn
                    cmd.Transaction = trans
                    cmd.CommandText = updString
                    ' Runs after the reader has closed, on the same connection and transaction
                    ' that read the stored values.
                    cmd.ExecuteNonQuery()
                    trans.Commit()
                    fieldUpdated = True
                    ' One history entry lists every changed field, written after the commit.
                    SystemTransaction.InsertNew(SystemTransaction.CategoryName.UserChanges, Enums.ObjectType.ADPeople, Guid.Empty,
                                                Guid.Empty, DateTime.MinValue, Guid.Empty, Nothing,
                                                changeLog.ToString, agent.GetPropertyInfo(Enums.ADAgentProperties.FullName, User))
                End If

                cmd.Dispose()
            End Using
        End Using
        Return fieldUpdated
    End Function

    ''' <summary>
    ''' Takes in a type and value and checks if the value is compatible with this type.
    ''' If the type is string, the value is always valid. If type is double, we check
    ''' if the value can be parsed as double. If the type is datetime, then we check if
    ''' value can be parsed as datetime.
    ''' </summary>
    ''' <param name="type"> This represent the type of the field to be checked </param>
    ''' <param name="value"> This is the value to be checked as valid for the field represented by type </param>
    ''' <returns>Returns true if value is valid for the field specified by type. False otherwise.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsValidOptionalFieldValue(ByVal type As String, ByVal value As String) As Boolean
        ' Starts valid, so Nothing and any type other than Double or DateTime always pass.
        Dim valid As Boolean = True
        If value IsNot Nothing Then
            Select Case type
                Case "Double"
                    ' We check if the parameter value is a valid double.
                    Dim doub As Double
                    ' TryParse uses the current culture, so whether '1,5' counts as a valid Double
                    ' depends on the machine's settings.
                    If Not Double.TryParse(value, doub) Then
                        valid = False
                    End If
                Case "DateTime"
                    ' We check if the parameter value is a valid DateTime.
                    Dim parsedDate As DateTime
                    ' If we cannot parse the value as a datetime we set valid to false
                    If Not DateTime.TryParse(value, parsedDate) Then
                        valid = False
                    End If
            End Select
        End If
        Return valid
    End Function

    ''' <summary>
    ''' Checks, to see if a given SID already exists in the database for a user.
    ''' </summary>
    ''' <param name="SID">The SID to check for</param>
    ''' <param name="Person_ID">This is the ID for the selected person. It will be excluded in the SID check.
    ''' This is required for linking active directory information to existing people.</param>
    ''' <returns></returns>
    ''' <remarks>The SID should be unique to every user in the database, so that no two people
    ''' ever get the same SID assigned to them.</remarks>
    Friend Shared Function SIDExists(ByVal SID As String, ByVal Person_ID As Guid) As Boolean

        ' When the database is marked unreachable, the SID is reported as not existing.
        If DbExtensions.DatabaseState.CanConnect Then

            Using cn As DbConnection = Common.GetNewConnection
                ' The person being edited is excluded, so saving a person with their own SID does
                ' not count as a duplicate.
                Using cmd As DbCommand = Common.GetNewCommand("SELECT SID FROM Person WITH (NOLOCK) WHERE SID = @SID AND [Deleted] = 0 AND ID != @Person_ID", cn)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, SID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
                    cn.Open()
                    Using rdr As DbDataReader = cmd.ExecuteReader
                        Return rdr.HasRows
                    End Using
                End Using
            End Using
        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' True when any non-deleted credential has this raw hex number. Also returns False when the
    ''' database is marked unreachable.
    ''' </summary>
    Friend Shared Function CardNumberExists(ByVal Hex As String) As Boolean

        If DbExtensions.DatabaseState.CanConnect Then

            Using cn As DbConnection = Common.GetNewConnection
                Using cmd As DbCommand = Common.GetNewCommand("SELECT Number FROM [Credential] WITH (NOLOCK) WHERE [HexNumber] = @HexNumber AND [Deleted] = 0 ", cn)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Hex))
                    cn.Open()
                    Using rdr As DbDataReader = cmd.ExecuteReader
                        Return rdr.HasRows
                    End Using
                End Using
            End Using
        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' True when the hex number belongs to a non-deleted credential linked to a person with this
    ''' SID; Person.Deleted is not checked.
    ''' </summary>
    Friend Shared Function CardBelongsToUserExists(ByVal Hex As String, ByVal SID As String) As Boolean

        If DbExtensions.DatabaseState.CanConnect Then

            Using cn As DbConnection = Common.GetNewConnection
                Using cmd As DbCommand = Common.GetNewCommand("SELECT Credential.Number FROM Credential WITH (NOLOCK) INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID WHERE Credential.HexNumber = @HexNumber AND Credential.[Deleted] = 0 AND Person.SID = @SID ", cn)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, Hex))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@SID", Enums.DbDataType.NVarChar, 50, SID))
                    cn.Open()
                    Using rdr As DbDataReader = cmd.ExecuteReader
                        Return rdr.HasRows
                    End Using

                End Using
            End Using
        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Stamps the person with the server's current UTC time and the fixed principal used for
    ''' directory writes, on its own connection.
    ''' </summary>
    Friend Shared Sub SetPersonLastUpdate(ByVal Person_ID As Guid)

        Using cmd As DbCommand = Common.GetNewCommand("Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = @Person_ID ", Common.GetNewConnection, 90)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, Person_ID))
            cmd.Parameters.Add(Common.CreateParameterWithValue("@PrincipalID", Enums.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
            cmd.Connection.Open()
            Try
                cmd.ExecuteNonQuery()
            Finally
                cmd.Connection.Close()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Decides whether a credential may join a site, judged by its PIN. A PIN of 0, or no
    ''' credential with this hex, always allows enrollment. Otherwise enrollment is refused, and
    ''' logged with the site name, when the PIN is the site's master PIN or is already used by
    ''' another credential there.
    ''' </summary>
    Private Shared Function CanEnrollSitePIN(ByVal site_ID As Guid, ByVal HexNumber As String, ByVal PersonName As String, ByVal CredentialNumber As String) As Boolean

        Dim enrollPerson As Boolean = False
        Dim nextPIN As Integer = 0
        Dim CredentialID As Guid = Guid.Empty
        Dim SiteName As String
        Using cn As DbConnection = Common.GetNewConnection
            ' TOP 1 without ORDER BY takes one row, with no set order, when several non-deleted
            ' credentials share the hex.
            Using cmd As DbCommand = Common.GetNewCommand("SELECT TOP 1 ID, PIN FROM [Credential] WHERE HexNumber = @HexNumber AND Deleted = 0", cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", Enums.DbDataType.NVarChar, 50, HexNumber))
                cn.Open()
                ' CloseConnection closes the connection when the reader is disposed; the outer
                ' Using would close it anyway.
                Using rdr As DbDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                    If rdr.HasRows Then
                        rdr.Read()
                        CredentialID = rdr("ID")
                        nextPIN = rdr("PIN")
                    End If
                End Using
            End Using
        End Using


        ' Example: PIN 4321 on a found credential is checked below, while PIN 0 skips both checks
        ' and allows enrollment.
        If nextPIN <> 0 AndAlso CredentialID <> Guid.Empty Then
            ' Both checks get a list holding only this site, so conflicts are looked for only in
            ' the site being enrolled.
            If Site.IsMasterPIN(nextPIN, New List(Of Guid) From {site_ID}) OrElse Credential.PINExists(nextPIN, CredentialID, New List(Of Guid) From {site_ID}) Then
                SiteName = String.Empty
                Using cn As DbConnection = Common.GetNewConnection
                    cn.Open()
                    SiteName = Site.GetName(site_ID, cn)
                End Using
                ErrorManagement.LogError(String.Format("Unable to Enroll {0} ({1}) into site {2} due to PIN already in use", PersonName, CredentialNumber, SiteName))
            Else 'PIN is not in use in this site
                enrollPerson = True
            End If
        Else 'No PIN or no credential found
            enrollPerson = True
        End If
        Return enrollPerson

    End Function

    ''' <summary>
    ''' True when at least one non-deleted AD-agent site exists. Also True when
    ''' EnforcePeopleSiteEnrollment is 0 and the Site table has any row at all, because the OR then
    ''' holds for every site. Returns False when the database is marked unreachable, when Site is
    ''' empty, and on any error, which is logged.
    ''' </summary>
    Friend Shared Function CheckPersonSiteRules() As Boolean
        Try
            Dim Sql As String = "SELECT Top 1 [ID] from [Site] WHERE (Deleted=0 And ADAgent=1) OR (SELECT Top 1 EnforcePeopleSiteEnrollment from ApplicationSettings)=0"
            If DbExtensions.DatabaseState.CanConnect Then
                Using cn As DbConnection = Common.GetNewConnection
                    Using cmd As DbCommand = Common.GetNewCommand(Sql, cn)
                        cn.Open()
                        Using rdr As DbDataReader = cmd.ExecuteReader()
                            Return rdr.HasRows
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("Unable to check for AD Agent enabled sites:{0}", ex.ToString))
        End Try
        Return False
    End Function
End Class
End Namespace
