' Keeps each principal's cached roles in the shared dataset in step with the database and raises
' an event for each role that appears or disappears on reload. Populate reads one principal's
' roles into an empty copy of the table under a lock on the shared select command. It compares
' that copy with the cache, removes and reports vanished roles, reports new ones, then merges.
' GetRoles reloads before it reads. NewRole builds detached rows that Save attaches and writes
' through the shared adapter within a caller's transaction. RemovePrincipalRolesFromTable drops
' cached rows without touching the database.
Imports System.Data.Common

Namespace DAL
Friend Class ValvivioPrincipalRoles

#Region " Events "

    ''' <summary>
    ''' Both events are raised from Populate with the table lock held; the added event passes a row
    ''' of the freshly read copy, not a cached row.
    ''' </summary>
    Friend Shared Event NewRoleAddedToPrincipal(ByVal row As DataRow)
    Friend Shared Event RoleRemovedFromPrincipal(ByVal row As DataRow)

#End Region
#Region " Adapters "

    Private Shared daPrincipalRoles As DbDataAdapter = CreatePrincipalRolesDataAdapter()

#End Region
#Region " Tables "

    Private Const tableName As String = "ValvivioPrincipalRoles"

    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

#End Region
#Region " Adapters initialization "

    Private Shared Function CreatePrincipalRolesDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' SELECT
        selectCommand.CommandText = "SELECT * FROM ValvivioPrincipalRoles WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
        selectCommand.Connection = GetNewConnectionNoSQLServerCheck()
        selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand

        ' INSERT
        insertCommand.CommandText = "InsertValvivioPrincipalRoles"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Role", Enums.DbDataType.NVarChar, 50, "Role", DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = insertCommand

        ' DELETE
        deleteCommand.CommandText = "DELETE FROM ValvivioPrincipalRoles WHERE ValvivioPrincipal_ID = @Original_ValvivioPrincipal_ID AND Role = @Original_Role"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_Role", Enums.DbDataType.NVarChar, 50, "Role", DataRowVersion.Original, True, ParameterDirection.Input))
        da.DeleteCommand = deleteCommand

        Return da
    End Function

#End Region
#Region " Populate "

    Friend Shared Sub Populate(ByVal principalID As Guid, ByVal preserveChanges As Boolean)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone copies the schema, including the primary key that the Find calls below need, but
        ' no rows.
        Dim rolesOnDB As DataTable = ds.Tables(tableName).Clone()

        Dim ex As Exception
        SyncLock daPrincipalRoles.SelectCommand
            daPrincipalRoles.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID
            Try
                daPrincipalRoles.SelectCommand.Connection.Open()
            Catch ex
                ErrorManagement.LogError(ex.ToString)
                ' Marking the database unreachable makes later Populate calls here and in
                ' ValvivioPrincipalPreferences return at once.
                DatabaseState.CanConnect = False
                Return
            End Try
            Try
                ' Fill has no Catch, so a failure here propagates to the caller once Finally has
                ' closed the connection.
                daPrincipalRoles.Fill(rolesOnDB)
            Finally
                daPrincipalRoles.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        Dim row As DataRow
        Dim i As Integer
        SyncLock ds.Tables(tableName)
        ' Select returns current rows only, so rows already marked Deleted are neither compared
        ' nor removed.
        Dim lookinRows As DataRow() = ds.Tables(tableName).Select(String.Format("ValvivioPrincipal_ID = '{0}'", principalID))
        For i = 0 To lookinRows.Length - 1
            row = lookinRows(i)

            ' Example: with cached roles Admin and User and database roles User and Audit, Admin
            ' is reported and removed here, Audit is reported in the next loop, and Merge adds it.
            If rolesOnDB.Rows.Find(New Object() {row("ValvivioPrincipal_ID"), row("Role")}) Is Nothing Then
                RaiseEvent RoleRemovedFromPrincipal(row)

                SyncLock ds.Tables(tableName)
                    ' Remove detaches the row instead of marking it Deleted, so no DELETE for it
                    ' reaches the adapter later.
                    ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        ' loop the result set
        For Each row In rolesOnDB.Rows
            ' find rows that aren't in the table, 
            ' raise an Event for each new row
            If ds.Tables(tableName).Rows.Find(New Object() {row("ValvivioPrincipal_ID"), row("Role")}) Is Nothing Then
                RaiseEvent NewRoleAddedToPrincipal(row)
            End If
        Next

            ' Merge matches rows by primary key; with preserveChanges False, database values
            ' replace local current values, and with True, local edits are kept.
            ds.Tables(tableName).Merge(rolesOnDB, preserveChanges)
        End SyncLock


    End Sub

#End Region

    ''' <summary>
    ''' The roles are read from the table when returned, not when enumerated.
    ''' </summary>
    Public Shared Function GetRoles(ByVal principalID As Guid) As IEnumerable(Of String)
        Populate(principalID, False)

        SyncLock ds.Tables(tableName)
            ' Deleted rows are filtered out first because reading a column of a Deleted row
            ' throws.
            Return ds.Tables(tableName).AsEnumerable.Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso CType(row("ValvivioPrincipal_ID"), Guid) = principalID).Select(Function(row) CStr(row("Role"))).ToList()
        End SyncLock
    End Function

    Public Shared Function NewRole(ByVal principalID As Guid, ByVal role As String) As DataRow
        ' The row is only built with the table's schema; it stays Detached until Save adds it.
        Dim row As DataRow = ds.Tables(tableName).NewRow()

        row("ValvivioPrincipal_ID") = principalID
        row("Role") = role

        Return row
    End Function

    Public Shared Sub Save(ByVal rows As ICollection(Of DataRow), ByVal transaction As DbTransaction)
        For Each row As DataRow In rows
            ' A Detached row with no Original version is one built by NewRole and never added to a
            ' table.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ' The key check avoids a constraint error on Add when the principal already has
                ' this role; such a duplicate stays Detached.
                If ds.Tables(tableName).Rows.Find(New Object() {row("ValvivioPrincipal_ID"), row("Role")}) Is Nothing Then
                    ds.Tables(tableName).Rows.Add(row)
                End If
            End If
        Next

        Common.Save(rows.ToArray, daPrincipalRoles, transaction)
    End Sub

    Public Shared Sub RemovePrincipalRolesFromTable(ByVal principalID As Guid)
        ' Cached roles are dropped only when the principal has no software connections left.
        If SoftwareConnections.PrincipalSoftwareConnectionsCount(principalID) = 0 Then

            ' The matches are copied into a list first because removing rows while enumerating
            ' Rows would break the enumeration; Remove detaches them, so the database is not
            ' changed.
            Dim rows As List(Of DataRow) = New List(Of DataRow)(table.Rows.Cast(Of DataRow).Where(Function(row As DataRow) row.RowState <> DataRowState.Deleted AndAlso CType(row("ValvivioPrincipal_ID"), Guid) = principalID).Select(Function(row As DataRow) row))

            For Each row As DataRow In rows
                table.Rows.Remove(row)
            Next

        End If
    End Sub

End Class
End Namespace
