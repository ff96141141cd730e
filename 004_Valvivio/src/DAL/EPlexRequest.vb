Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Writes requests for the E-Plex lock server into its queue: one TransactionRequest with the
''' values of the command, its operation in TRANSACTIONS, and one TransactionDevice row (status
''' Created) for each lock, or with DeviceID 0 for the gateway itself. The server answers in the
''' TransactionDevice rows, which EPlexOperation and GatewayEPlexOperation read back.
''' </summary>
Friend Class EPlexRequest

    ''' <summary>
    ''' Queues the operation for the devices (hub number and device ID pairs) in one transaction.
    ''' Returns False when the database cannot be reached.
    ''' </summary>
    Public Shared Function Queue(ByVal operation As Enums.EPlexOperation, ByVal requestedBy As Guid?, ByVal devices As IEnumerable(Of KeyValuePair(Of Integer, Integer)),
                                 ByVal value As Integer, ByVal amount As Integer, ByVal fullProgramming As Boolean) As Boolean
        ' This check runs before any connection is made, so an unreachable database gives False
        ' rather than an exception. The same holds when the connection cannot be opened below.
        If Not DatabaseState.CanConnect Then Return False

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return False

            ' The request, its operation and its device rows are written in one transaction, so an
            ' error in any insert leaves none of them stored.
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    Dim requestID As Integer
                    ' OUTPUT INSERTED returns the ID the database assigned to the new request as a
                    ' single value, which ExecuteScalar reads. The later inserts tie their rows to
                    ' that ID.
                    Using command As DbCommand = GetNewCommand("INSERT INTO TransactionRequest (RequestedBy, RequestDateTime, [Value], Amount, FullProgramming) OUTPUT INSERTED.TransactionRequestID VALUES (@RequestedBy, @RequestDateTime, @Value, @Amount, @FullProgramming)", connection, 90)
                        command.Transaction = transaction
                        command.Parameters.Add(CreateParameterCheckValue("@RequestedBy", DbDataType.UniqueIdentifier, requestedBy))
                        ' The request time is stored in UTC. Each device row below takes its own
                        ' UtcNow, so its time can be slightly later than this one.
                        command.Parameters.Add(CreateParameterWithValue("@RequestDateTime", DbDataType.DateTime, Date.UtcNow))
                        command.Parameters.Add(CreateParameterWithValue("@Value", DbDataType.Int, value))
                        command.Parameters.Add(CreateParameterWithValue("@Amount", DbDataType.Int, amount))
                        command.Parameters.Add(CreateParameterWithValue("@FullProgramming", DbDataType.Bit, fullProgramming))
                        requestID = CInt(command.ExecuteScalar())
                    End Using

                    Using command As DbCommand = GetNewCommand("INSERT INTO TRANSACTIONS (TransactionRequestID, OPERATIONID) VALUES (@TransactionRequestID, @OPERATIONID)", connection, 90)
                        command.Transaction = transaction
                        command.Parameters.Add(CreateParameterWithValue("@TransactionRequestID", DbDataType.Int, requestID))
                        ' The operation is stored as the numeric value of the enum member.
                        command.Parameters.Add(CreateParameterWithValue("@OPERATIONID", DbDataType.Int, CInt(operation)))
                        command.ExecuteNonQuery()
                    End Using

                    ' Key is the hub number and Value is the device ID. An empty sequence still
                    ' commits the request and its operation, with no device rows.
                    For Each device As KeyValuePair(Of Integer, Integer) In devices
                        Using command As DbCommand = GetNewCommand("INSERT INTO TransactionDevice (TransactionRequestID, HubID, DeviceID, TRANSACTIONSTATUSID, TransactionDateTime, ReceiveProgress) VALUES (@TransactionRequestID, @HubID, @DeviceID, @TRANSACTIONSTATUSID, @TransactionDateTime, 0)", connection, 90)
                            command.Transaction = transaction
                            command.Parameters.Add(CreateParameterWithValue("@TransactionRequestID", DbDataType.Int, requestID))
                            command.Parameters.Add(CreateParameterWithValue("@HubID", DbDataType.Int, device.Key))
                            command.Parameters.Add(CreateParameterWithValue("@DeviceID", DbDataType.Int, device.Value))
                            ' Every device row starts with status Created and ReceiveProgress 0.
                            command.Parameters.Add(CreateParameterWithValue("@TRANSACTIONSTATUSID", DbDataType.Int, CInt(EPlexOperationStatus.Created)))
                            command.Parameters.Add(CreateParameterWithValue("@TransactionDateTime", DbDataType.DateTime, Date.UtcNow))
                            command.ExecuteNonQuery()
                        End Using
                    Next

                    transaction.Commit()
                Catch ex As Exception
                    ' The exception text and then its stack trace are logged, each followed by a
                    ' line break. The inserts are then undone and the exception is rethrown, so
                    ' the caller gets the exception instead of False.
                    LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' This line is reached only after the commit.
        Return True
    End Function

End Class
End Namespace
