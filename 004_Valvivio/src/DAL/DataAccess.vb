' Keeps the shared dataset ds in step with two server tables: ReaderDiag rows keyed by Panel_ID
' and MemoryViewer rows keyed by Principal_ID. Each class builds one adapter in its shared
' constructor. Each populate fills a schema clone, then prunes cached rows that the server no
' longer returns and merges in only the server rows whose ID is not yet cached. A failed
' connection open logs the error and sets DatabaseState.CanConnect to False, and every populate or
' delete checks that flag first and returns at once. The delete methods act on the server, and
' ReaderDiag.Delete then repopulates so the cache follows.
Imports System.Data.Common

Namespace DAL
Friend Class ReaderDiag

	Private Shared theAdapter As DbDataAdapter
	Private Shared tableName As String = "ReaderDiag"

	'===============================================================================
	'   Common Events
	'-------------------------------------------------------------------------------

	Public Shared Event TransDeleted(row As DataRow, e As System.EventArgs)

	Private Shared table As DataTable
	''' <summary>
	''' Runs once, before the first use of any shared member, so theAdapter and table are ready for
	''' every method below.
	''' </summary>
	Shared Sub New()

		theAdapter = CreateAlarmsDataAdapter()
		table = CreateTableAndFillSchema(tableName)

	End Sub

	Private Shared Function CreateAlarmsDataAdapter() As DbDataAdapter
		'-----------------------------------------------------------------------------
		Dim dataAdapter = GetNewDataAdapter()

		Dim selectCommand = GetNewCommand(90)
		selectCommand.CommandText = "SELECT * FROM ReaderDiag WHERE Panel_ID = @Panel_ID ORDER BY [Date] DESC "
		selectCommand.Connection = GetNewConnection()
		' The parameter's value is set directly before each Fill, so the row version bound here
		' has no effect on selects.
		selectCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))

		dataAdapter.SelectCommand = selectCommand

		Dim deleteCommand = GetNewCommand(90)
		deleteCommand.CommandText = "DELETE FROM ReaderDiag WHERE Panel_ID = @Panel_ID "
		deleteCommand.Connection = GetNewConnection()
		deleteCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))

		dataAdapter.DeleteCommand = deleteCommand

		Return dataAdapter

	End Function

	Public Shared Sub ReaderDiagPopulate(PanelID As Guid)

		If Not DatabaseState.CanConnect Then
			Return
		ElseIf table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
			Return
		End If


		' Clone copies the columns and primary key but no rows, so the server result can be
		' compared against the cache, and Rows.Find on the clone works by ID.
		Dim tempTable = ds.Tables(tableName).Clone()

		' Serializes use of the shared command, its parameter value and its connection.
		SyncLock theAdapter.SelectCommand '-- This lock is to prevent them from firing at the same time 
			theAdapter.SelectCommand.Parameters("@Panel_ID").Value = PanelID
			Try
				theAdapter.SelectCommand.Connection.Open()
			Catch ex As Exception
				LogError(ex.ToString)
				DatabaseState.CanConnect = False
				Return
			End Try

			Try
				' A failed Fill is logged and the refresh stops, so the cached rows are left
				' untouched.
				theAdapter.Fill(tempTable)
			Catch ex As Exception
				LogError(ex.ToString)
				Return
			Finally
				theAdapter.SelectCommand.Connection.Close()
			End Try
		End SyncLock

		' The query is deferred, and ToArray below takes a snapshot so rows can be removed while
		' looping.
		Dim localRows = (From Row In ds.Tables(tableName) Where Object.Equals(Row("Panel_ID"), PanelID) Select Row)
		SyncLock (ds.Tables(tableName))
		For Each Row In localRows.ToArray

			' Example: cached IDs 1, 2 and 3 (3 is Added), server returns 1. Row 2 is removed and
			' row 3 is kept because it has not been saved yet.
			If tempTable.Rows.Find(Row("ID")) Is Nothing Then
				If Not Row.RowState = DataRowState.Added Then
					ds.Tables(tableName).Rows.Remove(Row)

				End If
			End If
		Next
		End SyncLock


		' Only server rows with an ID absent from the cache are merged, so values of rows already
		' cached are not refreshed. Example: server 1 and 4, cache 1, merges 4 only.
		Dim updateRows As List(Of DataRow) = New List(Of DataRow)((From databaseRow As DataRow In tempTable.Rows Where (databaseRow IsNot Nothing) AndAlso
				   (From x In ds.Tables(tableName) Where Object.Equals(x("ID"), databaseRow("ID"))).FirstOrDefault() Is Nothing Select databaseRow))
		SyncLock (ds.Tables(tableName))
			' preserveChanges is True, so local edits win over incoming values.
			ds.Merge(updateRows.ToArray(), True, MissingSchemaAction.Ignore)
		End SyncLock

	End Sub

	' Returns the AlarmsViewer for the given Panel and all of its readers
	Public Shared Function GetReaderDiagAlarms(Panel As Valvivio.Panel)

		' Refreshes the cache for this panel before the query reads it.
		ReaderDiagPopulate(Panel.ID)

		' A deferred query of DataRows with the newest Date first. It is re-evaluated against ds
		' each time it is enumerated, and the untyped function returns it as Object.
		Dim tempTable = (From Row In ds.Tables(tableName)
				Where Object.Equals(Row("Panel_ID"), Panel.ID) And Row.RowState <> DataRowState.Deleted _
		   And Row.RowState <> DataRowState.Detached).OrderByDescending(Function(Row) Row("Date"))

		Return tempTable

	End Function

	Public Shared Sub Delete(PanelID As Guid)
		If Not DatabaseState.CanConnect Then
			Return
		End If

		' Serializes use of the delete command and its connection within Delete.
		SyncLock theAdapter

			theAdapter.DeleteCommand.Parameters("@Panel_ID").Value = PanelID
			Try
				theAdapter.DeleteCommand.Connection.Open()
			Catch ex As Exception
				LogError(ex.ToString)
				DatabaseState.CanConnect = False
				Return
			End Try

			Try
				' An error here is not caught: the connection is still closed, but the repopulate
				' below is skipped.
				theAdapter.DeleteCommand.ExecuteNonQuery()
			Finally
				theAdapter.DeleteCommand.Connection.Close()
			End Try
		End SyncLock
		'-- Look for rows which have been removed

		ReaderDiagPopulate(PanelID)
	End Sub

End Class


Friend Class MemoryView


	Private Shared theAdapter As DbDataAdapter
	Private Shared tableName As String = "MemoryViewer"

	'===============================================================================
	'   Common Events
	'-------------------------------------------------------------------------------

	Public Shared Event RowDeleted(row As DataRow)
	Public Shared Event RowAdded(row As DataRow)


	Private Shared table As DataTable
	Shared Sub New()

		theAdapter = CreateMemoryViewDataAdapter()
		table = CreateTableAndFillSchema(tableName)
		' Both table events go to Row_Changed, which turns them into this class's RowAdded and
		' RowDeleted events.
		AddHandler ds.Tables(tableName).RowChanged, AddressOf Row_Changed
		AddHandler ds.Tables(tableName).RowDeleted, AddressOf Row_Changed

	End Sub

	Private Shared Function CreateMemoryViewDataAdapter() As DbDataAdapter
		'-----------------------------------------------------------------------------
		Dim dataAdapter = GetNewDataAdapter()

		Dim selectCommand As DbCommand = GetNewCommand(90)
		Dim deleteCommand As DbCommand = GetNewCommand(90)


		' Reads without shared locks and returns rows in MemLoc order.
		selectCommand.CommandText = "SELECT * FROM MemoryViewer WITH (NOLOCK) WHERE Principal_ID = @Principal_ID ORDER BY MemLoc "

		selectCommand.Connection = GetNewConnection()

		selectCommand.Parameters.Add(CreateParameter("@Principal_ID", Enums.DbDataType.UniqueIdentifier, 16, "Principal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		dataAdapter.SelectCommand = selectCommand

		deleteCommand.CommandText = "DELETE FROM MemoryViewer WHERE Principal_ID = @Principal_ID AND [RowVersion] = @Original_RowVersion"

		deleteCommand.Connection = GetNewConnection()

		' The principal is taken from the row's Original version, so edits to Principal_ID do not
		' change the rows the command targets.
		deleteCommand.Parameters.Add(CreateParameter("@Principal_ID", Enums.DbDataType.UniqueIdentifier, 16, "Principal_ID", DataRowVersion.Original, False, ParameterDirection.Input))
		dataAdapter.DeleteCommand = deleteCommand

		Return dataAdapter

	End Function

	''' <summary>
	''' KeepChanges is passed to Merge as preserveChanges. It decides whether local edits survive
	''' incoming server values for newly merged rows.
	''' </summary>
	Public Shared Sub MemoryViewerPopulate(Principal_ID As Guid, Optional KeepChanges As Boolean = False)

		If Not DatabaseState.CanConnect Then
			Return
		ElseIf table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
			Return
		End If


		Dim tempTable = ds.Tables(tableName).Clone()

		SyncLock theAdapter
			theAdapter.SelectCommand.Parameters("@Principal_ID").Value = Principal_ID
			Try
				theAdapter.SelectCommand.Connection.Open()
			Catch ex As Exception
				LogError(ex.ToString)
				DatabaseState.CanConnect = False
				Return
			End Try

			Try
				theAdapter.Fill(tempTable)

			Catch ex As Exception
				LogError(ex.ToString)
				Return
			Finally
				theAdapter.SelectCommand.Connection.Close()
			End Try
		End SyncLock
		Dim localTable = (From row In ds.Tables(tableName) Where Object.Equals(row("Principal_ID"), Principal_ID))
		SyncLock (ds.Tables(tableName))
		For Each Row In localTable.ToArray

			' And does not short-circuit, so RowState is read even when Find succeeds. Rows still
			' marked Added are never removed here.
			If tempTable.Rows.Find(Row("ID")) Is Nothing And Row.RowState <> DataRowState.Added Then
				ds.Tables(tableName).Rows.Remove(Row)

			End If
		Next
		End SyncLock


		Dim updateRows As List(Of DataRow) = New List(Of DataRow)((From databaseRow As DataRow In tempTable.Rows Where (databaseRow IsNot Nothing) AndAlso
				  (From x In ds.Tables(tableName) Where Object.Equals(x("ID"), databaseRow("ID"))).FirstOrDefault() Is Nothing Select databaseRow))
		SyncLock (ds.Tables(tableName))
			ds.Merge(updateRows.ToArray(), KeepChanges, MissingSchemaAction.Ignore)
		End SyncLock

	End Sub

	''' <summary>
	''' RemoveAll runs first, so the populate sees only rows written to the server after that
	''' delete. Cached rows for this principal that are not Added are dropped.
	''' </summary>
	Public Shared Function GetMemoryView(Principal_ID As Guid) As IEnumerable(Of Valvivio.MemoryView)

		'-- Clean up the values in the database
		RemoveAll(Principal_ID)

		'-- Get the values from the server
		MemoryViewerPopulate(Principal_ID, False)
		' Deferred query: each row is wrapped in a new Valvivio.MemoryView when the result is
		' enumerated, not here.
		Dim Rows = From row In ds.Tables(tableName).Rows Where Object.Equals(row("Principal_ID"), Principal_ID) Select New Valvivio.MemoryView(row)


		Return Rows
	End Function

	Private Shared Sub Row_Changed(sender As Object, e As DataRowChangeEventArgs)
		Select Case e.Action
			Case DataRowAction.Add
				' A row that arrives with an Original version, such as an unchanged row copied in
				' by Merge, raises RowAdded. A row added locally with Rows.Add has no Original
				' version and stays silent.
				If e.Row.HasVersion(DataRowVersion.Original) Then
					RaiseEvent RowAdded(row:=e.Row)
				End If
			Case DataRowAction.Delete
				RaiseEvent RowDeleted(row:=e.Row)
		End Select
	End Sub

	''' <summary>
	''' Deletes on the server through its own connection rather than the shared adapter, so it takes
	''' no lock and leaves ds untouched until the next populate.
	''' </summary>
	Public Shared Sub RemoveAll(Principal_ID As Guid)

		If Not DatabaseState.CanConnect Then
			Return
		End If


		Using con = GetNewConnection()
			Try
				con.Open()
			Catch ex As Exception
				LogError(ex.ToString)
				DatabaseState.CanConnect = False
				Return
			End Try

			Using com = GetNewCommand("DELETE FROM MemoryViewer WHERE Principal_ID = @Principal_ID ", con, 90)
				com.Parameters.Add(CreateParameterWithValue("@Principal_ID", Enums.DbDataType.UniqueIdentifier, 16, Principal_ID))
				' Any error here propagates to the caller. The Using blocks still dispose the
				' command and the connection.
				com.ExecuteNonQuery()
			End Using
		End Using
	End Sub

End Class


End Namespace
