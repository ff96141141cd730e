' Keeps door-to-group links from the EPlexPresent3Groups database table in step with the rows held
' in the shared dataset. One shared adapter carries the select, insert, update and delete
' commands. Populate reloads one door's links, reconciles them with local pending rows, and raises
' the added and removed events for links that appeared or vanished. GetPresent3Groups calls
' Populate before joining the rows to a site's groups. Create, Add and the removal helpers only
' change rows in memory, and Save writes them through Common.Save inside a caller-supplied
' transaction.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinEPlexPresent3Groups

#Region " Class attributes "  'data table related objects
    Protected Shared tableName As String = "EPlexPresent3Groups"
    Private Shared table As DataTable
    Protected Shared doorIDColumnName As String = "Door_ID"
    Protected Shared groupIDColumnName As String = "Group_ID"
    ''' <summary>
    ''' Built once when the type initialises. Its SelectCommand is also the lock object in Populate,
    ''' so callers that refresh at the same time take turns using its parameter and connection.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateEPlexPresent3GroupsDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub
#End Region


#Region " Events "

    Friend Shared Event EPlexPresent3GroupRemoved(door_id As Guid, group_id As Guid)
    Friend Shared Event EPlexPresent3GroupAdded(door_id As Guid, group_id As Guid)


#End Region


#Region " Fill methods / factory target "

    ''' <summary>
    ''' Only the select command gets a connection in this method. The insert and update commands
    ''' call stored procedures, and the delete command is plain SQL.
    ''' </summary>
    Private Shared Function CreateEPlexPresent3GroupsDataAdapter() As DbDataAdapter
        Dim result As DbDataAdapter = GetNewDataAdapter()
        Dim newSelectCommand As DbCommand
        Dim newInsertCommand As DbCommand
        Dim newUpdateCommand As DbCommand
        Dim newDeleteCommand As DbCommand
        newSelectCommand = GetNewCommand(90)
        newInsertCommand = GetNewCommand(90)
        newUpdateCommand = GetNewCommand(90)
        newDeleteCommand = GetNewCommand(90)

        'GET command
        newSelectCommand.CommandText = "SELECT * FROM EPlexPresent3Groups WHERE Door_ID = @Door_ID"
        newSelectCommand.Connection = GetNewConnection()
        newSelectCommand.Parameters.Add(CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID"))

        'ADD GROUP command    
        newInsertCommand.CommandText = "InsertEPlexPresent3Groups"
        newInsertCommand.CommandType = CommandType.StoredProcedure
        newInsertCommand.Parameters.Add(CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID"))
        newInsertCommand.Parameters.Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID"))

        'UPDATE command
        newUpdateCommand.CommandText = "UpdateEPlexPresent3Groups"
        newUpdateCommand.CommandType = CommandType.StoredProcedure
        newUpdateCommand.Parameters.Add(CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID"))
        newUpdateCommand.Parameters.Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID"))
        ' The Original_ parameters read the row's stored key values, so an update still targets
        ' the database record even after Door_ID or Group_ID has been changed in memory.
        newUpdateCommand.Parameters.Add(CreateParameter("@Original_Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", System.Data.DataRowVersion.Original))
        newUpdateCommand.Parameters.Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", System.Data.DataRowVersion.Original))

        'DELETE command declare
        newDeleteCommand.CommandText = "DELETE FROM EPlexPresent3Groups WHERE Door_ID = @Original_Door_ID AND Group_ID = @Original_Group_ID"
        newDeleteCommand.Parameters.Add(CreateParameter("@Original_Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", System.Data.DataRowVersion.Original))
        newDeleteCommand.Parameters.Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", System.Data.DataRowVersion.Original))

        'assign all sqlcommands to created data adapter 
        result.SelectCommand = newSelectCommand
        result.InsertCommand = newInsertCommand
        result.DeleteCommand = newDeleteCommand
        result.UpdateCommand = newUpdateCommand

        Return result
    End Function

#End Region


#Region " Special fill method "

    ''' <summary>
    ''' keepChanges and wasModified matter only together. When both are true, an unchanged local
    ''' link that the database no longer holds is marked Added again instead of being dropped.
    ''' </summary>
    Public Shared Sub Populate(ByVal door_ID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        ' Returns without touching local rows when the database is marked unreachable.
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 Then If Not FillSchema(table) Then Exit Sub
        Dim groupsToAdd As List(Of Guid)
        ' Clone copies the schema, including its key, but no rows, so the database result can be
        ' searched with Rows.Find below.
        Dim freshTable As DataTable = ds.Tables(tableName).Clone()
        Dim groupsToRemove As List(Of DataRow)
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Door_ID").Value = door_ID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                ' A failed open marks the database unreachable, so later Populate calls return at
                ' once.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(freshTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        ' OriginalRows covers unchanged, modified and deleted rows, and the second select adds
        ' deleted rows again. Locally added rows are therefore never removed by this pass.
        groupsToRemove = New List(Of DataRow)(ds.Tables(tableName).Select(String.Format("Door_ID = '{0}' ", door_ID), Nothing, DataViewRowState.OriginalRows))
        groupsToRemove.AddRange(ds.Tables(tableName).Select(String.Format("Door_ID = '{0}' ", door_ID), Nothing, DataViewRowState.Deleted))
        For Each row As DataRow In groupsToRemove
            ' A row collected twice is already Detached after its first removal, and this check
            ' skips it.
            If row.RowState <> DataRowState.Detached Then
                ' A deleted row has no current version to read, and a modified row must be matched
                ' by the key the database knows.
                Dim version = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                Dim tableRow = freshTable.Rows.Find(New Object() {row("Door_ID", version), row("Group_ID", version)})
                If tableRow Is Nothing And row.RowState <> DataRowState.Added Then
                    If keepChanges And wasModified And row.RowState = DataRowState.Unchanged Then  'restore membership which was changed or deleted
                        Dim restoreRow = ds.Tables(tableName).Rows.Find(New Object() {row("Door_ID", version), row("Group_ID", version)})
                        ' SetAdded makes the next save insert this link again.
                        If restoreRow IsNot Nothing Then restoreRow.SetAdded()
                    Else  'remove groups that have no corresponding db record
                        ' The event is raised before the removal, while the row's values can still
                        ' be read.
                        RaiseEvent EPlexPresent3GroupRemoved(door_ID, CType(row(groupIDColumnName, version), Guid))
                        ' Rows.Remove detaches the row without marking it deleted, so no delete is
                        ' sent to the database for it.
                        SyncLock ds.Tables(tableName) : ds.Tables(tableName).Rows.Remove(row) : End SyncLock
                    End If
                End If
            End If
        Next
        ' Holds database links that had no matching local row before the merge. Example: local
        ' unchanged rows for groups A and B, and the database returns B and C. A is removed with
        ' an event, C is added with an event, and B raises nothing.
        groupsToAdd = New List(Of Guid)
        For Each row In freshTable.Rows
            Dim groupID = row("Group_ID")
            ' Only rows collected above count as matches, and removed (Detached) rows are skipped.
            ' A link just dropped and also returned by the database would therefore be reported as
            ' added.
            Dim linkRow = groupsToRemove.FirstOrDefault(Function(x)
                                                            Dim version As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                                                            If x.RowState <> DataRowState.Detached AndAlso
                                                               (Object.Equals(x("Door_ID", version), door_ID) And
                                                                Object.Equals(x("Group_ID", version), groupID)) Then
                                                                Return True
                                                            Else
                                                                Return False
                                                            End If
                                                        End Function)
            If linkRow Is Nothing Then groupsToAdd.Add(CType(groupID, Guid))
        Next
        ' With preserveChanges False, the database values replace the current values of local rows
        ' that have the same key. Columns missing from the local table are ignored.
        SyncLock ds.Tables(tableName) : ds.Tables(tableName).Merge(freshTable, False, MissingSchemaAction.Ignore) : End SyncLock
        ' Added events are raised after the merge, so handlers already find the new rows in the
        ' table.
        For Each group_id In groupsToAdd
            RaiseEvent EPlexPresent3GroupAdded(door_ID, group_id)
        Next
    End Sub

#End Region


#Region "Retrievals and Finds"

    ''' <summary>
    ''' Populate runs at call time, but both queries are deferred and are evaluated only when the
    ''' result is enumerated. Groups that are not in site.Groups are left out, and the order follows
    ''' site.Groups.
    ''' </summary>
    Public Shared Function GetPresent3Groups(ByVal door_ID As Guid, ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.Group)
        Dim presentGroups As IEnumerable(Of DataRow)
        Dim presentGroups_id As IEnumerable(Of Valvivio.Group)
        Populate(door_ID)
        presentGroups = From row As DataRow In ds.Tables(tableName).Rows
                    Where CType(row(doorIDColumnName, If(row.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Default)), Guid) = door_ID
        presentGroups_id = From grp In site.Groups
                       Join linkRow In presentGroups On grp.ID Equals linkRow(groupIDColumnName) Select grp
        Return presentGroups_id
    End Function

    ''' <summary>
    ''' Returns the existing row for the pair when there is one, so calling this twice does not
    ''' create a duplicate key.
    ''' </summary>
    Public Shared Function Create(ByVal door_id As Guid, ByVal grpID As Guid) As DataRow
        Dim newRow As DataRow = Find(door_id, grpID)
        If newRow Is Nothing Then
            newRow = ds.Tables(tableName).NewRow
            newRow(doorIDColumnName) = door_id
            newRow(groupIDColumnName) = grpID
            table.Rows.Add(newRow)
        End If
        Return newRow
    End Function

    Public Shared Function Find(ByVal door_id As Guid, ByVal groupID As Guid) As DataRow
        ' Returns Nothing when no row has this door and group pair.
        Return ds.Tables(tableName).Rows.Find( _
            New Object() {door_id, groupID})
    End Function
#End Region


#Region " Save / delete / add "
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Dim row As DataRow
        For Each row In rows
            ' A Detached row with no original version was never attached, so it is added here and
            ' saved as an insert. A Detached row that does have an original version is left out of
            ' the table.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Deletes every link for the door in the database within the transaction and leaves in-memory
    ''' rows unchanged. It does nothing when the database is marked unreachable, and it needs a
    ''' transaction that has a connection.
    ''' </summary>
    Public Shared Sub ClearOldRangeFromDatabase(ByVal door_ID As Guid, ByVal transaction As DbTransaction)
        If DatabaseState.CanConnect Then
            Dim deletelocationCommand As DbCommand
            deletelocationCommand = transaction.Connection.CreateCommand
            deletelocationCommand.CommandText = "Delete From EPlexPresent3Groups WHERE Door_ID = @Door_ID "
            deletelocationCommand.Parameters.Add(CreateParameterWithValue("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", door_ID))
            deletelocationCommand.Transaction = transaction
            deletelocationCommand.ExecuteNonQuery()
        End If
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        Dim isNewlyAdded As Boolean = row.RowState = DataRowState.Detached
        Dim rowIsInTable As Boolean = ds.Tables(tableName).Rows.Contains( _
            New Object() {row(doorIDColumnName), row(groupIDColumnName)})

        ' Attaches only rows not yet in any table whose key is absent, which avoids a
        ' duplicate-key error. Rows that are already attached are ignored.
        If isNewlyAdded And Not rowIsInTable Then ds.Tables(tableName).Rows.Add(row)
    End Sub

    Public Shared Sub RemoveRowFromMemory(ByVal door_ID As Guid, ByVal groupID As Guid)
        Dim row As DataRow
        row = Find(door_ID, groupID)
        ' Removes the row from memory only. Because it is not marked deleted, the next save does
        ' not delete it from the database.
        If row IsNot Nothing Then ds.Tables(tableName).Rows.Remove(row)
    End Sub
#End Region

End Class
End Namespace
