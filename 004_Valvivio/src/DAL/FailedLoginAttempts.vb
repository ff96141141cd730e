Imports System.Data.Common
Imports Valvivio.ApplicationSettings

Namespace DAL
Friend Class FailedLoginAttempts

#Region " Class Variables "

  Private Shared theAdapter As DbDataAdapter

  Private Shared tableName As String = "FailedLoginAttempts"
  Private Shared table As DataTable

#End Region

#Region " Class Constructors "

  ''' <summary>
  ''' Runs once, before the first use of any shared member, and checks the database version before
  ''' the adapter and table are built.
  ''' </summary>
  Shared Sub New()
    Common.CheckDatabaseVersion()
    theAdapter = CreateUserDataAdapter()
    table = Common.CreateTableAndFillSchema(tableName)
  End Sub

#End Region

#Region " Helper Methods "

  Private Shared Function CreateUserDataAdapter() As DbDataAdapter
    Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()

    Dim cmdGetFailedLoginAttempts As DbCommand = Common.GetNewCommand(90)
    Dim cmdInsertFailedLoginAttempts As DbCommand = Common.GetNewCommand(90)
    Dim cmdUpdateFailedLoginAttempts As DbCommand = Common.GetNewCommand(90)
    Dim cmdDeleteFailedLoginAttempts As DbCommand = Common.GetNewCommand(90)

#Region " SelectCommand for FailedLoginAttempts "

    cmdGetFailedLoginAttempts.CommandText = "SELECT * FROM FailedLoginAttempts WHERE UserName = @UserName "
    cmdGetFailedLoginAttempts.Connection = Common.GetNewConnectionNoSQLServerCheck()
    cmdGetFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@UserName", Enums.DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.SelectCommand = cmdGetFailedLoginAttempts

#End Region

#Region " InsertCommand For FailedLoginAttempts "

    cmdInsertFailedLoginAttempts.CommandText = "InsertFailedLoginAttempts"
    cmdInsertFailedLoginAttempts.CommandType = CommandType.StoredProcedure
    cmdInsertFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@UserName", Enums.DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))
    cmdInsertFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@Workstation", Enums.DbDataType.NVarChar, 255, "Workstation", DataRowVersion.Current, False, ParameterDirection.Input))
    cmdInsertFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@SoftwareName", Enums.DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))
    cmdInsertFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@NumberOfAttempts", Enums.DbDataType.Int, 4, "NumberOfAttempts", DataRowVersion.Current, False, ParameterDirection.Input))
    cmdInsertFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@LastLockedOut", Enums.DbDataType.DateTime, 8, "LastLockedOut", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.InsertCommand = cmdInsertFailedLoginAttempts

#End Region

#Region " UpdateCommand to edit existing FailedLoginAttempts "

    cmdUpdateFailedLoginAttempts.CommandText = "UpdateFailedLoginAttempts"
    cmdUpdateFailedLoginAttempts.CommandType = CommandType.StoredProcedure
    cmdUpdateFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@UserName", Enums.DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))
    cmdUpdateFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@NumberOfAttempts", Enums.DbDataType.Int, 4, "NumberOfAttempts", DataRowVersion.Current, False, ParameterDirection.Input))
    cmdUpdateFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@LastLockedOut", Enums.DbDataType.DateTime, 8, "LastLockedOut", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.UpdateCommand = cmdUpdateFailedLoginAttempts

#End Region

#Region " DeleteCommand to remove an existing FailedLoginAttempts "

    cmdDeleteFailedLoginAttempts.CommandText = "DELETE FROM FailedLoginAttempts WHERE UserName = @UserName "
    cmdDeleteFailedLoginAttempts.Parameters.Add(Common.CreateParameter("@UserName", Enums.DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.DeleteCommand = cmdDeleteFailedLoginAttempts

#End Region

    Return adapter
  End Function

#End Region

  Public Shared Function GetFailedLoginAttempts(ByVal username As String, workstation As String, softwarename As String) As DataRow

    'return nothing if the valvivio database is not available
    If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing

    ' If the schema for the tables has already attempted to be read, proceed to select data
    ' If the schema does not exist an attempt will be made to load the schema. If this fails the method will return

    If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
      Return Nothing
    End If

    ' Create a new connection
    Using newConn As DbConnection = Common.GetNewConnection()
      Try
        'if the connection fails to open the error is logged and nothing is returned
        newConn.Open()

      Catch ex As Exception
        'log that the database is unavailable
        'the calling code should deal with this and attempt to re-open a connection
        ErrorManagement.LogError(ex.ToString())
        ' Clearing this flag makes later calls to GetFailedLoginAttempts return Nothing without
        ' trying to connect.
        DbExtensions.DatabaseState.CanConnect = False
        Return Nothing
      End Try

      ' Each call builds its own adapter and points the needed command at the connection opened
      ' here.
      Using adapter As DbDataAdapter = CreateUserDataAdapter()
        'Set the connection to the new connection created above
        adapter.SelectCommand.Connection = newConn
        adapter.SelectCommand.CommandTimeout = 90
        ' Set the relative field in the command to select the relevant user
        adapter.SelectCommand.Parameters("@UserName").Value = username
        ' Load mode suspends notifications and constraint checks during the fill and is ended
        ' right after it.
        Common.ds.Tables(tableName).BeginLoadData()
        ' Fill merges into the shared table, so rows loaded earlier for other users stay in it.
        adapter.Fill(Common.ds.Tables(tableName))
        Common.ds.Tables(tableName).EndLoadData()
      End Using
    End Using

    ' if nothing has returned, find will return nothing
    ' If the user has been returned it will be found by the sort key


    If Common.ds.Tables(tableName) Is Nothing Then Return Nothing
    ' Rows.Find needs a primary key on the table, which the filled schema has to supply. Without
    ' one it throws rather than returning Nothing.
    Dim row As DataRow = Common.ds.Tables(tableName).Rows.Find(username)

    ' When the user has no stored record, an unsaved row with zero attempts is returned, so
    ' callers get a row whenever the database could be read.
    If row Is Nothing Then
      row = Common.ds.Tables(tableName).NewRow
      row("UserName") = username
      row("Workstation") = workstation
      row("SoftwareName") = softwarename
      row("NumberOfAttempts") = 0
      table.Rows.Add(row)
    End If

    Return row

  End Function

  Public Shared Sub UpdateFailedLoginAttempts(ByVal username As String, workstation As String, softwarename As String, row As DataRow)

    ' If the schema for the tables has already attempted to be read, which is stored in Common.ds, proceed to update data
    ' If the schema does not exist an attempt will be made to load the schema. If this fails the method will return

    If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
      Return
    End If

    'failed attempts 0 so create a new row for the user
    If row Is Nothing Then
      ' With no row passed in, the count starts at 0 so the increment below records this failure
      ' as the first.
      row = Common.ds.Tables(tableName).NewRow
      row("UserName") = username
      row("Workstation") = workstation
      row("SoftwareName") = softwarename
      row("NumberOfAttempts") = 0
      row("LastLockedOut") = DBNull.Value
    End If

    ' A row has been returned for the username, so update the attempts row
    row("NumberOfAttempts") += 1

    ' Lockout is stamped on the failure that brings the count up to AllowedLoginAttempts, and
    ' again on every later failure. With an allowed count of 3, the third failure sets
    ' LastLockedOut and the fourth moves it to the current time.
    If row("NumberOfAttempts") >= AppSettings.AllowedLoginAttempts Then
      row("LastLockedOut") = Utils.ConvertDateToUTCDate(Now)
    End If

    ' Create new connection with the database
    Using newConn As DbConnection = Common.GetNewConnection()
      'Attempt to open the connection
      Try
        newConn.Open()
      Catch ex As Exception
        'log that the database is unavailable
        'the calling code should deal with this and attempt to re-open a connection
        ErrorManagement.LogError(ex.ToString())
        DbExtensions.DatabaseState.CanConnect = False
        Return
      End Try
      Using adapter As DbDataAdapter = CreateUserDataAdapter()
        ' A row built above, or one never attached to a table, is detached and has to be added
        ' before Update can see it as an insert.
        If row.RowState = DataRowState.Detached Then
          ' A new user, add the row to the dataset
          Common.ds.Tables(tableName).Rows.Add(row)
        End If
        ' The row state alone picks the command: Added rows use InsertCommand and other changed
        ' rows use UpdateCommand. Only the connection of the command that will run is set.
        If row.RowState = DataRowState.Added Then
          adapter.InsertCommand.Connection = newConn
          adapter.InsertCommand.CommandTimeout = 90

        Else
          adapter.UpdateCommand.Connection = newConn
          adapter.UpdateCommand.CommandTimeout = 90
          theAdapter.UpdateCommand.Parameters("@UserName").Value = username

        End If
        ' After a successful write the row is accepted as Unchanged, so the next failure on the
        ' same row goes through UpdateCommand rather than inserting again.
        adapter.AcceptChangesDuringUpdate = True

        'write the row back to the database
        adapter.Update(New DataRow() {row})

      End Using
    End Using

  End Sub

  Public Shared Sub ClearFailedLoginAttempts(row As DataRow)

    ' If the schema for the tables has already attempted to be read, which is stored in Common.ds, proceed to update data
    ' If the schema does not exist an attempt will be made to load the schema. If this fails the method will return

    If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
      Return
    End If

    ' Any failure while deleting is swallowed, so a successful sign-in is never blocked by this
    ' cleanup.
    Try
      'remove successful login user from the lockout table
      If Not row Is Nothing Then
        ' Delete marks a stored row as Deleted so Update runs DeleteCommand. A row that was only
        ' Added and never saved is detached instead, and Update then has nothing to send.
        Using newConn As DbConnection = Common.GetNewConnection()
          Try
            newConn.Open()
          Catch ex As Exception
            'log that the database is unavailable
            'the calling code should deal with this and attempt to re-open a connection
            ErrorManagement.LogError(ex.ToString())
            DbExtensions.DatabaseState.CanConnect = False
            Return
          End Try

          row.Delete()
          Using adapter As DbDataAdapter = CreateUserDataAdapter()
            adapter.DeleteCommand.Connection = newConn
            adapter.DeleteCommand.CommandTimeout = 90
            adapter.AcceptChangesDuringUpdate = True
            adapter.Update(New DataRow() {row})
          End Using
        End Using
      End If
    Catch ex As Exception
      'not able to do anything, entries will be removed when the lockout times out
    End Try


  End Sub


End Class
End Namespace
