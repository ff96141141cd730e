Imports System.Runtime.CompilerServices
Imports Valvivio.Enums
Imports Valvivio.Engine
Imports System.Data.Common
Imports System.Text
Imports Valvivio.DAL.Common
Imports System.Threading

Namespace DAL
''' <summary>
''' Shared data access for the floors of elevator banks; all callers share one adapter and work on
''' the Floor table of the shared dataset.
''' </summary>
Friend Class Floor

#Region "Private Variable"

    Private Const tableName As String = "Floor"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter

#End Region

#Region "Events"

    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal bankID As Guid, ByVal e As EventArgs)
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal bankID As Guid, ByVal e As EventArgs)

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Runs once, before the first use of any shared member, so the adapter and its commands exist
    ''' before Populate, Delete or Save use them.
    ''' </summary>
    Shared Sub New()

        theAdapter = CreateDataAdapter()
        table = CreateTableAndFillSchema(tableName)

    End Sub

#End Region

#Region "Create"
    ''' <summary>
    ''' Creates and initializes a DbDataAdapter
    ''' </summary>
    ''' <returns>DbDataAdapter</returns>
    ''' <remarks>Floor is primary, BankFloors needed only for filtering</remarks>
    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        ' select
        Dim selectDbCommand As DbCommand = GetNewCommand(90)
        ' Only floors linked to the requested bank through BankFloors and not flagged Deleted are
        ' loaded; soft-deleted floors never come back from this query.
        selectDbCommand.CommandText = "SELECT [Floor].* FROM   [Floor] " & _
                                      "       INNER JOIN BankFloors ON [Floor].ID = BankFloors.Floor_ID " & _
                                      "WHERE  BankFloors.Bank_ID = @Bank_ID " & _
                                      "AND [Floor].Deleted = 0 " &
                                      "ORDER BY [Floor].Number"
        selectDbCommand.Connection = GetNewConnection()
        ' The bank ID is not a Floor column, so Populate sets this value directly before each
        ' fill.
        selectDbCommand.Parameters.Add(CreateParameter("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectDbCommand


        ' Insert command
        Dim insertDbCommand As DbCommand = GetNewCommand(90)
        insertDbCommand.CommandText = "InsertFloor"
        insertDbCommand.CommandType = CommandType.StoredProcedure

        ' Parameters
        insertDbCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@PhysicalFloorNumber", DbDataType.Int, 4, "PhysicalFloorNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@DestinationFrontOnMode", DbDataType.Bit, 1, "DestinationFrontOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@DestinationRearOnMode", DbDataType.Bit, 1, "DestinationRearOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@DestinationFrontOffMode", DbDataType.Bit, 1, "DestinationFrontOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@DestinationRearOffMode", DbDataType.Bit, 1, "DestinationRearOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertDbCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

        adapter.InsertCommand = insertDbCommand

        ' Update Command
        Dim updateDbCommand As DbCommand = GetNewCommand(90)
        updateDbCommand.CommandText = "UpdateFloor"
        updateDbCommand.CommandType = CommandType.StoredProcedure

        'parameters
        updateDbCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@PhysicalFloorNumber", DbDataType.Int, 4, "PhysicalFloorNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@DestinationFrontOnMode", DbDataType.Bit, 1, "DestinationFrontOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@DestinationRearOnMode", DbDataType.Bit, 1, "DestinationRearOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@DestinationFrontOffMode", DbDataType.Bit, 1, "DestinationFrontOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@DestinationRearOffMode", DbDataType.Bit, 1, "DestinationRearOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

        ' Updates are located by the original ID and RowVersion, so a row changed on the server
        ' since it was loaded is not matched by this update.
        updateDbCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateDbCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.UpdateCommand = updateDbCommand

        ' Deleted rows hold only Original values, which is why the floor ID is bound to the
        ' Original version.
        Dim deleteDbCommand As DbCommand = GetNewCommand(90)
        deleteDbCommand.CommandText = "sp_deleteFloor"
        deleteDbCommand.CommandType = CommandType.StoredProcedure
        ' Deletes get 300 seconds, while the other commands use 90.
        deleteDbCommand.CommandTimeout = 300

        deleteDbCommand.Parameters.Add(CreateParameter("@floorID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This parameter has no source column; Delete fills it from the current principal before
        ' each delete.
        deleteDbCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))

        adapter.DeleteCommand = deleteDbCommand

        Return adapter

    End Function
#End Region

#Region "Populate"

    ''' <summary>
    ''' Refreshes one bank's floors in the shared dataset, raising RowDeletedEvent and RowAddedEvent
    ''' for the differences; with keepChanges, locally modified rows keep their values.
    ''' </summary>
    Public Shared Sub Populate(ByVal bankID As Guid, _
                      Optional ByVal keepChanges As Boolean = False, _
                      Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' only proceed only if there is a database connection
        If Not DatabaseState.CanConnect Then Return

        ' If the schema could not be loaded earlier it is retried here; without it nothing is
        ' loaded.
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then Return
        End If

#Region "Fill the working Table"

        ' The clone carries the primary key, which Rows.Find below needs.
        Dim tempTable As DataTable = ds.Tables(tableName).Clone

        ' The select command, its parameter and its connection are shared, so concurrent callers
        ' must not overlap here.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Bank_ID").Value = bankID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return
            End Try
            Try
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
#End Region

#Region "Get the joined record for the Floor and the BankFloor"

        ' all floors of the bank in the current data
        Dim allRows = From row As DataRow In ds.Tables(tableName) Join bfRow As DataRow In ds.Tables("BankFloors") _
                       On row("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)) _
                       Equals bfRow("Floor_ID", If(bfRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)) _
                        Where Equals(bfRow("Bank_ID", If(bfRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), bankID) _
                        Select row
#End Region

#Region "Add back the pending deletion records"

        ' Add to the temporary table any modified Floor ID which is not in the temp table.
        ' Since (performance) we cannot expand the temp table Bank child tables to include the 
        ' record joined from the BankFloor, we just loop and add any modified ID to the temp table
        ' so that the BankFloor record will be added to the real DataSet also. Otherwise, it will be 
        '  left "hanging" 
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

            Dim IDListBuilder As New StringBuilder

            For Each tempID In modifiedIDs
                ' Modified floors missing from the bank query, such as ones flagged Deleted or no
                ' longer linked, are fetched by ID so they are not removed below.
                If tempTable.Rows.Find(tempID) Is Nothing Then
                    IDListBuilder.Append(String.Format("'{0}',", tempID.ToString))
                End If
            Next

            If IDListBuilder.Length > 0 Then

                ' remove the last (extra) comma
                IDListBuilder.Remove(IDListBuilder.Length - 1, 1)

                Using connection As DbConnection = GetNewConnection()
                    ' Example: IDs A and B become 'A','B' in the IN list. This query filters
                    ' neither bank nor Deleted, so soft-deleted rows come back, and the Deleted
                    ' reset at the end depends on that.
                    Using adapater As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM Floor WHERE ID IN ({0})", IDListBuilder.ToString()), connection, 90)
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Return
                        End Try
                        adapater.Fill(tempTable)
                    End Using
                End Using

            End If
        End If
#End Region

#Region "Delete Rows in the Data Table that Are not in the New Data"

        ' Loop through each record in the original table, if it is no longer in the new data
        ' (based on its ID), delete it from the original data

        For Each row As DataRow In allRows.ToArray

            ' If it is not in the new temp table...
            If tempTable.Rows.Find(row("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current))) Is Nothing Then
                ' Current values of a deleted row cannot be read, so the ID comes from the
                ' Original version. Rows.Remove drops the row without marking it for deletion, so
                ' no delete reaches the database.
                RaiseEvent RowDeletedEvent(row("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), bankID, New EventArgs)
                ' remove the row from the real table.
                SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If

        Next
#End Region

#Region "Get the latest RowVersion"

        ' Assign the lastest row version to a variable.
        ' This is so the rows in NEWLY FETCHED data that are EQUAL to this value
        ' are Not processed.
        ' Otherwise, the newely fetched rows Get merged with the original rows. This resets the 
        ' original row's CurrentRowVersion and OriginalRowVersion to the same value, because
        ' internally OriginalRowValue is "ACTUALLY" the CurrentRowValue when the row was 
        ' originally retrieved from the database
        Dim maxRowVersion As Long = GetMaxRowVersion(allRows)

#End Region

#Region "Add the remaining rows to the main Data Table"

        ' allRows is evaluated again here, after the removals. Example: with a local maximum of
        ' 5000, a fetched row at 5000 is skipped and one at 5001 is merged.
        Dim rowsToMerge = New List(Of DataRow)(From r As DataRow In tempTable.AsEnumerable
                                                   Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)

        Dim newRows As DataTable = ds.Tables(tableName).Clone
        Dim updatedRows As DataTable = ds.Tables(tableName).Clone

        ' A copy is iterated because rowsToMerge is changed inside the loop.
        For Each row As DataRow In rowsToMerge.ToArray
            ' Import the best copy of the record from the newly fetched data. The best copy is the one with no schema violations (if possible),
            ' and the most recent (in timestamp terms)
            Dim IDtoFind As Object = row("ID")
            ' does it exist in the new data?
            Dim newRow As DataRow = allRows.FirstOrDefault(Function(x) Equals(x("ID", If(x.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), IDtoFind))

            ' if it doesn't exist in the new Data then it is a new record
            If newRow Is Nothing Then
                ' Raised before the row is merged, so handlers see a row that is not yet in the
                ' dataset.
                RaiseEvent RowAddedEvent(row, bankID, New EventArgs)
                newRows.ImportRow(row)
                rowsToMerge.Remove(row)

                ' else, it is an original/updated record
            ElseIf keepChanges AndAlso newRow.RowState = DataRowState.Unchanged Then
                ' An unchanged local row is overwritten with the server values, since this batch
                ' is merged without preserving changes.
                updatedRows.ImportRow(row)
            Else
                ' With keepChanges, a modified local row keeps its current values and takes the
                ' server values as Original, so a later update sends the latest RowVersion.
                newRows.ImportRow(row)
            End If
        Next

        ' The Floor table is shared and merging changes its rows, so concurrent merges must not
        ' overlap.
        SyncLock ds.Tables(tableName)
            ' First we add the rows which caused parent rows to be brought in...
            If updatedRows.Rows.Count > 0 Then
                ' Unchanged rows are refreshed before the rest are merged.
                ds.Tables(tableName).Merge(updatedRows, False, MissingSchemaAction.Ignore)
            End If

            ' ...then we bring the rest of the origianl ROWS...
            If newRows.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(newRows, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock
#End Region

#Region "If the ModifiedIDs were passed and their rows are contained in the newly-added rows that were just merged with the original rows, set deleted to false"

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            ' Any row in the original newly-added rows whose ID also exists in the passed-in list of modified ids,
            ' should "not" be considered deleted because it is not yet updated to the database.
            ' Set its deleted = false. Otherwise, the system will treat the record as deleted by the user 
            ' and wrongly override the changes made by the user
            For Each row As DataRow In (From oneRow In ds.Tables(tableName).Rows.Cast(Of Object) Where CType(oneRow, DataRow).RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(oneRow("ID")) And oneRow("Deleted") = True))
                ' These rows came back flagged Deleted, but the local changes are not saved yet.
                ' Clearing the flag keeps them from being handled as deleted; the row becomes
                ' Modified.
                row("Deleted") = False
            Next
        End If
#End Region

    End Sub

#End Region

#Region "Load from DB by ID"

    ''' <summary>
    ''' The caller supplies the connection and must have opened it; it is not closed here. If
    ''' several rows come back, the last name read wins. With no match the result is an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String

        Dim name As String = String.Empty

        Using cmd As DbCommand = GetNewCommand(90)

            cmd.CommandText = "SELECT [Name] FROM Floor WHERE ID = @ID"
            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            cmd.Connection = connection


            Using reader As DbDataReader = cmd.ExecuteReader

                If reader.HasRows Then
                    While reader.Read
                        name = CStr(reader("Name"))
                    End While
                End If

            End Using

        End Using

        Return name
    End Function

#End Region

#Region "GetFloorName"
    ''' <summary>
    ''' An empty string means either no such floor or no database connection. CloseConnection closes
    ''' the connection when the reader is disposed.
    ''' </summary>
    Public Shared Function GetFloorName(ByVal Floor_ID As Guid) As String

        If Not DatabaseState.CanConnect Then Return String.Empty
        Using connection As DbConnection = GetNewConnection()
            Using dbCommand As DbCommand = GetNewCommand("SELECT [Name] FROM [Floor] WHERE [ID] = @ID", connection, 90)
                dbCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", Floor_ID))
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return String.Empty
                End Try
                Using reader As DbDataReader = dbCommand.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                    If reader.Read Then
                        Return CStr(reader.Item("Name"))
                    Else
                        Return String.Empty
                    End If
                End Using
            End Using
        End Using
    End Function

#End Region


#Region "Create Row Wrapper"

    Public Shared Function Create() As DataRow

        Return CreateRow(tableName)

    End Function

#End Region

#Region "Add Wrapper"

    Public Shared Sub Add(ByVal row As DataRow)

        AddRow(row, tableName, True)

    End Sub

#End Region

#Region "Delete Wrapper"

    Public Shared Sub Delete(ByVal row As DataRow)

        ' The value is stored on the shared delete command, so it applies to the next delete the
        ' adapter sends. The current principal must be a ValvivioPrincipal or the cast fails.
        theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Thread.CurrentPrincipal, ValvivioPrincipal).ID

        DeleteRow(row)

    End Sub

#End Region

#Region "Save Wrapper"

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        Valvivio.DAL.Common.Save(row, theAdapter, transaction)

    End Sub

#End Region

#Region "Save Wrapper"

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

        Valvivio.DAL.Common.Save(rows, theAdapter, transaction)

    End Sub

#End Region

#Region "AcceptChanges Wrapper"

    Public Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

        Common.AcceptChanges(rows)

    End Sub

#End Region

#Region "Find Wrapper"

    ''' <summary>
    ''' Searches only the rows already loaded into the dataset, and returns Nothing for a floor that
    ''' has not been populated.
    ''' </summary>
    Public Shared Function Find(ByVal ID As Guid) As DataRow

        Return ds.Tables(tableName).Rows.Find(ID)

    End Function

#End Region

End Class
End Namespace
