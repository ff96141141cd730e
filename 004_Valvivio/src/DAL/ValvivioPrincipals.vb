Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    ''' <summary>
    ''' Shared cache of ValvivioPrincipal rows (the users of the program). The class is not named
    ''' after the table: inside this namespace that name would hide the ValvivioPrincipal class the
    ''' DAL code casts the thread principal to.
    ''' </summary>
    Friend Class ValvivioPrincipals

#Region " Events "
        ''' <summary>
        ''' Raised by Populate after the merge, for every principal row that was not cached before,
        ''' except the owner's own.
        ''' </summary>
        Friend Shared Event NewPrincipalFound(ByVal row As DataRow)
        ''' <summary>
        ''' Raised by Populate for every cached principal that is no longer in the database (or is
        ''' marked deleted), before its row leaves the cache.
        ''' </summary>
        Friend Shared Event PrincipalDeletedFromDatabase(ByVal id As Guid)
#End Region

#Region " Fields "
        Private Const tableName As String = "ValvivioPrincipal"
        Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)
#End Region

#Region " Adapter "
        Private Shared Function CreateDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = GetNewDataAdapter()

            Dim selectCommand As DbCommand = GetNewCommand(90)
            selectCommand.CommandText = "SELECT * FROM ValvivioPrincipal WHERE Deleted = 0"
            selectCommand.Connection = GetNewConnectionNoSQLServerCheck()
            adapter.SelectCommand = selectCommand

            Dim insertCommand As DbCommand = GetNewCommand(90)
            insertCommand.CommandText = "InsertValvivioPrincipal"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            AddValueParameters(insertCommand)
            adapter.InsertCommand = insertCommand

            Dim updateCommand As DbCommand = GetNewCommand(90)
            updateCommand.CommandText = "UpdateValvivioPrincipal"
            updateCommand.CommandType = CommandType.StoredProcedure
            AddValueParameters(updateCommand)
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            ' Principals are never removed: a deletion sets Deleted, which goes through the update
            ' command, so the log keeps the name of every user that ever acted.
            Return adapter
        End Function

        Private Shared Sub AddValueParameters(ByVal command As DbCommand)
            command.Parameters.Add(CreateParameter("@Identity_Name", DbDataType.NVarChar, 50, "Identity_Name", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@GivenName", DbDataType.NVarChar, 50, "GivenName", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@Surname", DbDataType.NVarChar, 50, "Surname", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@IdentityType", DbDataType.Int, 4, "Identity_Type", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@IdentitySID", DbDataType.NVarChar, 255, "IdentitySID", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@Photo", DbDataType.Image, 0, "Photo", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        End Sub
#End Region

#Region " Populate "
        ''' <summary>
        ''' Reloads every principal that is not deleted. Cached rows missing from the result raise
        ''' PrincipalDeletedFromDatabase and leave the cache; rows new to the cache raise
        ''' NewPrincipalFound after the merge. True keeps local edits over database values.
        ''' </summary>
        Public Shared Sub Populate(ByVal ownerID As Guid, ByVal preserveChanges As Boolean)
            If Not DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            Dim freshTable As DataTable = table.Clone
            SyncLock theAdapter.SelectCommand
                If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
                Try
                    theAdapter.Fill(freshTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Added rows are unsaved principals; they are not in the database yet.
            For Each cached As DataRow In table.Select(String.Empty, String.Empty, DataViewRowState.OriginalRows)
                Dim id As Object = cached("ID", DataRowVersion.Original)
                If freshTable.Rows.Find(id) Is Nothing Then
                    RaiseEvent PrincipalDeletedFromDatabase(CType(id, Guid))
                    If cached.RowState <> DataRowState.Detached Then
                        SyncLock table
                            table.Rows.Remove(cached)
                        End SyncLock
                    End If
                End If
            Next

            Dim newIDs As New List(Of Object)
            For Each freshRow As DataRow In freshTable.Rows
                If table.Rows.Find(freshRow("ID")) Is Nothing AndAlso Not Object.Equals(freshRow("ID"), ownerID) Then newIDs.Add(freshRow("ID"))
            Next

            SyncLock table
                table.Merge(freshTable, preserveChanges)
            End SyncLock

            For Each id As Object In newIDs
                Dim row As DataRow = table.Rows.Find(id)
                If row IsNot Nothing Then RaiseEvent NewPrincipalFound(row)
            Next
        End Sub
#End Region

#Region " Queries "
        ''' <summary>
        ''' The cached rows of all principals, after a reload; deleted rows are left out.
        ''' </summary>
        Public Shared Function GetPrincipals(ByVal ownerID As Guid) As List(Of DataRow)
            Populate(ownerID, True)
            Return (From row As DataRow In table.Rows Where row.RowState <> DataRowState.Deleted).ToList
        End Function

        ''' <summary>
        ''' The active principal row of the given login name, read from the database into the
        ''' cache; Nothing when there is none or the database cannot be reached.
        ''' </summary>
        Public Shared Function GetPrincipalRow(ByVal identityName As String) As DataRow
            Return GetPrincipalRow("Identity_Name = @Value", CreateParameterWithValue("@Value", DbDataType.NVarChar, 50, identityName))
        End Function

        ''' <summary>
        ''' The active principal row of a Windows account, found by the account's security ID.
        ''' </summary>
        Public Shared Function GetPrincipalRowBySID(ByVal sid As String) As DataRow
            Return GetPrincipalRow("IdentitySID = @Value AND Identity_Type <> @ValvivioType",
                                   CreateParameterWithValue("@Value", DbDataType.NVarChar, 255, sid),
                                   CreateParameterWithValue("@ValvivioType", DbDataType.Int, 4, CInt(IdentityType.Valvivio)))
        End Function

        Private Shared Function GetPrincipalRow(ByVal condition As String, ByVal ParamArray parameters As DbParameter()) As DataRow
            If Not DatabaseState.CanConnect Then Return Nothing
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

            Dim found As DataTable = table.Clone
            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Using command As DbCommand = GetNewCommand("SELECT * FROM ValvivioPrincipal WHERE IsActive = 1 AND Deleted = 0 AND " & condition, connection, 90)
                    command.Parameters.AddRange(parameters)
                    Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                        If Not OpenConnection(connection) Then Return Nothing
                        adapter.Fill(found)
                    End Using
                End Using
            End Using
            If found.Rows.Count <> 1 Then Return Nothing

            SyncLock table
                table.Merge(found, True)
            End SyncLock
            Return table.Rows.Find(found.Rows(0)("ID"))
        End Function

        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

        ''' <summary>
        ''' The number of programs the named user is connected with, as last read.
        ''' </summary>
        Public Shared Function PrincipalSoftwareConnectionsCount(ByVal identityName As String) As Integer
            Dim row As DataRow = (From r As DataRow In table.Rows
                                  Where r.RowState <> DataRowState.Deleted AndAlso String.Equals(r.Field(Of String)("Identity_Name"), identityName, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
            If row Is Nothing Then Return 0
            Return SoftwareConnections.PrincipalSoftwareConnectionsCount(CType(row("ID"), Guid))
        End Function
#End Region

#Region " CRUD "
        ''' <summary>
        ''' A new active user of the plain User type, signing in with a Valvivio login, added to
        ''' the cache.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Dim row As DataRow = CreateRow(tableName)
            row("ID") = Guid.NewGuid
            row("Identity_Name") = String.Empty
            row("GivenName") = String.Empty
            row("Surname") = String.Empty
            row("Type") = UserType.User
            row("Identity_Type") = IdentityType.Valvivio
            row("IsActive") = True
            row("Deleted") = False
            table.Rows.Add(row)
            Return row
        End Function

        ''' <summary>
        ''' Writes the row in the caller's transaction.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            If row.RowState = DataRowState.Detached Then table.Rows.Add(row)
            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Marks the principal deleted; the next Save writes it.
        ''' </summary>
        Public Shared Sub Delete(ByVal row As DataRow)
            If row.RowState = DataRowState.Added Then
                DeleteRow(row)
            Else
                row("Deleted") = True
            End If
        End Sub

#End Region

    End Class
End Namespace
