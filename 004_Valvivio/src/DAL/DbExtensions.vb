' Binds a data adapter's insert, update and delete commands to a connection or transaction,
' unbinds them again, and fills a DataTable from a command. SetupCommands and ClearCommands touch
' only those three commands and leave SelectCommand as it is. FillTable opens its own connection
' for each call and uses the module-wide DatabaseState tracker as a gate. A failed open sets
' CanConnect to False, and later FillTable calls then do nothing until CanConnect is True again.
Imports System.Data.Common

Namespace DAL
Public Module DbExtensions
    ''' <summary>
    ''' Module-level, so every FillTable call shares it.
    ''' </summary>
    Public WithEvents DatabaseState As DatabaseStateTracker = New DatabaseStateTracker

    ''' <summary>
    ''' The connection comes from the transaction so the commands run inside it. Insert and update
    ''' timeouts are forced to 90 seconds. The delete timeout is only raised, so 30 becomes 90 and
    ''' 300 stays 300.
    ''' </summary>
    Public Sub SetupCommands(ByVal adapter As DbDataAdapter, ByVal transaction As DbTransaction)
        Dim oConn As DbConnection = transaction.Connection

        If Not (adapter.InsertCommand Is Nothing) Then
            adapter.InsertCommand.Connection = oConn
            adapter.InsertCommand.Transaction = transaction
            adapter.InsertCommand.CommandTimeout = 90
        End If

        If Not (adapter.UpdateCommand Is Nothing) Then
            adapter.UpdateCommand.Connection = oConn
            adapter.UpdateCommand.Transaction = transaction
            adapter.UpdateCommand.CommandTimeout = 90
        End If

        If Not (adapter.DeleteCommand Is Nothing) Then
            adapter.DeleteCommand.Connection = oConn
            adapter.DeleteCommand.Transaction = transaction

            If adapter.DeleteCommand.CommandTimeout < 90 Then
                adapter.DeleteCommand.CommandTimeout = 90
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same timeout rules as the transaction overload, but any Transaction already set on the
    ''' commands is left in place.
    ''' </summary>
    Public Sub SetupCommands(ByVal adapter As DbDataAdapter, ByVal conn As DbConnection)
        If Not (adapter.InsertCommand Is Nothing) Then
            adapter.InsertCommand.Connection = conn
            adapter.InsertCommand.CommandTimeout = 90
        End If

        If Not (adapter.UpdateCommand Is Nothing) Then
            adapter.UpdateCommand.Connection = conn
            adapter.UpdateCommand.CommandTimeout = 90
        End If

        If Not (adapter.DeleteCommand Is Nothing) Then
            adapter.DeleteCommand.Connection = conn

            If adapter.DeleteCommand.CommandTimeout < 90 Then
                adapter.DeleteCommand.CommandTimeout = 90
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the connection and transaction that SetupCommands attached to the three commands.
    ''' </summary>
    Public Sub ClearCommands(ByVal adapter As DbDataAdapter)
        If Not (adapter.InsertCommand Is Nothing) Then
            adapter.InsertCommand.Connection = Nothing
            adapter.InsertCommand.Transaction = Nothing
        End If

        If Not (adapter.UpdateCommand Is Nothing) Then
            adapter.UpdateCommand.Connection = Nothing
            adapter.UpdateCommand.Transaction = Nothing
        End If

        If Not (adapter.DeleteCommand Is Nothing) Then
            adapter.DeleteCommand.Connection = Nothing
            adapter.DeleteCommand.Transaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' On an open failure the table is left unchanged and no exception reaches the caller.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Friend Sub FillTable(ByVal command As DbCommand, ByVal table As DataTable)
        If DatabaseState.CanConnect Then
            Using conn As DbConnection = Common.GetNewConnection()
                command.Connection = conn

                Using adapter As DbDataAdapter = Common.GetNewDataAdapter(command, 90)
                    '' open using connection only and manually control opened state
                    '' to allow adapter to close upon completion, but also stay open if it was already opened
                    Try
                        conn.Open()
                    Catch ex As Exception
                        ' The failure is only logged, and clearing CanConnect makes later
                        ' FillTable calls skip the database.
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    '' attempt to quickly load the data
                    table.BeginLoadData()
                    ' BeginLoadData suspends notifications, index upkeep and constraints while
                    ' loading. Finally guarantees EndLoadData restores them even if Fill throws.
                    Try
                        adapter.Fill(table)
                    Finally
                        table.EndLoadData()
                    End Try
                End Using

                ' Detaches the command from the connection that End Using is about to dispose.
                command.Connection = Nothing
            End Using
        End If
    End Sub
End Module
End Namespace
