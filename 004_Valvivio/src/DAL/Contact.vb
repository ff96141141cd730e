Imports System.Collections.Generic
Imports Valvivio.Enums

Namespace DAL
	Friend Class Contact
		''' <summary>
		''' The name keys every ds.Tables lookup in this class and also names the shared table built
		''' on the next lines.
		''' </summary>
		Private Shared tableName As String = "Contact"
		Public Shared Event RowAddedEvent(ByVal responseInstructionID As Guid, ByVal row As DataRow, ByVal e As EventArgs)
		Public Shared Event RowDeletedEvent(ByVal responseInstructionID As Guid, ByVal id As Guid, ByVal e As EventArgs)
		Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)
		''' <summary>
		''' VB runs shared field initializers in textual order, so the adapter exists before the
		''' table is created.
		''' </summary>
		Private Shared theAdapter As System.Data.Common.DbDataAdapter = CreateDataAdapter()
		Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

		''' <summary>
		''' The select loads contacts through the ResponseInstructionContacts link table, insert and
		''' update call stored procedures, and delete runs direct SQL; only the select command is
		''' given a connection here.
		''' </summary>
		Private Shared Function CreateDataAdapter() As System.Data.Common.DbDataAdapter
			Dim da As System.Data.Common.DbDataAdapter = GetNewDataAdapter()

			Dim sql As System.Data.Common.DbCommand = Nothing
			Dim iCmd As System.Data.Common.DbCommand = Nothing
			Dim uCmd As System.Data.Common.DbCommand = Nothing
			Dim dCmd As System.Data.Common.DbCommand = Nothing

			sql = GetNewCommand(90)
			iCmd = GetNewCommand(90)
			uCmd = GetNewCommand(90)
			dCmd = GetNewCommand(90)

			sql.CommandText = "SELECT Contact.* FROM   Contact INNER JOIN ResponseInstructionContacts ON Contact.ID = ResponseInstructionContacts.Contact_ID WHERE  ResponseInstructionContacts.ResponseInstruction_ID = @ResponseInstruction_ID"
			sql.Connection = GetNewConnection()

			sql.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
			da.SelectCommand = sql

			iCmd.CommandText = "InsertContact"
			iCmd.CommandType = CommandType.StoredProcedure

			iCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
			iCmd.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
			da.InsertCommand = iCmd

			uCmd.CommandText = "UpdateContact"
			uCmd.CommandType = CommandType.StoredProcedure

			uCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
			uCmd.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
			' The Original parameters read the row as it was loaded, so the procedure can match
			' the stored row even after ID or Person_ID changed locally.
			uCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
			uCmd.Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
			da.UpdateCommand = uCmd

			' Both original values must match, so a row whose Person_ID differs in the database is
			' not deleted.
			dCmd.CommandText = "DELETE FROM Contact WHERE ID = @Original_ID AND Person_ID = @Original_Person_ID"
			dCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
			dCmd.Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
			da.DeleteCommand = dCmd

			CreateDataAdapter = da
		End Function

		''' <summary>
		''' Reloads one response instruction's contacts and reconciles the local rows. Local rows
		''' the server no longer returns are removed, and fetched rows with a new Person_ID are
		''' added and announced. It returns early when the database is unreachable, the schema
		''' cannot be filled, or keepChanges and wasModified are both True.
		''' </summary>
		Public Shared Sub Populate(ByVal responseInstructionID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
			If (Not DatabaseState.CanConnect) Then Exit Sub
			If (table.Columns.Count = 0) Then
				If (Not FillSchema(table)) Then Exit Sub
			End If
			If keepChanges And wasModified Then
				Exit Sub
			End If
			' Clone copies schema and primary key but no rows, so toFill holds only this fetch and
			' toFill.Rows.Find can search it by ID.
			Dim toFill As DataTable = ds.Tables(tableName).Clone()
			' Locking the shared select command keeps the parameter value, open, fill and close of
			' one call from interleaving with another thread's.
			SyncLock theAdapter.SelectCommand
				theAdapter.SelectCommand.Parameters("@ResponseInstruction_ID").Value = responseInstructionID
				Try
					theAdapter.SelectCommand.Connection.Open()
				Catch ex As Exception
					ErrorManagement.LogError(ex.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try
				Try
					theAdapter.Fill(toFill)
				Finally
					theAdapter.SelectCommand.Connection.Close()
				End Try
			End SyncLock

			' Deleted rows are filtered out because reading their fields throws. This query is
			' lazy and runs again each time it is enumerated.
			Dim dataRowsToRemove As IEnumerable(Of DataRow) = _
			From row In ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) _
			Join riRow In ds.Tables("ResponseInstructionContacts").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) _
			On row("ID") Equals riRow("Contact_ID") _
			Where Object.Equals(riRow("ResponseInstruction_ID"), responseInstructionID) _
			Select row

			' ToArray takes a snapshot so rows can be removed from the table inside the loop.
			For Each row As DataRow In dataRowsToRemove.ToArray()
				' Listeners get RowDeletedEvent before the contact row and its link row leave the
				' tables.
				If toFill.Rows.Find(row("ID")) Is Nothing Then
					RaiseEvent RowDeletedEvent(responseInstructionID, DirectCast(row("ID"), Guid), New EventArgs())
					Dim riRow As DataRow = JoinResponseInstructionContacts.Find(responseInstructionID, DirectCast(row("ID"), Guid))
					SyncLock ds.Tables(tableName)
						ds.Tables(tableName).Rows.Remove(row)
						ds.Tables("ResponseInstructionContacts").Rows.Remove(riRow)
					End SyncLock
				End If
			Next

			' dataRowsToRemove is evaluated again here, after the removals, so it yields only the
			' local rows that remain. Removal compares by ID, but this step compares by Person_ID.
			' Example: local rows 1(A) and 2(B), fetched rows 1(A) and 3(C): row 2 is removed, and
			' only 3(C) is added.
			Dim newRows As New List(Of DataRow)(From row As DataRow In toFill.Rows _
			Where dataRowsToRemove.FirstOrDefault(Function(x) Object.Equals(x("Person_ID"), row("Person_ID"))) Is Nothing _
			Select row)

			For Each NewRow As DataRow In newRows
				RaiseEvent RowAddedEvent(responseInstructionID, NewRow, New EventArgs())
			Next
			SyncLock ds.Tables(tableName)
				' keepChanges is passed as Merge's preserveChanges; MissingSchemaAction.Ignore
				' drops fetched columns the local table lacks.
				ds.Merge(newRows.ToArray(), keepChanges, MissingSchemaAction.Ignore)
			End SyncLock
		End Sub

		Public Shared Function Create() As DataRow
			Return (CreateRow(tableName))
		End Function

		Public Shared Sub Add(ByVal row As DataRow)
			AddRow(row, tableName)
		End Sub

		Public Shared Sub Delete(ByVal row As DataRow)
			DeleteRow(row)
		End Sub

		''' <summary>
		''' A detached row with no Original version has never been in the table, so it is added
		''' first and reaches the adapter as an Added row.
		''' </summary>
		Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As System.Data.Common.DbTransaction)
			If (row.RowState = DataRowState.Detached) AndAlso (Not row.HasVersion(DataRowVersion.Original)) Then
				ds.Tables(tableName).Rows.Add(row)
			End If
			Common.Save(row, theAdapter, transaction)
		End Sub

		''' <summary>
		''' Each row gets the same detached check as the single-row overload before the whole array
		''' is saved together.
		''' </summary>
		Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As System.Data.Common.DbTransaction)
			For Each row As DataRow In rows
				If (row.RowState = DataRowState.Detached) AndAlso (Not row.HasVersion(DataRowVersion.Original)) Then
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

		''' <summary>
		''' Searches only rows already loaded or added locally, by primary key, and returns Nothing
		''' when no row matches.
		''' </summary>
		Public Shared Function Find(ByVal id As Guid) As DataRow
			Return (ds.Tables(tableName).Rows.Find(id))
		End Function
	End Class

End Namespace
