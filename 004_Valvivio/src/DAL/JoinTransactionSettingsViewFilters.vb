' Keeps an in-memory table of links between transaction settings and view filters inside the
' shared dataset ds, and keeps it in step with the database through one shared data adapter.
' Populate fetches one transaction settings ID's links, removes local rows the database no longer
' has and merges in new ones. It raises RowDeletedEvent or RowAddedEvent for each such change,
' then has ViewFilter populate too. GetTransactionSettingsViewFilters joins these links with the
' ViewFilter table. Create, Add, Save and AcceptChanges take a row from detached through added to
' saved, using the Common helpers.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valvivio.Enums
Imports System.Net.Mail
Imports System.ComponentModel.DataAnnotations
Imports GenericToolBox
Imports Valvivio.DAL.Common

Namespace DAL
	Friend Class JoinTransactionSettingsViewFilters
		Protected Shared tableName As String = "TransactionSettingsViewFilters"
		Private Shared table As DataTable
		''' <summary>
		''' Built once when the class initializes and shared by every call, so Populate locks the
		''' select command while it sets the parameter, opens the connection and fills.
		''' </summary>
		Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

#Region "Events"
		''' <summary>
		''' Raised only from Populate, and only for links whose presence differs between memory and
		''' the database.
		''' </summary>
		Friend Shared Event RowAddedEvent(transactionSettingsID As Guid, viewFilterID As Guid)
		Friend Shared Event RowDeletedEvent(transactionSettingsID As Guid, viewFilterID As Guid)
#End Region

#Region "Constructors"

		Shared Sub New()
			table = CreateTableAndFillSchema(tableName)
		End Sub

		Private Shared Function CreateDataAdapter() As DbDataAdapter
			Dim theAdapter = GetNewDataAdapter()


			Dim selectCommand As DbCommand = GetNewCommand(90)
			Dim insertCommand As DbCommand = GetNewCommand(90)
			Dim updateCommand As DbCommand = GetNewCommand(90)
			Dim deleteCommand As DbCommand = GetNewCommand(90)

			' Returns the links of one transaction settings ID; Populate sets the parameter value
			' before each Fill.
			selectCommand.CommandText = "SELECT * FROM TransactionSettingsViewFilters WHERE TransactionSettings_ID = @TransactionSettings_ID"

			selectCommand.Connection = GetNewConnection()

			selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))

			theAdapter.SelectCommand = selectCommand

			insertCommand.CommandText = "InsertTransactionSettingsViewFilters"

			insertCommand.CommandType = System.Data.CommandType.StoredProcedure


			insertCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			insertCommand.Parameters.Add(CreateParameter("@ViewFilter_ID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))

			theAdapter.InsertCommand = insertCommand

			updateCommand.CommandText = "UpdateTransactionSettingsViewFilters"

			updateCommand.CommandType = System.Data.CommandType.StoredProcedure


			updateCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			updateCommand.Parameters.Add(CreateParameter("@ViewFilter_ID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			' Both current and original key values are passed, so the procedure receives the row's
			' old key as well as its new one when a key column changed.
			updateCommand.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
			updateCommand.Parameters.Add(CreateParameter("@Original_ViewFilter_ID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Original, False, System.Data.ParameterDirection.Input))

			theAdapter.UpdateCommand = updateCommand

			deleteCommand.CommandText = "sp_deleteViewFilter"

			deleteCommand.CommandType = System.Data.CommandType.StoredProcedure


			' Bound to Original values because a deleted row has no Current version to read.
			deleteCommand.Parameters.Add(CreateParameter("@transactionSettingsID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
			deleteCommand.Parameters.Add(CreateParameter("@viewFilterID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Original, False, System.Data.ParameterDirection.Input))

			theAdapter.DeleteCommand = deleteCommand
			Return theAdapter

		End Function

#End Region

#Region "Populate"
		Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
			' Returns without touching the table when the database is flagged unreachable or the
			' schema cannot be loaded.
			If Not DatabaseState.CanConnect Then Return
			If table.Columns.Count = 0 Then
				If Not FillSchema(table) Then Return
			End If


			' The reload is skipped only when keepChanges and wasModified are both true;
			' ViewFilter.Populate still runs below.
			If Not (keepChanges And wasModified) Then
				Dim rowsInDataTable As IEnumerable(Of DataRow)

				' Clone copies the schema and primary key but no rows, so t holds only this fetch
				' and supports the key lookup in Find.
				Dim t As DataTable = ds.Tables(tableName).Clone


				SyncLock theAdapter.SelectCommand
					theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
					Try
						theAdapter.SelectCommand.Connection.Open()
					Catch ex As Exception
						' Clearing CanConnect makes later Populate and
						' GetTransactionSettingsViewFilters calls return early.
						ErrorManagement.LogError(ex.ToString)
						DatabaseState.CanConnect = False
						Exit Sub
					End Try


					Try
						theAdapter.Fill(t)
					Finally
						theAdapter.SelectCommand.Connection.Close()
					End Try
				End SyncLock


				' A deferred query; ToArray below takes a snapshot before rows are removed. The
				' query is evaluated again inside the later query, so it then sees only the rows
				' left after removal.
				rowsInDataTable = From row As DataRow In ds.Tables(tableName)
										  Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("TransactionSettings_ID"), transactionSettingsID)
										  Select row


				For Each row In rowsInDataTable.ToArray

					' Any non-deleted local row missing from the fetched set is removed, including
					' one added but not yet saved. Example: memory has filters A and B and the
					' database returns A and C. B is removed and raises RowDeletedEvent, C is
					' added with RowAddedEvent, and A is left as it is.
					If t.Rows.Find(New Object() {row("TransactionSettings_ID"), row("ViewFilter_ID")}) Is Nothing Then
						RaiseEvent RowDeletedEvent(row("TransactionSettings_ID"), row("ViewFilter_ID"))
						SyncLock ds.Tables(tableName)
							ds.Tables(tableName).Rows.Remove(row)
						End SyncLock
					End If

				Next

				' Matching is by ViewFilter_ID alone because both sets already share the requested
				' transaction settings ID.
				Dim query = From row As DataRow In t.Rows.Cast(Of Object)()
								Where Not rowsInDataTable.Any(Function(x) Object.Equals(x("ViewFilter_ID"), row("ViewFilter_ID")))
								Select row

				Dim rowsToKeep As New List(Of DataRow)(query)

				For Each row In rowsToKeep
					RaiseEvent RowAddedEvent(row("TransactionSettings_ID"), row("ViewFilter_ID"))
				Next


				SyncLock ds.Tables(tableName)
					' Rows are merged by primary key, and local changes are preserved when
					' keepChanges is true; columns missing from the target table are ignored.
					ds.Merge(rowsToKeep.ToArray, keepChanges, MissingSchemaAction.Ignore)
				End SyncLock
			End If
			ViewFilter.Populate(transactionSettingsID, False, Nothing)
		End Sub
#End Region

		Public Shared Function GetTransactionSettingsViewFilters(ByVal transactionSettings As Global.Valvivio.TransactionSettings) As IEnumerable(Of Global.Valvivio.ViewFilter)
			If Not DatabaseState.CanConnect Then Return Enumerable.Empty(Of Global.Valvivio.ViewFilter)


			' Each call reloads from the database first, so every lookup costs a round trip.
			Populate(transactionSettings.ID)
			' Empty when either table's schema could not be loaded.
			If table.Columns.Count = 0 OrElse ds.Tables("ViewFilter").Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.ViewFilter)

			' The query is deferred, so it reads the tables as they stand when the caller
			' enumerates it; deleted link rows are excluded before the join.
			Dim query = From viewfilterRow As DataRow In ds.Tables("ViewFilter")
							Join transactionSettingsViewFiltersRow As DataRow In ds.Tables(tableName).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted)
								  On viewfilterRow("ID") Equals transactionSettingsViewFiltersRow("ViewFilter_ID")
								  Where Object.Equals(transactionSettingsViewFiltersRow("TransactionSettings_ID"), transactionSettings.ID)
								  Select New Global.Valvivio.ViewFilter(viewfilterRow, transactionSettings)

			Return query
		End Function

		''' <summary>
		''' The row is returned detached; it joins the table only through Add or Save.
		''' </summary>
		Public Shared Function Create(ByVal transactionSettingsID As Guid, ByVal viewFilterID As Guid) As DataRow
			Dim row As DataRow = ds.Tables(tableName).NewRow


			row("TransactionSettings_ID") = transactionSettingsID
			row("ViewFilter_ID") = viewFilterID


			Return row
		End Function

		Public Shared Sub Add(ByVal row As DataRow)
			' Only a detached row whose key pair is not already in the table is added; any other
			' row is silently ignored.
			Dim added As Boolean = (row.RowState = DataRowState.Detached)
			Dim tableContainsRow As Boolean = ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("ViewFilter_ID")})
			If (added And Not tableContainsRow) Then
				ds.Tables(tableName).Rows.Add(row)
			End If
		End Sub

		Public Shared Sub Delete(ByVal row As DataRow)
			DeleteRow(row)
		End Sub

		Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
			' A new detached row is attached first so that the adapter sees it as Added and runs
			' the insert procedure.
			If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
				ds.Tables(tableName).Rows.Add(row)
			End If

			Common.Save(row, theAdapter, transaction)
		End Sub

		Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
			For Each row In rows
				' Same attach step as the single-row Save, applied to each row before the batch is
				' saved.
				If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
					ds.Tables(tableName).Rows.Add(row)
				End If
			Next

			Common.Save(rows, theAdapter, transaction)
		End Sub

		Public Shared Sub AcceptChanges(ByVal row As DataRow)
			Common.AcceptChanges(row)
		End Sub

		Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
			Common.AcceptChanges(rows)
		End Sub

		Friend Shared Sub AcceptChanges(ByVal transactionSettingsID As Guid)
			' A deleted row keeps its key only in the Original version, so the key is read from
			' there; other rows use the current value.
			Dim query = From row As DataRow In ds.Tables(tableName)
							Where If(row.RowState = DataRowState.Deleted, row("TransactionSettings_ID", DataRowVersion.Original), row("TransactionSettings_ID")).Equals(transactionSettingsID)
			For Each row In query.ToArray
				Common.AcceptChanges(row)
			Next
		End Sub

		Public Shared Function Find(ByVal transactionSettingsID As Guid, ByVal viewFilterID As Guid) As DataRow
			' A lookup by primary key; it returns Nothing when no row has this pair.
			Return ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, viewFilterID})
		End Function


		Public Shared Function Find(ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)
			' Deferred and evaluated on enumeration; deleted rows are skipped.
			Return From row As DataRow In ds.Tables(tableName).Rows
					 Where row.RowState <> DataRowState.Deleted AndAlso CType(row("TransactionSettings_ID"), Guid) = transactionSettingsID
		End Function

		Public Shared Sub RemoveRowFromMemory(ByVal transactionSettingsID As Guid, ByVal viewFilterID As Guid)
			Dim row As DataRow = Find(transactionSettingsID, viewFilterID)
			' Remove drops the row from memory without marking it deleted, so a later save sends
			' no delete to the database.
			If (row IsNot Nothing) Then ds.Tables(tableName).Rows.Remove(row)
		End Sub

	End Class
End Namespace
