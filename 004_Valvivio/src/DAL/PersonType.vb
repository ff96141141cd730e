' Keeps a PersonType table in a shared data set in step with the database and hands its rows to
' the rest of the program. A shared adapter is built once when the type initializes. It reads rows
' ordered by name, inserts and updates through stored procedures, and deletes with a check on the
' original ID and row version. Populate loads a fresh copy, raises events for rows that vanished
' or appeared, and merges only rows newer than the highest row version already held. Methods that
' reach the database return early once the shared connection state says the database cannot be
' reached.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class PersonType
#Region "Data Initialization"
  ''' <summary>
  ''' Shared fields initialize in declaration order, so the name must be assigned before the table
  ''' and adapter below use it.
  ''' </summary>
  Private Shared tableName As String = "PersonType"

  ''' <summary>
  ''' Populate and GetPersonTypes check this table's column count to tell whether its schema was
  ''' ever loaded.
  ''' </summary>
  Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)
  Private Shared theAdapter As DbDataAdapter = CreatePersonTypeDataAdapter()
#End Region

#Region "Data Events"
  Public Shared Event PersonTypeRemoved(id As Guid, e As EventArgs)

  Public Shared Event PersonTypeAdded(id As DataRow, e As EventArgs)

  ''' <summary>
  ''' Raised by Populate with a detached copy of a locally edited row that no longer exists in the
  ''' database.
  ''' </summary>
  Public Shared Event ModifiedPersonTypeRemoved(row As DataRow)
#End Region

#Region "Data Adapter Creation"
  ''' <summary>
  ''' Every command takes its parameter values from the row through source column names, so the
  ''' adapter works directly on rows of the shared table.
  ''' </summary>
  Private Shared Function CreatePersonTypeDataAdapter() As DbDataAdapter
    Dim result As DbDataAdapter
    Dim deleteCommand As DbCommand
    Dim insertCommand As DbCommand
    Dim selectCommand As DbCommand
    Dim updateCommand As DbCommand

    result = Common.GetNewDataAdapter
    selectCommand = Common.GetNewCommand(90)
    insertCommand = Common.GetNewCommand(90)
    updateCommand = Common.GetNewCommand(90)
    deleteCommand = Common.GetNewCommand(90)

    'Select Command
    selectCommand.CommandText =
          "SELECT * " &
          "FROM PersonType ORDER BY Name"
    ' Only the select command is given a connection here.
    selectCommand.Connection = Common.GetNewConnection()

    result.SelectCommand = selectCommand

    'Create Insert Command
    insertCommand.CommandText = "InsertPersonType"
    insertCommand.CommandType = CommandType.StoredProcedure

    ' Current row versions send the values the row holds now.
    insertCommand.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@IsVisitor", DbDataType.Bit, 1, "IsVisitor", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@EPlexPersonType", DbDataType.Int, 4, "EPlexPersonType", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

    result.InsertCommand = insertCommand

    'Create Update Command
    updateCommand.CommandText = "UpdatePersonType"
    updateCommand.CommandType = CommandType.StoredProcedure

    updateCommand.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@IsVisitor", DbDataType.Bit, 1, "IsVisitor", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@EPlexPersonType", DbDataType.Int, 4, "EPlexPersonType", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    ' These two parameters read the Original version, so they carry the ID and row version as last
    ' loaded rather than any local edits.
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

    result.UpdateCommand = updateCommand

    'Create delete command
    deleteCommand.CommandText =
      "DELETE FROM PersonType WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"

    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

    result.DeleteCommand = deleteCommand
    Return result
  End Function
#End Region

#Region "Populate Datatable"
  ''' <summary>
  ''' When keepChanges is True, local edits survive the refresh, and modifiedIDs names the edited
  ''' rows whose removal from the database should be reported.
  ''' </summary>
  Public Shared Sub Populate(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
    ' Once a connection has failed, refreshes are skipped until something sets CanConnect back to
    ' True.
    If Not DbExtensions.DatabaseState.CanConnect Then Return

    If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then Return
    ' Clone copies structure and primary key but no rows, so newTable holds only what the database
    ' returns now and supports Rows.Find.
    Dim newTable As DataTable = Common.ds.Tables(tableName).Clone
    Dim previous As IEnumerable(Of DataRow)

    ' The lock keeps concurrent refreshes from opening and closing the shared select connection at
    ' the same time.
    SyncLock theAdapter.SelectCommand
      Try
        theAdapter.SelectCommand.Connection.Open()
      Catch ex As Exception
        ' A failed open is logged and flags the database as unreachable, so later calls stop at
        ' the check at the top.
        ErrorManagement.LogError(ex.ToString)
        DbExtensions.DatabaseState.CanConnect = False
        Return
      End Try
      Try
        theAdapter.Fill(newTable)
      Finally
        theAdapter.SelectCommand.Connection.Close()
      End Try
    End SyncLock

    'Create an enumeration of all of the rows in the PersonType datatable.
    previous = From row In Common.ds.Tables(tableName) Select row

    'Should we retain changes in the datatable?
    If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
      Dim modifiedRows As IEnumerable(Of DataRow) = From r In previous Where modifiedIDs.Contains(r.Item("ID"))
      Dim newRow As DataRow

      ' ToArray takes a snapshot before handlers run, because the deferred query reads the live
      ' table.
      For Each row As DataRow In modifiedRows.ToArray
        If newTable.Rows.Find(row.Item("ID")) Is Nothing Then
          ' The copy is a detached row, so handlers keep its values even after the original is
          ' removed below.
          newRow = Common.ds.Tables(tableName).NewRow
          For Each column In Common.ds.Tables(tableName).Columns
            newRow.Item(column) = row.Item(column)
          Next
          RaiseEvent ModifiedPersonTypeRemoved(newRow)
        End If
      Next

    End If

    'Delete any rows that may have been deleted
    For Each row As DataRow In previous.ToArray
      ' Rows added locally and not yet saved are kept. A locally modified row that was deleted in
      ' the database is first reported above and then removed here too.
      If newTable.Rows.Find(row.Item("ID")) Is Nothing And Not (row.RowState = DataRowState.Added) Then
        ' The event fires before the row leaves the table.
        RaiseEvent PersonTypeRemoved(CType(row.Item("ID"), Guid), New EventArgs)
        SyncLock Common.ds.Tables(tableName)
          Common.ds.Tables(tableName).Rows.Remove(row)
        End SyncLock
      End If
    Next

    'Get all the rows that are new or have been updated
    Dim maxRowVersion As Long = Common.GetMaxRowVersion(previous)
    ' The earlier query is deferred, so the maximum covers only rows that survived the removals.
    ' For example, with a maximum of 1000, a fetched row at 1005 is merged and one at 1000 is
    ' skipped as already held.
    Dim personTypes As New List(Of DataRow)(From r In newTable Where TimestampOperators.Compare(r.Item("RowVersion"), maxRowVersion) > 0)

    'Raise the PersonTypeAdded event if required and compile a list of any rows that have not been changed.
    Dim retainedAdditions As New List(Of DataRow)
    ' Iterating a copy allows personTypes to be changed inside the loop.
    For Each eachPersonType As DataRow In personTypes.ToArray
      Dim id = eachPersonType.Item("ID")
      Dim added As DataRow = previous.FirstOrDefault(Function(x) Equals(x.Item("ID"), id))

      If added Is Nothing Then 'RaiseEvent if the person type is not in memory
        RaiseEvent PersonTypeAdded(eachPersonType, New EventArgs)
      Else
        ' A fresh row whose local twin is unchanged is set aside to overwrite it outright. A twin
        ' with local edits stays in personTypes and merges with preserveChanges equal to
        ' keepChanges.
        If keepChanges AndAlso added.RowState = DataRowState.Unchanged Then
          retainedAdditions.Add(eachPersonType)
          personTypes.Remove(eachPersonType)
        End If
      End If
    Next

    SyncLock Common.ds.Tables(tableName)
      ' Merging with preserveChanges False replaces the unchanged rows. The second merge keeps
      ' local edits as current values when keepChanges is True, and columns missing from the data
      ' set are ignored.
      If retainedAdditions.Count > 0 Then Common.ds.Merge(retainedAdditions.ToArray, False, MissingSchemaAction.Ignore)
      If personTypes.Count > 0 Then Common.ds.Merge(personTypes.ToArray, keepChanges, MissingSchemaAction.Ignore)
    End SyncLock
  End Sub
#End Region

#Region "Get Functions"
  ''' <summary>
  ''' The collection lists the employee type first, then the visitor type, then the remaining types
  ''' in table order.
  ''' </summary>
  Friend Shared Function GetPersonTypes() As ObjectModel.ObservableCollection(Of Global.Valvivio.PersonType)
    Dim resultEmployee As EnumerableRowCollection(Of Global.Valvivio.PersonType)
    Dim resultVisitor As EnumerableRowCollection(Of Global.Valvivio.PersonType)
    Dim resultEmployeeVisitor As EnumerableRowCollection(Of Global.Valvivio.PersonType)
    Dim result As New ObjectModel.ObservableCollection(Of Global.Valvivio.PersonType)
    ' A refresh runs first, so a call can raise the Populate events.
    Populate()
    ' Without a loaded schema the caller gets an empty collection rather than an error.
    If table.Columns.Count = 0 Then Return result

    resultEmployee = From row In Common.ds.Tables(tableName)
                     Where Equals(row.Item("ID"), EmployeeID)
                     Select New Global.Valvivio.PersonType(row)

    resultVisitor = From row In Common.ds.Tables(tableName)
                    Where Equals(row.Item("ID"), VisitorID)
                    Select New Global.Valvivio.PersonType(row)

    resultEmployeeVisitor = From row In Common.ds.Tables(tableName)
                            Where Not (Equals(row.Item("ID"), EmployeeID) Or Equals(row.Item("ID"), VisitorID))
                            Select New Global.Valvivio.PersonType(row)

    For Each eachPersonType In resultEmployee
      result.Add(eachPersonType)
    Next

    For Each eachPersonType In resultVisitor
      result.Add(eachPersonType)
    Next

    For Each eachPersonType In resultEmployeeVisitor
      result.Add(eachPersonType)
    Next

    Return result
  End Function
#End Region

#Region "Data Methods"
  Public Shared Sub Add(row As DataRow)
    Common.AddRow(row, tableName)
  End Sub

  Public Shared Function Create() As DataRow
    Return Common.CreateRow(tableName)
  End Function

  Public Shared Sub Delete(row As DataRow)
    Common.DeleteRow(row)
  End Sub

  ''' <summary>
  ''' GetPersonTypes uses these fixed IDs to place these two types ahead of all others.
  ''' </summary>
  Public Shared VisitorID As New Guid("846E966E-715E-0000-0000-0000846E966E")
  Public Shared EmployeeID As New Guid("846E966E-E3E3-0000-0000-0000846E966E")

  ''' <summary>
  ''' Rows.Find searches on the table's primary key and returns Nothing when no row has that ID.
  ''' </summary>
  Public Shared Function Find(id As Guid) As DataRow
    Return Common.ds.Tables(tableName).Rows.Find(id)
  End Function

  Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
    Common.Save(row, theAdapter, transaction)
  End Sub

  Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
    Common.Save(rows, theAdapter, transaction)
  End Sub

  Public Shared Function GetMaxRowVersion() As Long
    Return Common.GetMaxRowVersion(tableName)
  End Function

  Public Shared Sub AcceptChanges(row As DataRow)
    Common.AcceptChanges(row)
  End Sub

  Public Shared Sub AcceptChanges(rows As DataRow())
    Common.AcceptChanges(rows)
  End Sub

  ''' <summary>
  ''' Returns True when at least one Person row references the type. An unreachable database also
  ''' returns False, so callers cannot tell that case from "not assigned".
  ''' </summary>
  Public Shared Function IsAssigned(ID As Guid) As Boolean
    Dim result As Boolean

    If Not DbExtensions.DatabaseState.CanConnect Then Return False

    Using con = Common.GetNewConnection
      Using cmd = Common.GetNewCommand(90)
        cmd.CommandText = "SELECT ID FROM Person WHERE PersonType_ID = @ID"
        cmd.Connection = con
        cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))

        Try
          con.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)
          DbExtensions.DatabaseState.CanConnect = False
          Return False
        End Try

        Using reader = cmd.ExecuteReader()
          ' Only the presence of a row matters, so no row is read.
          If reader.HasRows Then
            result = True
          Else
            result = False
          End If
        End Using
      End Using
    End Using

    Return result
  End Function

  ''' <summary>
  ''' Builds a standalone ID and name table outside the shared data set. The caller gets Nothing
  ''' when the database cannot be reached or the connection fails to open.
  ''' </summary>
  Public Shared Function GetPersonTypes(addAllTypes As Boolean) As DataTable
    Dim result As New DataTable
    Dim row As DataRow
    Dim sqlText As String

    If Not DbExtensions.DatabaseState.CanConnect Then Return Nothing

    sqlText = "SELECT ID, Name " &
              "FROM PersonType ORDER BY Name"

    'Create the result set containing all of the person types.
    Using con = Common.GetNewConnection
      If Not Common.OpenConnection(con) Then Return Nothing

      Using cmd = Common.GetNewCommand(sqlText, con, 90)
        Using da = Common.GetNewDataAdapter(cmd, 90)
          da.Fill(result)
        End Using
      End Using
    End Using

    If addAllTypes Then
      row = result.NewRow
      ' The "all types" entry gets a newly generated ID on each call and is inserted at position
      ' 0, ahead of the name-sorted rows.
      row.Item("ID") = Guid.NewGuid
      row.Item("Name") = Utils.GetResource("AllTypes")
      result.Rows.InsertAt(row, 0)
    End If

    Return result
  End Function

#End Region
End Class
End Namespace
