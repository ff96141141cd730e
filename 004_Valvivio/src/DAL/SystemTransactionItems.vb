' Writes the items of a system transaction into the SystemTransactionItems table. Each item links
' a transaction ID to an object ID, with a type and a list position. Rows can be built detached
' from a clone of the cached table schema and then saved inside a caller's transaction. A whole
' list of IDs can also be inserted at once on a fresh connection. The class also builds a data
' adapter whose insert command calls a stored procedure.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    Friend Class SystemTransactionItems

#Region "Properties"

        Private Shared tableName As String = "SystemTransactionItems"

        ''' <summary>
        ''' Filled once for the whole class. Create clones it, so the rows it builds get these
        ''' columns without ever being added to this table.
        ''' </summary>
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

#End Region

#Region "Database access"

        ''' <summary>
        ''' Builds an adapter whose insert runs the InsertSystemTransactionItems stored procedure.
        ''' Each parameter is mapped to the same-named column of the row's current version.
        ''' </summary>
        Private Shared Function CreateSystemTransactionDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = GetNewDataAdapter()

            Dim insertCommand As DbCommand
            Dim selectCommand As DbCommand = GetNewCommand(90)
            insertCommand = GetNewCommand(90)

            selectCommand.CommandText = "SELECT TOP 1 FROM SystemTransactionItems"
            selectCommand.Connection = GetNewConnectionNoSQLServerCheck()

            adapter.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertSystemTransactionItems"
            insertCommand.CommandType = CommandType.StoredProcedure

            ' The sizes 16 and 4 match the byte widths of a GUID and a 32-bit integer.
            insertCommand.Parameters.Add(CreateParameter("@SystemTransaction_ID", DbDataType.UniqueIdentifier, 16,
                "SystemTransaction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID",
                DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.NVarChar, 255, "Type",
                DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ListPosition", DbDataType.Int, 4, "ListPosition",
                DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.InsertCommand = insertCommand

            Return adapter
        End Function

#End Region

#Region "Instance management"

        Public Shared Function Create(ByVal systemTransactionID As Guid, ByVal type As String, ByVal objectID As Guid, _
            ByVal listPosition As Integer) As DataRow

            ' Clone copies only the structure, not the data, so the row comes from a private empty
            ' table. NewRow does not add it to that table, so the caller gets a detached row.
            Dim table As DataTable = SystemTransactionItems.table.Clone()

            Dim row As DataRow = table.NewRow()

            row("SystemTransaction_ID") = systemTransactionID
            row("Type") = type
            row("ObjectID") = objectID
            row("ListPosition") = listPosition

            Return row
        End Function

        ''' <summary>
        ''' Inserts one row built by Create. The command joins the caller's transaction and uses its
        ''' connection, so the caller owns the commit or rollback and the connection must already be
        ''' open. Returns the affected row count reported by ExecuteNonQuery.
        ''' </summary>
        Public Shared Function Save(ByVal itemRow As DataRow, _
            ByVal transaction As DbTransaction) As Integer

            Dim insertSql As String = "INSERT INTO SystemTransactionItems " & _
                                      "(SystemTransaction_ID, ObjectID, Type, ListPosition) " & _
                                      "VALUES (@SystemTransaction_ID, @ObjectID, @Type, @ListPosition)"

            Using command As DbCommand = GetNewCommand(insertSql, transaction.Connection, 90)
                command.Transaction = transaction
                command.Parameters.Add(CreateParameterWithValue("@SystemTransaction_ID", DbDataType.UniqueIdentifier, 16, itemRow("SystemTransaction_ID")))
                command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.NVarChar, 255, itemRow("Type")))
                command.Parameters.Add(CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, itemRow("ObjectID")))
                command.Parameters.Add(CreateParameterWithValue("@ListPosition", DbDataType.Int, 4, itemRow("ListPosition")))
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function InsertNew(ByVal logID As Guid, ByVal type As String, ByVal IDs As List(Of Guid)) As Integer

            Dim rowCount As Integer
            ' Starts at -1 because it is incremented before each insert, so positions run from 0.
            ' A list of three IDs gets ListPosition 0, 1 and 2 in list order.
            Dim referenceIndex As Integer = -1

            Dim insertSql As String = "INSERT INTO SystemTransactionItems " & _
                                      "(SystemTransaction_ID, ObjectID, Type, ListPosition) " & _
                                      "VALUES (@SystemTransaction_ID, @ObjectID, @Type, @ListPosition)"

            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                ' If the connection cannot open, the error is logged, DatabaseState.CanConnect is
                ' set to False and 0 is returned with nothing inserted.
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return 0
                End Try
                For Each itemID As Guid In IDs
                    referenceIndex += 1
                    ' Each ID gets its own command on the one open connection. Every row carries
                    ' the same logID and type.
                    Using command As DbCommand = GetNewCommand(insertSql, connection, 90)
                        command.Parameters.Add(CreateParameterWithValue("@SystemTransaction_ID", DbDataType.UniqueIdentifier, 16, logID))
                        command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.NVarChar, 255, type))
                        command.Parameters.Add(CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, itemID))
                        command.Parameters.Add(CreateParameterWithValue("@ListPosition", DbDataType.Int, 4, referenceIndex))
                        rowCount = command.ExecuteNonQuery
                    End Using
                Next
            End Using
            ' Holds the count from the latest insert only. An empty IDs list runs no insert and
            ' yields 0.
            Return rowCount
        End Function

#End Region

    End Class

End Namespace
