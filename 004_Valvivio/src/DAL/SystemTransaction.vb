Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    ''' <summary>
    ''' Writes the system log: one SystemTransaction row per logged action, with its objects in
    ''' SystemTransactionItems. Rows are only ever inserted.
    ''' </summary>
    Friend Class SystemTransaction

        ''' <summary>
        ''' The categories the AD agent logs under. Each stands for the transaction type that is
        ''' stored in the Type column, so the log report shows them under that type.
        ''' </summary>
        Friend Enum CategoryName
            UserChanges = SystemTransactionType.Updated
            CredentialChanges = SystemTransactionType.ModifyCredentialSetting
        End Enum

#Region "Properties"

        Private Shared tableName As String = "SystemTransaction"

        ''' <summary>
        ''' The schema is loaded once, when the class is first used. Rows are built on clones, so
        ''' this table itself never holds rows.
        ''' </summary>
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

        Private Const insertSql As String = "INSERT INTO SystemTransaction " &
                                            "(ID, Site_ID, TransactionDate, Type, ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString) " &
                                            "VALUES (@ID, @Site_ID, @TransactionDate, @Type, @ValvivioPrincipal_ID, @Workstation, @DescriptionFormat, @ObjectType, @ObjectString)"

#End Region

#Region "Instance management"

        ''' <summary>
        ''' Returns a detached row with a new ID, stamped now (UTC) with this workstation and the
        ''' current principal, or the default principal when the thread runs under no
        ''' ValvivioPrincipal. Returns Nothing when the schema cannot be read.
        ''' </summary>
        Public Shared Function Create(ByVal type As Integer, ByVal siteID As Guid, ByVal descriptionFormat As String,
                                      ByVal objectType As String, ByVal objectString As String) As DataRow
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

            Dim row As DataRow = table.Clone().NewRow()
            row("ID") = Guid.NewGuid
            row("Site_ID") = If(siteID = Guid.Empty, DBNull.Value, CType(siteID, Object))
            row("TransactionDate") = ConvertDateToUTCDate(Now)
            row("Type") = type
            row("ValvivioPrincipal_ID") = CurrentPrincipalID()
            row("Workstation") = Left(Environment.MachineName, 255)
            row("DescriptionFormat") = If(descriptionFormat, String.Empty)
            row("ObjectType") = Left(If(objectType, String.Empty), 255)
            row("ObjectString") = Left(If(objectString, String.Empty), 255)
            Return row
        End Function

        ''' <summary>
        ''' Inserts the row inside the caller's transaction; the caller commits or rolls back.
        ''' </summary>
        Public Shared Function Save(ByVal row As DataRow, ByVal transaction As DbTransaction) As Integer
            Using command As DbCommand = GetNewCommand(insertSql, transaction.Connection, 90)
                command.Transaction = transaction
                AddParameters(command, row("ID"), row("Site_ID"), row("TransactionDate"), row("Type"), row("ValvivioPrincipal_ID"),
                              row("Workstation"), row("DescriptionFormat"), row("ObjectType"), row("ObjectString"))
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Logs one action on its own connection, outside any transaction. Empty or missing values
        ''' take the defaults of Create: no site, now, the current principal, this workstation.
        ''' When objectID is given it is stored as the transaction's only item. A failed open is
        ''' logged, marks the database unreachable and returns 0.
        ''' </summary>
        Public Shared Function InsertNew(ByVal type As Integer, ByVal objectType As ObjectType, ByVal objectID As Guid, ByVal siteID As Guid,
                                         ByVal transactionDate As DateTime, ByVal principalID As Guid, ByVal workstation As String,
                                         ByVal descriptionFormat As String, ByVal objectString As String) As Integer
            If Not DatabaseState.CanConnect Then Return 0

            Dim logID As Guid = Guid.NewGuid
            Dim result As Integer

            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return 0
                End Try

                Using command As DbCommand = GetNewCommand(insertSql, connection, 90)
                    AddParameters(command, logID,
                                  If(siteID = Guid.Empty, DBNull.Value, CType(siteID, Object)),
                                  If(transactionDate = DateTime.MinValue, ConvertDateToUTCDate(Now), transactionDate),
                                  type,
                                  If(principalID = Guid.Empty, CurrentPrincipalID(), principalID),
                                  Left(If(String.IsNullOrEmpty(workstation), Environment.MachineName, workstation), 255),
                                  If(descriptionFormat, String.Empty),
                                  objectType.ToString,
                                  Left(If(objectString, String.Empty), 255))
                    result = command.ExecuteNonQuery()
                End Using
            End Using

            If objectID <> Guid.Empty Then
                SystemTransactionItems.InsertNew(logID, objectType.ToString, New List(Of Guid) From {objectID})
            End If

            Return result
        End Function

#End Region

#Region "Helpers"

        Private Shared Sub AddParameters(ByVal command As DbCommand, ByVal id As Object, ByVal siteID As Object, ByVal transactionDate As Object,
                                         ByVal type As Object, ByVal principalID As Object, ByVal workstation As Object,
                                         ByVal descriptionFormat As Object, ByVal objectType As Object, ByVal objectString As Object)
            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
            command.Parameters.Add(CreateParameterWithValue("@TransactionDate", DbDataType.DateTime, 8, transactionDate))
            command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, type))
            command.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, principalID))
            command.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, workstation))
            command.Parameters.Add(CreateParameterWithValue("@DescriptionFormat", DbDataType.NVarChar, -1, descriptionFormat))
            command.Parameters.Add(CreateParameterWithValue("@ObjectType", DbDataType.NVarChar, 255, objectType))
            command.Parameters.Add(CreateParameterWithValue("@ObjectString", DbDataType.NVarChar, 255, objectString))
        End Sub

        ''' <summary>
        ''' The logged-in user, or the default principal for work done without one (the agent).
        ''' </summary>
        Private Shared Function CurrentPrincipalID() As Guid
            Dim principal As Global.Valvivio.ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
            Return If(principal IsNot Nothing, principal.ID, Global.Valvivio.ValvivioPrincipal.DefaultPrincipalID)
        End Function

#End Region

    End Class
End Namespace
