' Keeps an in-memory copy of the escalation-to-auxiliary-output link table inside the shared
' dataset Common.ds, keyed by the pair Escalation_ID and AuxiliaryOutput_ID, and moves it to and
' from the database through one shared adapter. Populate reloads one escalation's links, removes
' local rows the database no longer holds and merges in new ones, raising RowDeletedEvent or
' RowAddedEvent for each. GetEscalationOutputs calls Populate and then matches the links against a
' site's ACU outputs. Create, Add, Save and AcceptChanges form the usual path for a new link:
' build a detached row, attach it, persist it in a transaction, then accept it.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.DAL.Common
Imports Valvivio.Enums

Namespace DAL

Friend Class JoinEscalationOutputs

    ''' <summary>
    ''' Name used as the key into Common.ds.Tables by every member below.
    ''' </summary>
    Protected Shared tableName As String = "EscalationOutputs"
    ''' <summary>
    ''' Built in the shared constructor. Populate uses it only to check whether the schema has been
    ''' loaded.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared by every caller, so the select command's parameter value and connection are changed
    ''' only inside the SyncLock in Populate.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>
    ''' Raised by Populate for each database link that is new to memory, before that row is merged
    ''' into Common.ds.
    ''' </summary>
    Friend Shared Event RowAddedEvent(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid)
    ''' <summary>
    ''' Raised by Populate just before a local link that is missing from the database is removed
    ''' from memory.
    ''' </summary>
    Friend Shared Event RowDeletedEvent(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Builds the adapter's four commands, each with a 90 timeout. Only the select command gets its
    ''' own connection here.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()
        Dim command As DbCommand

        'selectCommand
        command = GetNewCommand(90)
        command.CommandText = "SELECT * FROM EscalationOutputs WHERE Escalation_ID = @Escalation_ID"
        command.Connection = GetNewConnection()
        command.Parameters.Add(CreateParameter("@Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = command

        'insertCommand
        command = GetNewCommand(90)
        command.CommandText = "InsertEscalationOutputs"
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Add(CreateParameter("@Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, "AuxiliaryOutput_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = command

        'updateCommand
        command = GetNewCommand(90)
        command.CommandText = "UpdateEscalationOutputs"
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Add(CreateParameter("@Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, "AuxiliaryOutput_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The Original-version parameters identify the stored row, so an update still finds it
        ' after its key columns have changed.
        command.Parameters.Add(CreateParameter("@Original_Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Original_AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, "AuxiliaryOutput_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = command

        'deleteCommand
        command = GetNewCommand(90)
        ' Bound to the Original version because a row marked Deleted has no Current version to
        ' read.
        command.CommandText = "DELETE FROM EscalationOutputs WHERE Escalation_ID = @Original_Escalation_ID AND AuxiliaryOutput_ID = @Original_AuxiliaryOutput_ID"
        command.Parameters.Add(CreateParameter("@Original_Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Original_AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, "AuxiliaryOutput_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = command

        Return adapter

    End Function

    ''' <summary>
    ''' With keepChanges and wasModified both True, nothing is reloaded. Otherwise keepChanges is
    ''' passed to Merge as its preserve-changes flag.
    ''' </summary>
    Public Shared Sub Populate(ByVal escalationID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

        If Not DbExtensions.DatabaseState.CanConnect Then Return
        ' A failed schema load aborts the refresh instead of querying into an empty table.
        If table.Columns.Count = 0 Then If Not FillSchema(table) Then Return
        If keepChanges And wasModified Then Exit Sub

        ' Deferred query: it is run once by ToArray in the delete loop, then again inside
        ' rowsToImport after the orphans are gone.
        Dim rowsToDelete = (From row As DataRow In Common.ds.Tables(tableName).Rows
                            Where Not row.RowState = DataRowState.Deleted AndAlso
                            Equals(row("Escalation_ID"), escalationID)
                            Select row)

        ' The clone keeps the primary key, which the Rows.Find on the composite key below depends
        ' on.
        Dim tempTable As DataTable = Common.ds.Tables(tableName).Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Escalation_ID").Value = escalationID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Clearing CanConnect makes later Populate calls return at the first check instead
                ' of retrying the open.
                DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try
            Try
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Deleting orphan rows
        For Each deletedRow As DataRow In rowsToDelete.ToArray
            ' Example: memory holds (E,A1),(E,A2) and the database holds (E,A2),(E,A3). A1 is not
            ' found in tempTable, so it raises RowDeletedEvent and is removed. A2 is left
            ' unchanged.
            If tempTable.Rows.Find(New Object() {deletedRow("Escalation_ID"), deletedRow("AuxiliaryOutput_ID")}) Is Nothing Then
                RaiseEvent RowDeletedEvent(deletedRow("Escalation_ID"), deletedRow("AuxiliaryOutput_ID"))
                SyncLock Common.ds.Tables(tableName)
                    ' Rows.Remove drops the row without marking it Deleted, so a later Save sends
                    ' no DELETE for it.
                    Common.ds.Tables(tableName).Rows.Remove(deletedRow)
                End SyncLock
            End If
        Next
        ' Finding new rows to import
        Dim rowsToImport As New List(Of DataRow)(From row As DataRow In tempTable.Rows
                                                 Where (row.RowState <> DataRowState.Deleted AndAlso
                                                 (From row2 As DataRow In rowsToDelete Where row2("Escalation_ID") = row("Escalation_ID") AndAlso
                                                  row2("AuxiliaryOutput_ID") = row("AuxiliaryOutput_ID")).FirstOrDefault Is Nothing)
                                                 Select row)

        ' Adding the new rows to the table and firing the necessary events.
        For Each addedRow As DataRow In rowsToImport
            RaiseEvent RowAddedEvent(addedRow("Escalation_ID"), addedRow("AuxiliaryOutput_ID"))
        Next

        SyncLock Common.ds.Tables(tableName)
            ' Merging only the new rows leaves existing local rows and their pending edits as they
            ' are.
            Common.ds.Merge(rowsToImport.ToArray, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    Public Shared Function GetEscalationOutputs(ByVal escalationID As Guid, ByVal site As Global.Valvivio.Site) As ObservableCollection(Of Global.Valvivio.AuxiliaryOutput)
        Populate(escalationID)

        ' Only panels that are ACUs are searched. Links whose output belongs to no ACU on this
        ' site are dropped.
        Dim allACUs = From sitePanel As Global.Valvivio.Panel In site.Panels Where TypeOf sitePanel Is Global.Valvivio.ACU Select DirectCast(sitePanel, Global.Valvivio.ACU)
        Dim escalationOutputs = From row As DataRow In Common.ds.Tables(tableName).Rows
                                Where Not row.RowState = DataRowState.Deleted AndAlso row("Escalation_ID") = escalationID

        Dim list As New ObservableCollection(Of Global.Valvivio.AuxiliaryOutput)
        If allACUs IsNot Nothing AndAlso escalationOutputs IsNot Nothing Then
            For Each acuItem As Global.Valvivio.ACU In allACUs
                If acuItem.AuxiliaryOutputs IsNot Nothing Then
                    ' The join keeps ACU order and then each ACU's output order. An output linked
                    ' more than once appears once per matching row.
                    For Each output As Global.Valvivio.AuxiliaryOutput In (From acuOutput As Global.Valvivio.AuxiliaryOutput In acuItem.AuxiliaryOutputs
                                                       Join escalationOutput As DataRow In escalationOutputs On acuOutput.ID Equals escalationOutput("AuxiliaryOutput_ID")
                                                       Select acuOutput)
                        list.Add(output)
                    Next
                End If
            Next
        End If

        Return list
    End Function

    ''' <summary>
    ''' Returns a detached row. It joins the table only through Add or Save.
    ''' </summary>
    Public Shared Function Create(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid) As DataRow
        Create = Common.ds.Tables(tableName).NewRow()
        Create.Item("Escalation_ID") = escalationID
        Create.Item("AuxiliaryOutput_ID") = auxiliaryOutputID
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        Dim isNewRow As Boolean = (row.RowState = DataRowState.Detached)
        Dim rows As DataRowCollection = Common.ds.Tables(tableName).Rows
        ' An attached row, or a key pair already in the table, is silently ignored, which keeps
        ' the composite key unique.
        If isNewRow And Not rows.Contains(New Object() {row("Escalation_ID"), row("AuxiliaryOutput_ID")}) Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Deletes every escalation link to the output directly in the database within the caller's
    ''' transaction and returns the affected row count. The in-memory table is not touched.
    ''' </summary>
    Public Shared Function Delete(ByVal auxiliaryOutputID As Guid, ByVal trans As DbTransaction) As Integer
        Using newDeleteCommand As DbCommand = GetNewCommand("DELETE FROM EscalationOutputs WHERE AuxiliaryOutput_ID = @AuxiliaryOutput_ID", trans.Connection, 90)
            newDeleteCommand.Parameters.Add(CreateParameterWithValue("@AuxiliaryOutput_ID", Enums.DbDataType.UniqueIdentifier, 16, auxiliaryOutputID))
            newDeleteCommand.Transaction = trans
            Delete = newDeleteCommand.ExecuteNonQuery
        End Using
    End Function

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' A detached row with no Original version has never been accepted. Attaching it first
        ' makes the adapter see it as Added and run the insert procedure.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then Common.ds.Tables(tableName).Rows.Add(row)
        Common.Save(row, theAdapter, transaction)
    End Sub
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then Common.ds.Tables(tableName).Rows.Add(row)
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub
    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Returns a deferred query over every row in the table, evaluated each time it is enumerated.
    ''' </summary>
    Public Shared Function Find(ByVal auxiliaryOutputID As Guid) As IEnumerable(Of DataRow)
        Dim rows = From row As DataRow In Common.ds.Tables(tableName).Rows
                            Where row("AuxiliaryOutput_ID") = auxiliaryOutputID
        Return rows
    End Function

    Public Shared Function Find(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid) As DataRow
        ' Primary-key lookup. Returns Nothing when the pair is absent.
        Dim row As DataRow = Common.ds.Tables(tableName).Rows.Find(New Object() {escalationID, auxiliaryOutputID})
        Find = row
    End Function

    Public Shared Sub RemoveRowFromMemory(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid)
        Dim row As DataRow = Find(escalationID, auxiliaryOutputID)
        ' Removes only the in-memory copy. The database row stays, so a later Populate for that
        ' escalation loads it again and raises RowAddedEvent.
        If row IsNot Nothing Then Common.ds.Tables(tableName).Rows.Remove(row)
    End Sub

End Class

End Namespace
