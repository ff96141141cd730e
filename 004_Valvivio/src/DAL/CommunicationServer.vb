Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    Friend Class CommunicationServer
        Public Shared Event CommunicationServerDeleted As CommunicationServerDeletedEventHandler
        Public Shared Event CommunicationServerAdded As CommunicationServerAddedEventHandler
        Private Shared tableName As String = "CommunicationServers"
        ''' <summary>
        ''' Shared fields initialize in the order written, so tableName must stay above this line
        ''' and the next one, or they would receive Nothing.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateOptionalFieldDataAdapter()
        Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

        ''' <summary>
        ''' This function creates a DataAdapter object, creates appropriate select command and
        ''' Insert, Update and Delete commands capable of updating to the underlying table.
        ''' </summary>
        ''' <returns>DataAdapter</returns>
        Private Shared Function CreateOptionalFieldDataAdapter() As DbDataAdapter

            Dim Result As DbDataAdapter = Common.GetNewDataAdapter()
            Dim cm As DbCommand

            Dim slctCommand As DbCommand = Common.GetNewCommand(90)
            slctCommand.CommandText = "SELECT * FROM CommunicationServers ORDER BY Name"
            slctCommand.Connection = Common.GetNewConnection()
            Result.SelectCommand = slctCommand

            cm = Common.GetNewCommand(90)
            cm.CommandText = "InsertCommunicationServer"
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@ListenPort", DbDataType.Int, 4, "ListenPort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@EncryptionLength", DbDataType.Int, 4, "EncryptionLength", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@EncryptionKey", DbDataType.NVarChar, 64, "EncryptionKey", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@OutputFilePath", DbDataType.NVarChar, 255, "OutputFilePath", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@UDPRemoteHost", DbDataType.NVarChar, 50, "UDPRemoteHost", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@UDPRemotePort", DbDataType.Int, 4, "UDPRemotePort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@UDPLocalHost", DbDataType.NVarChar, 50, "UDPLocalHost", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@UDPLocalPort", DbDataType.Int, 4, "UDPLocalPort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@KONEPrimaryHost", DbDataType.NVarChar, 50, "KONEPrimaryHost", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@KONEPrimaryPort", DbDataType.Int, 4, "KONEPrimaryPort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@KONEBackupHost", DbDataType.NVarChar, 50, "KONEBackupHost", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@KONEBackupPort", DbDataType.Int, 4, "KONEBackupPort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            Result.InsertCommand = cm

            cm = Common.GetNewCommand(90)
            cm.CommandText = "UpdateCommunicationServer"
            cm.CommandType = CommandType.StoredProcedure
            ' There is no @ID parameter. The record is located only by @Original_ID, so a changed
            ' ID is never written.
            cm.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@ListenPort", DbDataType.Int, 4, "ListenPort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@EncryptionLength", DbDataType.Int, 4, "EncryptionLength", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@EncryptionKey", DbDataType.NVarChar, 64, "EncryptionKey", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@OutputFilePath", DbDataType.NVarChar, 255, "OutputFilePath", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@UDPRemoteHost", DbDataType.NVarChar, 50, "UDPRemoteHost", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@UDPRemotePort", DbDataType.Int, 4, "UDPRemotePort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@UDPLocalHost", DbDataType.NVarChar, 50, "UDPLocalHost", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@UDPLocalPort", DbDataType.Int, 4, "UDPLocalPort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@KONEPrimaryHost", DbDataType.NVarChar, 50, "KONEPrimaryHost", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@KONEPrimaryPort", DbDataType.Int, 4, "KONEPrimaryPort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@KONEBackupHost", DbDataType.NVarChar, 50, "KONEBackupHost", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@KONEBackupPort", DbDataType.Int, 4, "KONEBackupPort", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Updates match on the original ID and RowVersion. If the record changed in the
            ' database since it was loaded, no row matches.
            cm.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            Result.UpdateCommand = cm

            cm = Common.GetNewCommand(90)
            ' Deletes use the same ID and RowVersion check as updates, as plain SQL rather than a
            ' stored procedure.
            cm.CommandText = "DELETE FROM CommunicationServers WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            cm.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            cm.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            Result.DeleteCommand = cm

            Return Result
        End Function


        ''' <summary>
        ''' Updates the local underlying table in dataset with the values present in the system database
        ''' </summary>
        ''' <param name="KeepChanges">If this value is set to true, the local changes are kept in the tables. Otherwise changes are
        ''' marged over without any regards with the local values. In this case those local changes which have also been committed in the database
        ''' wont be marked as modified. This argument is ignored if any ID in modifiedID is present in database</param>
        ''' <param name="modifiedIDs">In some case, you may need to update only few values. A typical case is when records is modified and
        ''' it is not yet committed in the database, and you need to update the underlying table with latest values from database. A user may
        ''' wish to merge or overwrite the local value with incoming values using KeepChanges argument. If no value is supplied(i.e. Nothing),
        ''' all value are updated from database and if an empty list is supplied, no update is performed. If one or more ids are supplied, only
        ''' these one or more records are updated. </param>
        ''' <remarks></remarks>
        Public Shared Sub Populate(Optional ByVal KeepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            ' Nothing is loaded while the database is marked unreachable. The schema is retried
            ' here if it could not be read at startup.
            If DatabaseState.CanConnect = False Then Exit Sub
            If table.Columns.Count = 0 Then
                If FillSchema(table) = False Then Exit Sub
            End If

            ' Clone copies the schema and primary key without rows. Rows.Find below needs that
            ' key.
            Dim tmpDataTable As DataTable = ds.Tables(tableName).Clone
            ' Every call shares one select command and its connection, so opening, filling and
            ' closing must not overlap between threads.
            SyncLock theAdapter.SelectCommand
                Try
                    theAdapter.SelectCommand.Connection.Open() 'On a server with sql2k and dotnet 4.0 this line was throwing an exception:' q System.InvalidOperationException: The connection was not closed. The connection's current state is open.
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                ' The connection was opened explicitly, so Fill leaves it open. The Close below is
                ' required.
                Try
                    theAdapter.Fill(tmpDataTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'We should delete those rows which were deleted from database
            Dim currentDataRows = ds.Tables(tableName).AsEnumerable
            ' ToArray takes a snapshot, because removing rows while enumerating the live table
            ' would break the loop.
            For Each r In currentDataRows.ToArray
                ' A local row that no longer exists in the database is dropped, except one that
                ' was added locally and is not yet saved. The event fires before removal so
                ' handlers can still read the row.
                If r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Added AndAlso tmpDataTable.Rows.Find(r("ID")) Is Nothing Then
                    RaiseEvent CommunicationServerDeleted(r)
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(r)
                    End SyncLock
                End If
            Next

            'Now we have only those rows in dataset which are not modified.
            Dim maxRowVersion = Common.GetMaxRowVersion(currentDataRows)
            ' Only fetched rows with a RowVersion above the highest local one count as new or
            ' changed. maxRowVersion is read after the removals above, because currentDataRows is
            ' a lazy view of the live table.
            Dim modifiedItems As New List(Of DataRow)(From row In tmpDataTable.AsEnumerable Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)
            Dim unchangedItems As New List(Of DataRow) 'If the changes are marged witht the local dataset tables, a change might be detected

            ' A snapshot is needed because matched items are removed from modifiedItems inside the
            ' loop.
            For Each r In modifiedItems.ToArray
                Dim row = currentDataRows.FirstOrDefault(Function(x) Equals(x("ID", If(x.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), r("ID")))
                If row Is Nothing Then
                    ' The added row is the fetched copy, raised before it is merged into the
                    ' dataset.
                    RaiseEvent CommunicationServerAdded(r)
                Else
                    ' With KeepChanges, rows the user has not edited are merged with
                    ' preserveChanges False and take the database values outright. Only rows with
                    ' local edits keep their current values. Their original values, including
                    ' RowVersion, move to the database's, so the next update is checked against
                    ' the newest version.
                    If KeepChanges Then
                        If row.RowState = DataRowState.Unchanged Then
                            unchangedItems.Add(r)
                            modifiedItems.Remove(r)
                        End If
                    End If
                End If
            Next
            SyncLock ds.Tables(tableName)
                ' Both merges happen under one lock on the table, so readers never see the
                ' unchanged rows updated without the edited ones.
                If unchangedItems.Count > 0 Then ds.Merge(unchangedItems.ToArray, False, MissingSchemaAction.Ignore)
                If modifiedItems.Count > 0 Then ds.Merge(modifiedItems.ToArray, KeepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Gets an object representing a record in the underlaying table. This object is bound
        ''' to the row in the table, and it is updated when the values in the table changes. Similary
        ''' the values in the table are updated if corresponding property of returned object is changed.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCommunicationServer() As IEnumerable(Of Valvivio.CommunicationServer)

            Populate()
            ' If the schema was never read, an empty sequence is returned instead of touching the
            ' table.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.CommunicationServer)()
            ' The selection is lazy. Each enumeration builds new wrapper objects over the current
            ' rows.
            Return ds.Tables(tableName).AsEnumerable.Select(Function(r) New Valvivio.CommunicationServer(r))
        End Function
        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function
        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub
        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName)
        End Sub
        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub
        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub
        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function
        Public Shared Function Find(ByVal Name As String) As DataRow
            ' Searches only the rows already loaded, with an exact, case-sensitive match. Returns
            ' Nothing when no row has that name.
            Return ds.Tables(tableName).AsEnumerable.FirstOrDefault(Function(x) Equals(x("Name"), Name))
        End Function
        Public Delegate Sub CommunicationServerDeletedEventHandler(ByVal row As DataRow)
        Public Delegate Sub CommunicationServerAddedEventHandler(ByVal row As DataRow)


        ''' <summary>
        ''' Checks the database rather than the local table for another server with this name. The
        ''' given ID is excluded, so a server keeping its own name is not reported as a duplicate.
        ''' </summary>
        Public Shared Function CommsServerNameExists(Name As String, ID As Guid) As Boolean
            If DatabaseState.CanConnect Then
                Using dbConn As DbConnection = Common.GetNewConnection()
                    Using dbCmd As DbCommand = dbConn.CreateCommand
                        ' NOLOCK reads uncommitted rows, so a name being inserted by another
                        ' session also counts as taken.
                        dbCmd.CommandText = "SELECT Top 1 * FROM CommunicationServers WITH (NOLOCK) WHERE CommunicationServers.ID <> @ID AND CommunicationServers.Name = @Name "
                        dbCmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                        dbCmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, Name))
                        Try
                            dbConn.Open()
                        Catch sqlEx As Exception
                            ErrorManagement.LogError(sqlEx.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                            ' When the database cannot be reached, the name is reported as taken,
                            ' so an unchecked name is never accepted.
                            Return True
                        End Try
                        Using dr As DbDataReader = dbCmd.ExecuteReader()
                            Return dr.HasRows()
                        End Using
                    End Using
                End Using
            End If
            Return True
        End Function

        ''' <summary>
        ''' True when at least one non-deleted panel uses this server as its CommsLocation.
        ''' </summary>
        Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean
            ' When the database cannot be reached this returns False. Here False does not confirm
            ' that no panel uses the server.
            If DatabaseState.CanConnect = False Then Return False
            Using dbConn As DbConnection = Common.GetNewConnection()
                Using dbCmd As DbCommand = dbConn.CreateCommand
                    dbCmd.CommandText = "SELECT * FROM Panel WHERE CommsLocation = @ID AND Deleted = 0 "
                    dbCmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                    Try
                        dbConn.Open()
                    Catch sqlEx As Exception
                        ErrorManagement.LogError(sqlEx.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using dr As DbDataReader = dbCmd.ExecuteReader()
                        Return dr.HasRows()
                    End Using
                End Using
            End Using
        End Function
    End Class
End Namespace
