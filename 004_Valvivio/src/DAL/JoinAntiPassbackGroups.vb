' Keeps an in-memory table of links between anti-passback records and groups and keeps it in step
' with the AntiPassbackGroups database table. A shared data adapter, built once when the class is
' first used, holds the select, insert, update and delete commands. Populate loads one
' anti-passback's links into a temporary table, reconciles them with the rows already in ds, and
' raises removed and added events for the differences. GetAntiPassbackGroups calls Populate before
' joining the links to a site's groups. Create, Add, Delete and RemoveRowFromMemory edit the
' in-memory rows, and Save pushes the given rows through the adapter inside the caller's
' transaction.
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports GenericToolBox

Imports EPLEXKnownObjects
Imports Valvivio.Telerik.Reporting

Namespace DAL

#Region "EK Table - AntiPassBackGroups"
    Friend Class JoinAntiPassbackGroups

        Protected Shared tableName As String = "AntiPassbackGroups"
        Protected Shared antiPassbackIDColumnName As String = "AntiPassback_ID"
        Protected Shared groupIDColumnName As String = "Group_ID"

        ''' <summary>
        ''' Only the select command is given a connection here; the insert, update and delete
        ''' commands get none at this point.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreateAntiPassbackGroupsDataAdapter()
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

        Friend Shared Event AntiPassbackGroupRemoved(antiPassbackID As Guid, id As Guid)
        Friend Shared Event AntiPassbackGroupAdded(antiPassbackID As Guid, groupID As Guid)

        Private Shared Function CreateAntiPassbackGroupsDataAdapter() As DbDataAdapter

            Dim adapter As DbDataAdapter = GetNewDataAdapter()
            Dim select_command As DbCommand = GetNewCommand(90)
            Dim insert_command As DbCommand = GetNewCommand(90)
            Dim update_command As DbCommand = GetNewCommand(90)
            Dim delete_command As DbCommand = GetNewCommand(90)
            Dim param As DbParameter

            ' The filter on one anti-passback ID means each Populate call reloads only that
            ' record's links, not the whole table.
            select_command.CommandText = "SELECT * FROM AntiPassbackGroups WHERE AntiPassback_ID = @AntiPassback_ID"
            select_command.Connection = GetNewConnection()

            param = CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input)
            select_command.Parameters.Add(param)

            adapter.SelectCommand = select_command

            insert_command.CommandText = "InsertAntiPassbackGroups"
            insert_command.CommandType = System.Data.CommandType.StoredProcedure

            param = CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input)
            insert_command.Parameters.Add(param)

            param = CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input)
            insert_command.Parameters.Add(param)

            adapter.InsertCommand = insert_command

            update_command.CommandText = "UpdateAntiPassbackGroups"
            update_command.CommandType = System.Data.CommandType.StoredProcedure

            param = CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input)
            update_command.Parameters.Add(param)

            param = CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input)
            update_command.Parameters.Add(param)

            ' These parameters bind to the Original row version, so the procedure can find the
            ' stored row by its old key even after the key columns have been edited.
            param = CreateParameter("@Original_AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Original, False, ParameterDirection.Input)
            update_command.Parameters.Add(param)

            param = CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input)
            update_command.Parameters.Add(param)

            adapter.UpdateCommand = update_command

            ' Both keys come from the Original version because a Deleted row no longer has a
            ' Current version to read.
            delete_command.CommandText = "DELETE FROM AntiPassbackGroups WHERE AntiPassback_ID = @Original_AntiPassback_ID AND Group_ID = @Original_Group_ID"

            param = CreateParameter("@Original_AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Original, False, ParameterDirection.Input)
            delete_command.Parameters.Add(param)

            param = CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input)
            delete_command.Parameters.Add(param)

            adapter.DeleteCommand = delete_command

            Return adapter

        End Function

        ''' <summary>
        ''' keepChanges and wasModified only matter together: they decide whether an unchanged local
        ''' link that is missing from the database is dropped or kept for re-insertion.
        ''' </summary>
        Public Shared Sub Populate(antiPassbackID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)

            ' When the database is flagged unreachable, the method returns without changing the
            ' memory table or raising any event.
            If Not DatabaseState.CanConnect Then Exit Sub

            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            ' Clone copies the schema and primary key, so the Rows.Find calls on temp below can
            ' match on the two ID columns.
            Dim temp As DataTable = ds.Tables(tableName).Clone

            ' Locking the shared select command stops two callers from overwriting each other's
            ' parameter value or sharing the connection during a fill.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@AntiPassback_ID").Value = antiPassbackID

                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    ' Clearing the flag makes later Populate calls exit at the first check instead
                    ' of trying to connect again.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    theAdapter.Fill(temp)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            Dim memoryAntiPassbackGroups As New List(Of DataRow)(ds.Tables(tableName).Select(String.Format("AntiPassback_ID = '{0}' ", antiPassbackID), vbNullString, DataViewRowState.OriginalRows))
            ' OriginalRows already includes deleted rows, so a deleted link can be listed twice;
            ' after its first removal it is Detached, and the check below skips the second entry.
            memoryAntiPassbackGroups.AddRange(ds.Tables(tableName).Select(String.Format("AntiPassback_ID = '{0}' ", antiPassbackID), vbNullString, DataViewRowState.Deleted))

            For Each memory_link As DataRow In memoryAntiPassbackGroups
                If Not memory_link.RowState = DataRowState.Detached Then
                    ' Deleted and Modified rows are compared by their Original key, which is what
                    ' the database held when the row was loaded.
                    Dim version As DataRowVersion = If(memory_link.RowState = DataRowState.Deleted Or memory_link.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                    Dim temp_link As DataRow = temp.Rows.Find(New Object() {memory_link("AntiPassback_ID", version), memory_link("Group_ID", version)})
                    ' A link held in memory but absent from the fresh database result has been
                    ' removed by another writer.
                    If temp_link Is Nothing And Not memory_link.RowState = DataRowState.Added Then

                        ' For example, with keepChanges and wasModified both True, an Unchanged
                        ' link that another writer deleted is marked Added, so the next Save
                        ' inserts it again instead of losing it.
                        If keepChanges And wasModified And memory_link.RowState = DataRowState.Unchanged Then
                            Dim mod_row As DataRow = ds.Tables(tableName).Rows.Find(New Object() {memory_link("AntiPassback_ID", version), memory_link("Group_ID", version)})
                            If Not mod_row Is Nothing Then
                                mod_row.SetAdded()
                            End If
                        Else
                            ' The group ID is read before the row is removed, because a detached
                            ' row can no longer supply its values.
                            RaiseEvent AntiPassbackGroupRemoved(antiPassbackID, memory_link(groupIDColumnName, version))
                            SyncLock ds.Tables(tableName)
                                ds.Tables(tableName).Rows.Remove(memory_link)
                            End SyncLock
                        End If
                    End If
                End If
            Next

            'messy code to raise event for each new row added after merging changes in temp with memory tables
            Dim newLinks As New List(Of Guid)
            ' A database row that matches no memory row by original key is new; these are gathered
            ' before the merge, because afterwards every row would already exist in memory.
            For Each temp_link In temp.Rows
                Dim linkGroupID As Object = temp_link("Group_ID")
                Dim mem_link As DataRow = memoryAntiPassbackGroups.FirstOrDefault(Function(x)
                                                                                      Dim linkVersion As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                                                                                      Return Not x.RowState = DataRowState.Detached AndAlso (Equals(x("AntiPassback_ID", linkVersion), antiPassbackID) And Equals(x("Group_ID", linkVersion), linkGroupID))
                                                                                  End Function)
                If mem_link Is Nothing Then newLinks.Add(linkGroupID)
            Next

            SyncLock ds.Tables(tableName)
                ' With preserveChanges False, incoming values overwrite pending local edits on
                ' rows whose key matches, and extra columns are ignored.
                ds.Tables(tableName).Merge(temp, False, MissingSchemaAction.Ignore)
            End SyncLock

            ' The added events fire only after the merge, so handlers find the new rows already in
            ' the table.
            For Each groupID As Guid In newLinks
                RaiseEvent AntiPassbackGroupAdded(antiPassbackID, groupID)
            Next

        End Sub

        Public Shared Function GetAntiPassbackGroups(antiPassbackID As Guid, site As Valvivio.Site) As IEnumerable(Of Valvivio.Group)
            Populate(antiPassbackID)
            ' The Original version is used where present, so modified rows match on their stored
            ' anti-passback ID. The query is deferred and runs when the caller enumerates it.
            Dim links = From row As DataRow In ds.Tables(tableName).Rows Where CType(row(antiPassbackIDColumnName, If(row.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Current)), Guid) = antiPassbackID
            Dim groups = From group In site.Groups Join link In links On group.ID Equals link(groupIDColumnName) Select group
            Return groups
        End Function

        ''' <summary>
        ''' Returns the existing row when the key pair is already present, so the primary key is
        ''' never duplicated.
        ''' </summary>
        Public Shared Function Create(apID As Guid, grpID As Guid) As DataRow
            Dim row As DataRow = Find(apID, grpID)

            If row Is Nothing Then
                row = ds.Tables(tableName).NewRow
                row(antiPassbackIDColumnName) = apID
                row(groupIDColumnName) = grpID
                table.Rows.Add(row)
            End If

            Return row
        End Function

        Public Shared Function Find(antiPassbackID As Guid, groupID As Guid) As DataRow
            Return ds.Tables(tableName).Rows.Find(New Object() {antiPassbackID, groupID})
        End Function

        ''' <summary>
        ''' Only brand-new detached rows, those without an Original version, are attached before
        ''' saving; a row that was loaded and then removed stays detached.
        ''' </summary>
        Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
            For Each row As DataRow In rows
                If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
            Next
            Common.Save(rows, theAdapter, transaction)
        End Sub
        ''' <summary>
        ''' Deletes every stored link for the anti-passback within the caller's transaction and
        ''' leaves the memory table untouched. It is skipped silently when the database is flagged
        ''' unreachable.
        ''' </summary>
        Public Shared Sub ClearOldRangeFromDatabase(antiPassbackID As Guid, transaction As DbTransaction)

            If DatabaseState.CanConnect Then
                Dim command As DbCommand = transaction.Connection.CreateCommand

                command.CommandText = ("Delete From AntiPassbackGroups WHERE [AntiPassback_ID] = @AntiPassback_ID ")

                Dim param As DbParameter = Common.CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input)
                command.Parameters.Add(param)
                command.Parameters.Item("@AntiPassback_ID").Value = antiPassbackID
                command.Transaction = transaction
                command.ExecuteNonQuery()
            End If
        End Sub

        Public Shared Sub Delete(row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Does nothing for a row that is already attached or whose key pair is already in the
        ''' table, so calling it twice adds the row once.
        ''' </summary>
        Public Shared Sub Add(row As DataRow)
            Dim detached As Boolean = row.RowState = DataRowState.Detached
            Dim removed As Boolean = Not ds.Tables(tableName).Rows.Contains(New Object() {row(antiPassbackIDColumnName), row(groupIDColumnName)})
            If detached AndAlso removed Then ds.Tables(tableName).Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Rows.Remove detaches the row without marking it Deleted, so later saves send no delete
        ''' for it to the database.
        ''' </summary>
        Public Shared Sub RemoveRowFromMemory(antiPassbackID As Guid, groupID As Guid)
            Dim row As DataRow = Find(antiPassbackID, groupID)
            If Not row Is Nothing Then
                ds.Tables(tableName).Rows.Remove(row)
            End If
        End Sub

    End Class
#End Region

End Namespace
