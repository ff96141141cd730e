Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared cache and adapter for the images of people, users, sites and devices. The images of a
''' detached person live in a DataSet of his own, passed as workingDataSet or as the table.
''' </summary>
Friend Class ValvivioImage
    Private Shared tableName As String = "ValvivioImage"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateValvivioImageDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

#Region "Data Adapter Creation"
    Private Shared Function CreateValvivioImageDataAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        'Select Command: the images linked to one object.
        selectCommand.CommandText = "SELECT VI.* FROM ValvivioImage VI JOIN ImageLookup IL ON IL.ValvivioImage_ID = VI.ID WHERE IL.ObjectID = @ObjectID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@ObjectID", DbDataType.UniqueIdentifier, 16, "", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.SelectCommand = selectCommand

        'Insert Command
        insertCommand.CommandText = "InsertValvivioImage"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Contents", DbDataType.Image, -1, "Contents", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Extension", DbDataType.Int, 4, "Extension", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        'Update Command
        updateCommand.CommandText = "UpdateValvivioImage"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Contents", DbDataType.Image, -1, "Contents", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Extension", DbDataType.Int, 4, "Extension", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        'Delete Command: the image's links go with it.
        deleteCommand.CommandText = "DELETE FROM ValvivioImage WHERE ID = @Original_ID; DELETE FROM ImageLookup WHERE ValvivioImage_ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function
#End Region

#Region "Populate"
    ''' <summary>
    ''' Reloads the images linked to the object into the shared table, or into the ValvivioImage
    ''' table of workingDataSet (given its schema first). Local changes stay with keepChanges.
    ''' </summary>
    Public Shared Sub Populate(ByVal objectID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal workingDataSet As DataSet = Nothing)
        If Not DatabaseState.CanConnect Then Return
        Dim workingTable As DataTable = If(workingDataSet Is Nothing, table, workingDataSet.Tables(tableName))
        If workingTable Is Nothing Then workingTable = workingDataSet.Tables.Add(tableName)
        If workingTable.Columns.Count = 0 AndAlso Not FillSchema(workingTable, tableName) Then Return

        Dim newTable As DataTable = workingTable.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ObjectID").Value = objectID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return
            Try
                theAdapter.Fill(newTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        SyncLock workingTable
            workingTable.Merge(newTable, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub
#End Region

#Region "Data Methods"
    ''' <summary>
    ''' A new detached row of the table (the shared one when Nothing).
    ''' </summary>
    Public Shared Function Create(ByVal workingTable As DataTable) As DataRow
        If workingTable Is Nothing Then Return CreateRow(tableName)
        If workingTable.Columns.Count = 0 Then FillSchema(workingTable, tableName)
        Dim row As DataRow = workingTable.NewRow
        row("ID") = Guid.NewGuid
        Return row
    End Function

    ''' <summary>
    ''' The image's row in the table (the shared one when Nothing); Nothing when absent.
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid, ByVal workingTable As DataTable) As DataRow
        If workingTable Is Nothing Then workingTable = table
        If workingTable.PrimaryKey.Length = 0 Then Return Nothing
        Return workingTable.Rows.Find(id)
    End Function

    ''' <summary>
    ''' After links of the object were dropped from the ImageLookup table beside it, the unchanged
    ''' image rows that no link names any more leave the table.
    ''' </summary>
    Public Shared Sub Remove(ByVal objectID As Guid, ByVal workingTable As DataTable)
        If workingTable Is Nothing Then workingTable = table
        Dim lookups As DataTable = If(workingTable.DataSet Is Nothing, Nothing, workingTable.DataSet.Tables("ImageLookup"))
        If lookups Is Nothing Then Return

        Dim linked As New HashSet(Of Guid)(From link As DataRow In lookups.Rows
                                           Select CType(link("ValvivioImage_ID", If(link.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)), Guid))
        SyncLock workingTable
            For Each row As DataRow In workingTable.Rows.Cast(Of DataRow).ToArray
                If row.RowState = DataRowState.Unchanged AndAlso Not linked.Contains(CType(row("ID"), Guid)) Then workingTable.Rows.Remove(row)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Marks the row to be inserted again by the next save (its link was lost in the database
    ''' while it had local changes); the local values stay.
    ''' </summary>
    Public Shared Sub SetRowToAdded(ByVal row As DataRow)
        If row Is Nothing Then Return
        Select Case row.RowState
            Case DataRowState.Unchanged
                row.SetAdded()
            Case DataRowState.Modified
                Dim values() As Object = row.ItemArray
                row.RejectChanges()
                row.SetAdded()
                For index As Integer = 0 To values.Length - 1
                    If Not row.Table.Columns(index).ReadOnly Then row(index) = values(index)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Writes the row; a new row joins its table first.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction, ByVal workingTable As DataTable)
        If row.RowState = DataRowState.Detached Then
            If workingTable Is Nothing Then
                AddRow(row, tableName)
            Else
                SyncLock workingTable
                    workingTable.Rows.Add(row)
                End SyncLock
            End If
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub
#End Region
End Class
End Namespace
