' Loads and saves IOCBRule rows for one panel, moving them between the database and the shared
' in-memory data set Common.ds. One shared DbDataAdapter is built when the type initializes. It
' holds a panel-filtered select ordered by the primary input's IOCB number, stored-procedure
' insert and update commands, and a plain delete by ID. Populate fills a temporary table and
' merges only rows newer than the newest local RowVersion, optionally keeping local edits. It
' raises PerservedIOCBRuleRemoved for edited rows the database no longer returns. GetIOCBRules
' runs Populate before wrapping rows in domain objects, while the remaining members hand their
' work to Common.
Imports Valvivio.MemoryDB.DbExtensions
Imports Valvivio.Enums
Imports <xmlns:ns="expdb.xsd">
Imports System.Data.Common

Namespace DAL
Friend Class IOCBRule
    Private Shared theAdapter As DbDataAdapter = CreateIOCBRuleDataAdapter()
    Shared tableName As String = "IOCBRule"
    ''' <summary>
    ''' Shared fields initialize in declaration order, so tableName must stay above this line or the
    ''' schema would be created for Nothing.
    ''' </summary>
    Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

#Region "Table Adapter"

    Private Shared Function CreateIOCBRuleDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = Common.GetNewDataAdapter()

        Dim fillCmd As DbCommand = Common.GetNewCommand(90)
        Dim InsertCmd As DbCommand = Common.GetNewCommand(90)
        Dim UpdateCmd As DbCommand = Common.GetNewCommand(90)
        Dim DeleteCmd As DbCommand = Common.GetNewCommand(90)

        ' ============================================
        'Select Command
        ' ============================================

        fillCmd.CommandText = "SELECT IOCBRule.* FROM IOCBRule INNER JOIN IOCB ON IOCB.ID = IOCBRule.PrimaryInput_ID " &
            "WHERE IOCBRule.Panel_ID = @Panel_ID ORDER BY IOCB.Number"
        ' Only the select command gets a connection in this method; Populate opens and closes it
        ' around each fill.
        fillCmd.Connection = Common.GetNewConnection()

        ' The value is set by Populate just before each fill, under a lock on this command.
        fillCmd.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        da.SelectCommand = fillCmd

        ' ============================================
        'INSERT Command
        '============================================

        InsertCmd.CommandText = "InsertIOCBRule"
        InsertCmd.CommandType = CommandType.StoredProcedure

        ' The row's own ID is sent, so the key must already be set on the row before it is saved.
        InsertCmd.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@PrimaryInput_ID", DbDataType.UniqueIdentifier, 16, "PrimaryInput_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@InputOperator", DbDataType.Int, 4, "InputOperator", DataRowVersion.Current, True, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@SecondaryInput_ID", DbDataType.UniqueIdentifier, 16, "SecondaryInput_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@Output_ID", DbDataType.UniqueIdentifier, 16, "Output_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@Mode", DbDataType.Int, 4, "Mode", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

        da.InsertCommand = InsertCmd

        ' ============================================
        ' UPDATE Command
        ' ============================================

        UpdateCmd.CommandText = "UpdateIOCBRule"
        UpdateCmd.CommandType = CommandType.StoredProcedure

        UpdateCmd.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@PrimaryInput_ID", DbDataType.UniqueIdentifier, 16, "PrimaryInput_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@InputOperator", DbDataType.Int, 4, "InputOperator", DataRowVersion.Current, True, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@SecondaryInput_ID", DbDataType.UniqueIdentifier, 16, "SecondaryInput_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@Output_ID", DbDataType.UniqueIdentifier, 16, "Output_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@Mode", DbDataType.Int, 4, "Mode", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Original versions are used so the stored row is located by the key and RowVersion as
        ' they were loaded, not by any edited current values.
        UpdateCmd.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        da.UpdateCommand = UpdateCmd

        ' ============================================
        ' DELETE Command
        '============================================

        DeleteCmd.CommandText = "DELETE FROM IOCBRule WHERE ID = @Original_ID"

        ' A deleted DataRow has no readable Current version in ADO.NET, so the delete must bind to
        ' the Original ID.
        DeleteCmd.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.DeleteCommand = DeleteCmd

        Return da
    End Function

#End Region

    ''' <summary>
    ''' Refreshes this panel's rules in Common.ds, merging only rows whose RowVersion is above the
    ''' newest one held locally; with keepChanges, local edits survive and a caller-supplied
    ''' modifiedIDs list is appended to.
    ''' </summary>
    Public Shared Sub Populate(ByVal acuID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Once a connection attempt has failed, every later call returns here without touching the
        ' data set until the flag is reset elsewhere.
        If DatabaseState.CanConnect = False Then Exit Sub
        ' The schema is loaded lazily; if that fails the refresh is abandoned.
        If table.Columns.Count = 0 Then If Common.FillSchema(table) = False Then Exit Sub

        ' Clone copies the schema including the primary key, which Rows.Find below relies on.
        Dim tmpTable As DataTable = Common.ds.Tables(tableName).Clone()
        ' The command, its parameter and its connection are shared, so concurrent refreshes must
        ' not overlap between setting the panel and filling.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = acuID

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ' An open failure is logged and disables further attempts rather than propagating.
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return
            End Try

            Try
                ' The Finally closes the connection even if Fill throws; the exception still
                ' reaches the caller.
                theAdapter.Fill(tmpTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' The query is deferred, so each later use re-reads the table's current rows rather than a
        ' snapshot.
        Dim dsRows As IEnumerable(Of DataRow) = From r As DataRow In Common.ds.Tables(tableName)
                                     Where Not r.RowState = DataRowState.Deleted AndAlso
                                         Equals(r("Panel_ID"), acuID)

        If keepChanges Then
            If modifiedIDs Is Nothing Then modifiedIDs = New List(Of Guid)
            modifiedIDs.AddRange(From r As DataRow In dsRows
                                 Where r.RowState = DataRowState.Modified And
                                     Not modifiedIDs.Contains(CType(r("ID"), Guid))
                                 Select CType(r("ID"), Guid))
        End If

        ' merge #1: remove local rows that are no longer in the db/other satellites (also, unchanged rows that are modified locally)

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim locallyModifiedCopy As IEnumerable(Of DataRow) = (From r As DataRow In dsRows
                                                                  Where modifiedIDs.Contains(CType(r("ID"), Guid)))

            ' Each locally edited row missing from this panel's fetch is reported to handlers as a
            ' detached copy; the local row itself is left in place here.
            For Each row As DataRow In locallyModifiedCopy.ToArray()
                If tmpTable.Rows.Find(row("ID")) Is Nothing Then
                    Dim newRow As DataRow = Common.ds.Tables(tableName).NewRow()
                    For Each column In Common.ds.Tables(tableName).Columns
                        newRow.Item(column) = row.Item(column)
                    Next
                    RaiseEvent PerservedIOCBRuleRemoved(newRow)
                End If
            Next
        End If

        ' merge #2: import any new rows and modified/unchanged rows into the data set

        Dim maxRowVersion As Long = Common.GetMaxRowVersion(dsRows)

        ' Example: if the newest local RowVersion is 500 and the fetch returns rows at 480 and
        ' 520, only the 520 row is considered for import.
        Dim importRows As New List(Of DataRow)((From r As DataRow In tmpTable
                                                Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))

        Dim locallyModified As DataTable = Common.ds.Tables(tableName).Clone()
        Dim locallyUnchanged As DataTable = Common.ds.Tables(tableName).Clone()

        ' ToArray takes a snapshot because importRows is modified inside the loop, and enumerating
        ' the list directly would throw.
        For Each importRow As DataRow In importRows.ToArray()
            Dim currentRow As DataRow = (From r As DataRow In dsRows
                                         Where Equals(r("ID"), importRow("ID"))).FirstOrDefault()
            ' A row not yet in the data set has no local state to protect and goes into the table
            ' merged with keepChanges.
            If currentRow Is Nothing Then
                locallyModified.ImportRow(importRow)
                importRows.Remove(importRow)
            ElseIf keepChanges AndAlso currentRow.RowState = DataRowState.Unchanged Then
                locallyUnchanged.ImportRow(importRow)
            Else
                ' Locally modified or added rows, and every row when keepChanges is False, land
                ' here. With preserveChanges True, Merge keeps the local current values and stores
                ' the incoming ones as Original, so the next update sends the new RowVersion.
                locallyModified.ImportRow(importRow)
            End If
        Next

        ' Other code must lock this same table object for the merge to be serialized against it.
        SyncLock Common.ds.Tables(tableName)
            If locallyUnchanged.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(locallyUnchanged, False, MissingSchemaAction.Ignore)
            If locallyModified.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(locallyModified, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the highest RowVersion held locally for rows of the given panel.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
    End Function

    ''' <summary>
    ''' Each call refreshes without keeping changes, so newer database values replace local edits
    ''' first. The result is deferred and builds new IOCBRule objects on every enumeration; if the
    ''' database cannot be reached, cached rows are returned.
    ''' </summary>
    Public Shared Function GetIOCBRules(ByVal panel As Valvivio.ACU) As IEnumerable(Of Valvivio.IOCBRule)
        Populate(panel.ID)

        Return From r In Common.ds.Tables(tableName).Rows
               Where CType(r, DataRow).RowState <> DataRowState.Deleted AndAlso CType(r("Panel_ID"), Guid) = panel.ID
               Select New Valvivio.IOCBRule(CType(r, DataRow), panel)
    End Function

    ''' <summary>
    ''' Panel_ID comes from the primary input's parent, so a rule is tied to its primary input's
    ''' panel. SecondaryInput_ID, InputOperator, Mode and SecurityLevel are left for the caller to
    ''' set.
    ''' </summary>
    Public Shared Function Create(ByVal primaryInput As Valvivio.IOCB, ByVal output As Valvivio.IOCB) As DataRow
        Dim row As DataRow = Common.CreateRow(tableName)
        row.Item("Panel_ID") = primaryInput.Parent.ID
        row.Item("PrimaryInput_ID") = primaryInput.ID
        row.Item("Output_ID") = output.ID
        Return row
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Uses the shared adapter, so the insert, update and delete commands built above run under the
    ''' supplied transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        Common.AddRow(row, tableName, False)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub


    ''' <summary>
    ''' Raised by Populate with a detached copy of a locally modified rule that the latest fetch for
    ''' its panel no longer contains.
    ''' </summary>
    Public Delegate Sub PerservedIOCBRuleRemovedEventHandler(ByVal row As DataRow)
    Public Shared Event PerservedIOCBRuleRemoved As PerservedIOCBRuleRemovedEventHandler

End Class
End Namespace
