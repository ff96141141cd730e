Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace DAL
Friend Class ValvivioIdentity
	Private Shared theAdapter As DbDataAdapter
	Private Shared tableName As String = "ValvivioIdentity"
	Private Shared table As DataTable

#Region " Class Constructor "
		
	''' <remarks>
	'''	"The static constructor invoked when the class is first loaded to 
	'''	initialize the data adapter and table."
	''' </remarks>
	Shared Sub New()
		
		Common.CheckDatabaseVersion()
		theAdapter=CreateUserDataAdapter()
		table = Common.CreateTableAndFillSchema(tableName)
				
	End Sub

#End Region

#Region " Data Adapter Creation "
				
	''' <remarks>
	''' "Creates the user data adapter, which is used for all queries."
	''' </remarks>
	Private Shared Function CreateUserDataAdapter() As DbDataAdapter
		
		'Adapter to return
		Dim EpLexAdapter As DbDataAdapter = Common.GetNewDataAdapter
		
		'Commands used to fill data adapter
		Dim selectCommand As DbCommand = Common.GetNewCommand(90)
		Dim insertCommand As DbCommand = Common.GetNewCommand(90)
		Dim updateCommand As DbCommand = Common.GetNewCommand(90)
		Dim deleteCommand As DbCommand = Common.GetNewCommand(90)

		'Select
		selectCommand.CommandText="SELECT * FROM ValvivioIdentity WHERE Name = @Name "
        selectCommand.Connection = Common.GetNewConnectionNoSQLServerCheck()
		selectCommand.Parameters.Add(Common.CreateParameter("@Name",Enums.DbDataType.NVarChar,50,"Name",DataRowVersion.Current,False,ParameterDirection.Input))
		EpLexAdapter.SelectCommand=selectCommand
		
        'Insert
        insertCommand.CommandText = "InsertValvivioIdentity"
        insertCommand.CommandType = CommandType.StoredProcedure

        insertCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 0, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Password", Enums.DbDataType.NVarChar, 255, "Password", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@RequiresPasswordReset", Enums.DbDataType.Bit, 1, "RequiresPasswordReset", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(Common.CreateParameter("@Salt",Enums.DbDataType.NVarChar,255,"Salt",DataRowVersion.Current,False,ParameterDirection.Input))

        EpLexAdapter.InsertCommand = insertCommand
				
		'Update
        updateCommand.CommandText = "UpdateValvivioIdentity"
        updateCommand.CommandType = CommandType.StoredProcedure

        updateCommand.Parameters.Add(Common.CreateParameter("@RequiresPasswordReset", Enums.DbDataType.Bit, 1, "RequiresPasswordReset", DataRowVersion.Current, False, ParameterDirection.Input))

        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 0, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        EpLexAdapter.UpdateCommand = updateCommand
				
		'Delete
		deleteCommand.CommandText="DELETE FROM ValvivioIdentity WHERE ID = @Original_ID "
		deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID",Enums.DbDataType.UniqueIdentifier,0,"ID",DataRowVersion.Original,False,ParameterDirection.Input))
		EpLexAdapter.DeleteCommand=deleteCommand
				
		Return EpLexAdapter
		
	End Function

#End Region

#Region " Populate "

	''' <remarks>
	''' "Populate all of the parameters used by the data adapters
	''' SelectCommand and call it's Fill method.  Then merge the
	'''	new data with any changed data."
	'''	If any error occurs, create a log file.
	''' </remarks>
	Friend Shared Function Populate(ByVal name As String, ByVal keepChanges As Boolean) As Integer
		
        If Not DbExtensions.DatabaseState.CanConnect Then Return 0

        If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then Return 0

		Dim newData As DataTable = Common.ds.Tables(tableName).Clone
		Dim rows As Integer

        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Name").Value = name

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return 0
            End Try

            Try
                rows = theAdapter.Fill(newData)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try

        End SyncLock

		'store the changes
        Dim changes As DataTable = table.GetChanges
		If changes IsNot Nothing Then
			changes.Merge(newData,keepChanges)
			
			'Add the changes to the dataset so that we can track the
			'changes to the data and update the database if need be.
			newData.Merge(changes)
		End If
		
		SyncLock Common.ds.Tables(tableName)
			table.Merge(newData,False,MissingSchemaAction.Ignore)
		End SyncLock

        Return rows

    End Function

#End Region

#Region " GetUser "			
	
	Public Shared Function GetUser(ByVal name As String) As DataRow
		
        If Populate(name, False) = 0 Then Return Nothing

        Dim table = From r As DataRow In Common.ds.Tables(tableName) Where r("Name") = name Select r

        If table.Count > 0 Then Return table(0)
        Return Nothing

    End Function

#End Region

#Region " User CRUD "
		
	Public Shared Function Create() As DataRow
		
		Dim row As DataRow = Common.CreateRow(tableName)
		
		row("Name") = String.Empty		
		row("Password") = String.Empty
		row("Salt") = Crypto.GenerateSalt(64)
		row("RequiresPasswordReset") = True
		row("PasswordLastUpdate") = Utils.ConvertDateToUTCDate(Now)
		
		table.Rows.Add(row)
		
		Return row
		
	End Function
	
	Public Shared Sub Delete(ByVal row As DataRow)
		
		Common.DeleteRow(row)
		
	End Sub
	
	Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
		
		If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
			Common.ds.Tables(tableName).Rows.Add(row)
		End If
		
		Common.Save(row, theAdapter, transaction)
		
	End Sub

#End Region

#Region " GetUserRow "
	
	Public Shared Function GetUserRow(ByVal userName As String) As DataRow
		
        If DbExtensions.DatabaseState.CanConnect Then
            If table.Columns.Count = 0 Then
                If Not Common.FillSchema(table) Then Return Nothing
            End If

            Using connection = Common.GetNewConnectionNoSQLServerCheck()
                Using command = Common.GetNewCommand("SELECT KI.* FROM ValvivioIdentity KI JOIN ValvivioPrincipal KP on KI.Name = KP.Identity_Name WHERE KI.Name = @Name AND KP.IsActive = 1 AND KP.Deleted=0", connection, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@Name", Enums.DbDataType.NVarChar, 50, "Name", userName))

                    Using adapter = Common.GetNewDataAdapter(command, 90)
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                        End Try
                        ' No row from the filtered query means the user is inactive, deleted or unknown,
                        ' so a row cached by an earlier lookup must not be returned.
                        If connection.State = ConnectionState.Open AndAlso adapter.Fill(Common.ds.Tables(tableName)) = 0 Then Return Nothing
                    End Using
                End Using
            End Using
        End If

        Dim results = From row As DataRow In Common.ds.Tables(tableName).Rows
                      Where row.Field(Of String)("Name").ToLower = userName.ToLower

        If results.Count = 1 Then
			Return results(0)
		End If
		
		Return Nothing
		
	End Function

#End Region
	
#Region " ResetPassword		"
		
	''' <remarks>
	'''	Changes the specified users password. The UPDATE statement sets the
	'''	Password field to the newPassword parameter, the RequiresPasswordReset field to
	'''	false, and sets the PasswordLastUpdate to the current date.
	'''	"The Identity table may not yet exist in the database, or the user 
	'''	may be logged on to a different DB.  The impact of this issue is 
	'''	that a user will not be logged on and will receive a login error 
	'''	message.  Hopefully, the user will figure-out what happend and contact 
	'''	the administrator to create the login for him.  The reasons a login may 
	'''	not exist in a particular database are either because the Identity table 
	'''	has not been created yet or the user is not in the Identity table because 
	'''	an administrator forgot to add the user when the database was created - or 
	'''    because the user is logged onto the wrong DB."
	'''	If any error occurs, create a log file.
	''' </remarks>		
	Public Shared Function ResetPassword(ByVal userName As String, ByVal newPassword As String) As Integer

        If Not DbExtensions.DatabaseState.CanConnect Then Return 0

        Dim results As Integer

        Using connection = Common.GetNewConnectionNoSQLServerCheck()
            Using command = Common.GetNewCommand(90)
                command.CommandText = _
                    "UPDATE ValvivioIdentity " & _
                    "SET Password = @Password, RequiresPasswordReset = 0, PasswordLastUpdate = GETUTCDATE() " & _
                    "WHERE Name = @Name "

                command.Connection = connection

                command.Parameters.Add(Common.CreateParameterWithValue("@Password", Enums.DbDataType.NVarChar, 255, newPassword))
                command.Parameters.Add(Common.CreateParameterWithValue("@Name", Enums.DbDataType.NVarChar, 50, userName))

                Try
                    connection.Open()
                Catch e As Exception
                    ErrorManagement.LogError(e.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return 0
                End Try

                results = command.ExecuteNonQuery

            End Using
        End Using

        Return results
		
	End Function
	
    Public Shared Function ResetPassword(ByVal userName As String, ByVal newPassword As String, ByVal transaction As DbTransaction) As Integer

        Dim results As Integer

        Using command As DbCommand = transaction.Connection.CreateCommand()
            command.CommandText = _
                "UPDATE ValvivioIdentity " & _
                "SET Password = @Password, RequiresPasswordReset = 1, PasswordLastUpdate = GETUTCDATE() " & _
                "WHERE Name = @Name "

            command.Connection = transaction.Connection
            command.Transaction = transaction

            command.Parameters.Add(Common.CreateParameterWithValue("@Password", Enums.DbDataType.NVarChar, 255, newPassword))
			command.Parameters.Add(Common.CreateParameterWithValue("@Name",Enums.DbDataType.NVarChar,50,userName))

            results = command.ExecuteNonQuery

        End Using

        Return results

    End Function

    Public Shared Function ForceResetPassword(ByVal userName As String, ByVal transaction As DbTransaction) As Integer

        Dim results As Integer

        Using command As DbCommand = transaction.Connection.CreateCommand()
            command.CommandText = "UPDATE ValvivioIdentity " & _
                                  "SET RequiresPasswordReset = 1 " & _
                                  "WHERE Name = @Name "

            command.Connection = transaction.Connection
            command.Transaction = transaction

            command.Parameters.Add(Common.CreateParameterWithValue("@Name", Enums.DbDataType.NVarChar, 50, userName))

            results = command.ExecuteNonQuery

        End Using

        Return results

    End Function
	
#End Region
	
#Region " UserNameExists "
		
    ''' <remarks>
    ''' "Checks the database for an Identity with the specified login name."
    ''' </remarks>
    Friend Shared Function UserNameExists(ByVal userName As String) As Boolean

        Dim result As Boolean = False
        If Not DbExtensions.DatabaseState.CanConnect Then Return result

        Using connection = Common.GetNewConnectionNoSQLServerCheck()
            Dim command = Common.GetNewCommand("SELECT ValvivioIdentity.* FROM ValvivioIdentity JOIN ValvivioPrincipal On ValvivioPrincipal.Identity_Name = ValvivioIdentity.Name WHERE ValvivioIdentity.Name = @Name AND ValvivioPrincipal.Deleted=0", connection, 90)
            command.Parameters.Add(Common.CreateParameterWithValue("@Name", Enums.DbDataType.NVarChar, 50, userName))

            Try
                connection.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return result
            End Try

            Using dr = command.ExecuteReader
                If dr.HasRows Then result = True
            End Using

        End Using

        Return result

    End Function

#End Region	
	
End Class
End Namespace
