Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinPersonCredentials

#Region "Repository Table Items"

   Protected Shared tableName As String = "PersonCredentials"
   Private Shared table As DataTable
   Protected Shared theAdapter As DbDataAdapter = CreatePersonCredentialsDataAdapter()

#End Region

#Region "Constructors"

   Shared Sub New()

      table = CreateTableAndFillSchema(tableName)

   End Sub

   Private Shared Function CreatePersonCredentialsDataAdapter() As DbDataAdapter

      'Instantiate the DbDataAdapter
      Dim theDataAdapter As DbDataAdapter = GetNewDataAdapter()

      'Instantiate the DbCommands
      Dim selectCommand As DbCommand = GetNewCommand(90)
      Dim insertCommand As DbCommand = GetNewCommand(90)
      Dim deleteCommand As DbCommand = GetNewCommand(90)

#Region "Select Command"

      selectCommand.CommandText = "SELECT * FROM PersonCredentials WHERE Person_ID = @Person_ID"

      selectCommand.Connection = GetNewConnection()

      'Parameter Setup
      selectCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))

      'Add Select Command to DataAdapter
      theDataAdapter.SelectCommand = selectCommand

#End Region

#Region "Insert Command"

      insertCommand.CommandText = "InsertPersonCredentialsAndHistory"
      insertCommand.CommandType = CommandType.StoredProcedure

      'Parameter Setup
      insertCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameterWithValue("@Assigned", DbDataType.DateTime, 8, Now.ToUniversalTime))

      'Add Insert Command to DataAdapter
      theDataAdapter.InsertCommand = insertCommand

#End Region

#Region "Delete Command"

      deleteCommand.CommandText = "DELETE FROM PersonCredentials WHERE Person_ID = @Original_Person_ID AND Credential_ID = @Original_Credential_ID; UPDATE PersonCredentialsHistory SET Removed = @Removed WHERE Person_ID = @Original_Person_ID AND Credential_ID = @Original_Credential_ID"

      'Parameter Setup
      deleteCommand.Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      deleteCommand.Parameters.Add(CreateParameter("@Original_Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      deleteCommand.Parameters.Add(CreateParameterWithValue("@Removed", DbDataType.DateTime, 8, Now.ToUniversalTime))

      'Add Delete Command to DataAdapter
      theDataAdapter.DeleteCommand = deleteCommand

#End Region

      Return theDataAdapter

   End Function

#End Region

   Friend Shared Sub Populate(ByVal personID As Guid)

      If Not DatabaseState.CanConnect Then Return

      'Make sure there's a table schema
      If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

      'Create a temporary table for the new data
      Dim tempTable As DataTable = ds.Tables(tableName).Clone

      'Lock the data adapter so other persons don't steal the data table
      SyncLock theAdapter.SelectCommand

         'Set the Person Id parameter for the select command
         theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID

         'Open the connection
         Try
            theAdapter.SelectCommand.Connection.Open()
         Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
            Return
         End Try

         'Fill the temp table
         Try
            theAdapter.Fill(tempTable)
         Finally
            'Close the connection
            theAdapter.SelectCommand.Connection.Close()
         End Try

      End SyncLock

      ' Merge the newly acquired rows into the complete table.
      ds.Tables(tableName).Merge(tempTable)

   End Sub

   Public Shared Function GetCredentials(ByVal person As Global.Valvivio.Person) As IEnumerable(Of Global.Valvivio.Credential)

      Populate(person.ID)

      Credential.Populate(person.ID, False, Nothing)

      Dim returnList = From row In ds.Tables("Credential") _
                        Join row2 In ds.Tables(tableName) _
                        On row("ID") Equals row2("Credential_ID") _
                        Where (row2("Person_ID").Equals(person.ID)) _
                        Select New Global.Valvivio.Credential(row, person)

      Return returnList

   End Function

   Public Shared Function Create(ByVal personID As System.Guid, ByVal credentialID As System.Guid) As System.Data.DataRow

      Dim row As DataRow = ds.Tables(tableName).NewRow

      row("Person_ID") = personID
      row("Credential_ID") = credentialID

      Return row

   End Function

   Public Shared Function Find(ByVal personID As Guid, ByVal credentialID As Guid) As DataRow
      Return ds.Tables(tableName).Rows.Find(New Object() {personID, credentialID})
   End Function

   Public Shared Sub Delete(ByVal rowACU As System.Data.DataRow)

      'Now delete this object
      Common.DeleteRow(rowACU)

   End Sub

   Public Overloads Shared Sub Save(ByVal row As System.Data.DataRow, ByVal transaction As System.Data.Common.DbTransaction)

      If row.RowState = DataRowState.Detached AndAlso _
         Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)

      theAdapter.InsertCommand.Parameters("@Assigned").Value = Now.ToUniversalTime
      theAdapter.DeleteCommand.Parameters("@Removed").Value = Now.ToUniversalTime
      Common.Save(row, theAdapter, transaction)

   End Sub

   Friend Overloads Shared Sub AcceptChanges(ByVal rows() As DataRow)

      Common.AcceptChanges(rows)

   End Sub

   Public Overloads Shared Function GetPeopleCredentials(ByVal peopleIDs As List(Of Guid)) As List(Of System.Guid)

      Dim returnList As New List(Of Guid)
      If peopleIDs.Count = 0 Then Return returnList

      Using dbConnection As DbConnection = GetNewConnection()

         Try
            dbConnection.Open()
         Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
            Return Nothing
         End Try

         'Create the people IDs list
         Dim sb As New System.Text.StringBuilder
         For Each ID In peopleIDs
            sb.Append(String.Format("'{0}',", ID.ToString))
         Next
         If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)

         Dim cmdText As String = _
         String.Format("SELECT * FROM PersonCredentials WHERE Person_ID IN ({0})", sb.ToString)

         Using dbCommand As DbCommand = GetNewCommand(cmdText, dbConnection, 90)
            Using dReader As DbDataReader = dbCommand.ExecuteReader
               While dReader.Read()
                  returnList.Add(CType(dReader("Credential_ID"), Guid))
               End While
            End Using
         End Using
      End Using

      Return returnList

   End Function

End Class
End Namespace
