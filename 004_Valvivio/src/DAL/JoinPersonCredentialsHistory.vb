' Loads, creates, finds, adds and deletes person-credential history rows in the shared DataSet
' table named by tableName, and holds the single data adapter that later writes them back.
' GetPersonCredentialsHistories fills the table for one credential under a lock on the shared
' select command. Create only builds a detached row; Add attaches it, Find locates it and Delete
' removes it, all working on in-memory rows. The adapter's update and delete commands match rows
' on the original Person_ID, Credential_ID and Assigned values.
Imports System.Data.Common

Imports Valvivio.Enums

Namespace DAL

Friend Class JoinPersonCredentialsHistory

  Protected Shared tableName As String = "PersonCredentialsHistory"
  Private Shared table As DataTable
  Protected Shared firstColumnName As String = "Person_ID"
  Protected Shared secondColumnName As String = "Credential_ID"
  ''' <summary>
  ''' One adapter is shared by every caller, so its commands' parameter values are shared state;
  ''' this initializer runs before the Shared Sub New body.
  ''' </summary>
  Protected Shared theAdapter As DbDataAdapter = CreatePersonCredentialsHistoryDataAdapter()

  Shared Sub New()

    table = CreateTableAndFillSchema(tableName)

  End Sub

  Private Shared Function CreatePersonCredentialsHistoryDataAdapter() As DbDataAdapter

    Dim da As DbDataAdapter = GetNewDataAdapter()

    Dim selectCommand As DbCommand = GetNewCommand(90)
    Dim insertCommand As DbCommand = GetNewCommand(90)
    Dim updateCommand As DbCommand = GetNewCommand(90)
    Dim deleteCommand As DbCommand = GetNewCommand(90)

    With selectCommand
      .CommandText = "SELECT * FROM PersonCredentialsHistory WHERE Credential_ID = @Credential_ID"
      .Connection = GetNewConnection()
      .Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    End With

    da.SelectCommand = selectCommand

    With insertCommand
      .CommandText = "InsertPersonCredentialsHistory"
      .CommandType = System.Data.CommandType.StoredProcedure
      .Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Assigned", DbDataType.DateTime, 8, "Assigned", DataRowVersion.Current, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Removed", DbDataType.DateTime, 8, "Removed", DataRowVersion.Current, True, ParameterDirection.Input))
    End With

    da.InsertCommand = insertCommand

    With updateCommand
      .CommandText = "UpdatePersonCredentialsHistory"
      .CommandType = System.Data.CommandType.StoredProcedure
      .Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Assigned", DbDataType.DateTime, 8, "Assigned", DataRowVersion.Current, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Removed", DbDataType.DateTime, 8, "Removed", DataRowVersion.Current, True, ParameterDirection.Input))
      ' Original values let the stored procedure locate the row even when the key columns have
      ' been changed in memory; Removed has no original parameter.
      .Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Original_Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Original_Assigned", DbDataType.DateTime, 8, "Assigned", DataRowVersion.Original, False, ParameterDirection.Input))
    End With

    da.UpdateCommand = updateCommand

    With deleteCommand
      ' Assigned is part of the match, so one person and credential pair can have several history
      ' rows, and each is deleted on its own.
      .CommandText = "DELETE FROM PersonCredentialsHistory WHERE Person_ID = @Original_Person_ID AND " & _
          "Credential_ID = @Original_Credential_ID AND Assigned = @Original_Assigned"
      .Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Original_Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      .Parameters.Add(CreateParameter("@Original_Assigned", DbDataType.DateTime, 8, "Assigned", DataRowVersion.Original, False, ParameterDirection.Input))
    End With

    da.DeleteCommand = deleteCommand

    Return da

  End Function

  ''' <summary>
  ''' Returns without loading anything when the database is marked unreachable or the table schema
  ''' cannot be loaded.
  ''' </summary>
  Public Shared Sub GetPersonCredentialsHistories(ByVal credentialID As Guid)

    If Not DatabaseState.CanConnect Then

      Return

    End If

    If table.Columns.Count = 0 Then

      If Not FillSchema(table) Then

        Return

      End If

    End If

    ' The lock keeps the parameter value, the open, the fill and the close for one caller from
    ' mixing with another caller's, because the command is shared.
    SyncLock theAdapter.SelectCommand

      theAdapter.SelectCommand.Parameters("@Credential_ID").Value = credentialID

      Try

        theAdapter.SelectCommand.Connection.Open()

      Catch ex As Exception

        ' Clearing CanConnect makes this and later loads return at once rather than retrying the
        ' connection.
        ErrorManagement.LogError(ex.ToString())

        DatabaseState.CanConnect = False

        Return

      End Try

      Try

        ' Errors raised by Fill are not caught here and reach the caller, but the Finally still
        ' closes the connection.
        theAdapter.Fill(ds, tableName)

      Finally

        theAdapter.SelectCommand.Connection.Close()

      End Try

    End SyncLock

  End Sub

  ''' <summary>
  ''' The row is not yet in the table and Assigned is left unset, so the caller fills the remaining
  ''' columns and then passes the row to Add.
  ''' </summary>
  Public Shared Function Create(ByVal firstColumnID As Guid, ByVal secondColumnID As Guid) As DataRow

    Dim drACU As DataRow = ds.Tables(tableName).NewRow()

    drACU(firstColumnName) = firstColumnID

    drACU(secondColumnName) = secondColumnID

    Return drACU

  End Function

  Public Shared Function Find(ByVal firstColumnID As Guid, ByVal secondColumnID As Guid) As DataRow

    ' A linear scan that ignores Assigned, so when a pair has several history rows, the first one
    ' in table order is returned.
    For Each row As DataRow In ds.Tables(tableName).Rows

      ' Deleted rows are skipped first, since reading their current column values would throw.
      If row.RowState <> DataRowState.Deleted AndAlso row(firstColumnName).Equals(firstColumnID) AndAlso row(secondColumnName).Equals(secondColumnID) Then

        Return row

      End If

    Next

    Return Nothing

  End Function

  Public Shared Sub Delete(ByVal rowACU As DataRow)

    DeleteRow(rowACU)

  End Sub

  Public Shared Sub Add(ByVal row As DataRow)

    ' Only detached rows are added, so calling Add on a row that is already in a table does
    ' nothing.
    If row.RowState = DataRowState.Detached Then

      ds.Tables(tableName).Rows.Add(row)

    End If

  End Sub

End Class

End Namespace
