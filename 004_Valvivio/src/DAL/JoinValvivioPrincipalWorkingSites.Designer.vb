Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinValvivioPrincipalWorkingSites

#Region "Repository Table Items"

   Protected Shared tableName As String = "ValvivioPrincipalWorkingSites"
   Private Shared table As DataTable
   Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

   Friend Shared Event WorkingSiteAddedToUser(ByVal joinRow As DataRow, ByVal siteRow As DataRow)
   Friend Shared Event WorkingSiteRemovedFromUser(ByVal row As DataRow)

#End Region

#Region "Constructors"

   Shared Sub New()

      table = CreateTableAndFillSchema(tableName)

   End Sub

   Private Shared Function CreateDataAdapter() As DbDataAdapter

      'Instantiate the DataAdapter to be returned
      Dim theDataAdapter As DbDataAdapter = GetNewDataAdapter()

      'Instantiate the Commands
      Dim selectCommand As DbCommand = GetNewCommand(90)
      Dim insertCommand As DbCommand = GetNewCommand(90)
      Dim deleteCommand As DbCommand = GetNewCommand(90)

#Region "Select Command"

      selectCommand.CommandText = "SELECT * FROM ValvivioPrincipalWorkingSites WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND Session_ID = @Session_ID"

      'Set up parameters
      selectCommand.Connection = GetNewConnection()
      selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      selectCommand.Parameters.Add(CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))

      'Add Select Command to DataAdapter
      theDataAdapter.SelectCommand = selectCommand

#End Region

#Region "Insert Command"

      insertCommand.CommandText = "InsertValvivioPrincipalWorkingSites"
      insertCommand.CommandType = CommandType.StoredProcedure

      'Set up parameters
      insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

      'Add Insert Command to DataAdapter
      theDataAdapter.InsertCommand = insertCommand

#End Region

#Region "Delete Command"

      deleteCommand.CommandText = "DELETE FROM ValvivioPrincipalWorkingSites WHERE ValvivioPrincipal_ID = @Original_ValvivioPrincipal_ID AND Site_ID = @Original_Site_ID"

      'Set up parameters
      deleteCommand.Parameters.Add(CreateParameter("@Original_ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      deleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))

      'Add Delete Command to DataAdapter
      theDataAdapter.DeleteCommand = deleteCommand

#End Region

      Return theDataAdapter

   End Function

#End Region

   Public Shared Function GetEnrolledSiteCount(ByVal principalID As Guid) As Integer

      Dim numEnrolledSites As Integer

      Using dbConnection As DbConnection = GetNewConnectionNoSQLServerCheck()
         Using dbCommand As DbCommand = GetNewCommand("Select Count(*) As NumEnrolledSites From ValvivioPrincipalSites Where ValvivioPrincipal_ID = @ValvivioPrincipal_ID", dbConnection, 90)

            'Set the Parameter Values
            dbCommand.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", principalID))

            'Open the Connection
            If Not OpenConnection(dbConnection) Then Return 0

            'Execute the query
            Try

               Using dReader As DbDataReader = dbCommand.ExecuteReader
                  If dReader.HasRows Then
                     While dReader.Read()
                        numEnrolledSites = CInt(dReader("NumEnrolledSites"))
                     End While
                  End If
               End Using

            Catch ex As Exception
               ErrorManagement.LogError(ex.ToString)
            End Try

         End Using
      End Using

      Return numEnrolledSites

   End Function

   Public Shared Sub SetWorkingSites(ByVal principalID As Guid, ByVal sessionID As Guid, ByVal siteIDs As List(Of Guid))

      Using dbConnection As DbConnection = GetNewConnectionNoSQLServerCheck()
         Dim dbTransaction As DbTransaction = Nothing

         'Delete existing Working Sites
         Using dbCommand As DbCommand = GetNewCommand("Delete From ValvivioPrincipalWorkingSites Where ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND Session_ID = @Session_ID", dbConnection, 90)

            'Set the Parameter Values
            dbCommand.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", principalID))
            dbCommand.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", sessionID))

            'Open the Connection
            If Not OpenConnection(dbConnection) Then Return
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction

            'Execute the query
            Try

               dbCommand.ExecuteNonQuery()

            Catch ex As Exception
               ErrorManagement.LogError(ex.ToString)
               Return
            End Try

         End Using

         'Enroll the Site
         If siteIDs IsNot Nothing AndAlso siteIDs.Count > 0 Then

            'Create the Query
            Dim queryBuilder As New Text.StringBuilder
            For Each ID In siteIDs
               queryBuilder.AppendLine(String.Format("INSERT INTO ValvivioPrincipalWorkingSites (ValvivioPrincipal_ID, Site_ID, Session_ID) VALUES (@ValvivioPrincipal_ID,'{0}', @Session_ID)", ID.ToString))
            Next

            'Commit the Enrollment
            Using dbCommand As DbCommand = GetNewCommand(queryBuilder.ToString, dbConnection, 90)

               'Set the Parameter Values
               dbCommand.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", principalID))
               dbCommand.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", sessionID))

               dbCommand.Transaction = dbTransaction

               'Execute the query
               Try

                  dbCommand.ExecuteNonQuery()

               Catch ex As Exception
                  ErrorManagement.LogError(ex.ToString)
                  Return
               End Try

            End Using

         End If

         dbTransaction.Commit()

      End Using

   End Sub

   Public Shared Sub InitializeWorkingSitesTable(ByVal principalID As Guid, ByVal sessionID As Guid, ByVal siteIDs As List(Of Guid))

      'Check the siteIDs First.  If they are supplied, then Set Working Sites
      If siteIDs IsNot Nothing AndAlso siteIDs.Count > 0 Then
         SetWorkingSites(principalID, sessionID, siteIDs)
      Else

         'Build Insert Statement
         Dim sbCommand As New Text.StringBuilder
         sbCommand.AppendLine("INSERT INTO ValvivioPrincipalWorkingSites (ValvivioPrincipal_ID, Site_ID, Session_ID) ")
         sbCommand.AppendLine("Select @ValvivioPrincipal_ID, Site_ID, @Session_ID From ValvivioPrincipalSites ")
         sbCommand.AppendLine("Where ValvivioPrincipalSites.ValvivioPrincipal_ID = @ValvivioPrincipal_ID ")

         'Execute scalar command
         Using dbConnection As DbConnection = GetNewConnectionNoSQLServerCheck()
            Using dbCommand As DbCommand = GetNewCommand(sbCommand.ToString, dbConnection, 90)

               'Set the Parameters values
               dbCommand.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", principalID))
               dbCommand.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", sessionID))

               'Open the Connection
               If Not OpenConnection(dbConnection) Then Return

               'Execute the Query
               Try

                  dbCommand.ExecuteNonQuery()

               Catch ex As Exception
                  ErrorManagement.LogError(ex.ToString)
               End Try

            End Using
         End Using
      End If

   End Sub

   Public Shared Sub CleanOrphanedWorkingSites()

      ' Modify query to exclude active sessions instead of clearing all previous sessions.
      Dim sqlDeleteOrphanedSites As String = _
         "DELETE FROM ValvivioPrincipalWorkingSites " & _
          "WHERE ValvivioPrincipal_ID NOT IN (SELECT Owner_ID FROM AvailableLicenses " & _
                                  "WHERE Owner_ID = ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID)"

      Using dbConnection As DbConnection = GetNewConnectionNoSQLServerCheck()
         Using dbCommand As DbCommand = GetNewCommand(sqlDeleteOrphanedSites, dbConnection, 90)
            If OpenConnection(dbConnection) Then
               Try
                  dbCommand.ExecuteNonQuery()
               Catch ex As Exception
                  ErrorManagement.LogError(ex.ToString)
               End Try
            End If
         End Using
      End Using

   End Sub

   Public Shared Function Create(ByVal principalID As Guid, ByVal siteID As Guid) As DataRow

      Dim row As DataRow = ds.Tables(tableName).NewRow

      row("ValvivioPrincipal_ID") = principalID
      row("Site_ID") = siteID

      Return row

   End Function

   Public Overloads Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

      If row.RowState = DataRowState.Detached Then Common.AddRow(row, tableName, False)

      Common.Save(row, theAdapter, transaction)

   End Sub

   Public Overloads Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

      For Each row As DataRow In rows
         If row.RowState = DataRowState.Detached AndAlso _
            Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
      Next

      Common.Save(rows, theAdapter, transaction)

   End Sub

   Public Overloads Shared Sub AcceptChanges(ByVal row As DataRow)

      Common.AcceptChanges(row)

   End Sub

   Public Overloads Shared Sub AcceptChanges(ByVal rows() As DataRow)

      Common.AcceptChanges(rows)

   End Sub

   Public Overloads Shared Sub RejectChanges(ByVal row As DataRow)

      row.RejectChanges()

   End Sub

   Public Overloads Shared Sub RejectChanges(ByVal rows() As DataRow)

      For Each row As DataRow In rows
         row.RejectChanges()
      Next

   End Sub

   Public Overloads Shared Function Find(ByVal principalID As Guid, ByVal siteID As Guid) As DataRow
      Return ds.Tables(tableName).Rows.Find(New Object() {principalID, siteID})
   End Function

   Public Overloads Shared Function Find(ByVal principalID As Guid, ByVal sessionID As Guid, ByVal siteID As Guid) As DataRow
      Return ds.Tables(tableName).Rows.Find(New Object() {principalID, sessionID, siteID})
   End Function

End Class
End Namespace
