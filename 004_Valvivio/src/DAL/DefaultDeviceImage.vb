Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports GenericToolBox

Namespace DAL

    Class DefaultDeviceImage

        'Definition of the Update event used in the forms-tables
        Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)

        'Definition of the table and its column
        Private Shared tableName As String = "DefaultDeviceImage"
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

        'Constructor
        Shared Sub New()
            ' Attached once in the shared constructor, so every row added or changed in the shared
            ' table reaches OnRowChanged.
            AddHandler table.RowChanged, AddressOf OnRowChanged
        End Sub

        'Populate method that execute the query, using the connexion information stored in the connection object
        Friend Shared Sub Populate()
            ' No columns means the schema could not be loaded yet; retry here and give up quietly
            ' if it still fails.
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Exit Sub
                End If
            End If

            If DatabaseState.CanConnect Then
                'Declaration of the connection, query, and data adapter if all information are available
                Using connection As DbConnection = GetNewConnection(),
                command As DbCommand = GetNewCommand("SELECT * FROM DefaultDeviceImage ORDER BY Type", connection, 90),
                adapter As DbDataAdapter = GetNewDataAdapter(command, 90)

                    'Try to connect, if the connection failed, assume everything is lost, no point in trying something else
                    Try
                        connection.Open()

                    Catch ex As Exception
                        LogError(ex.ToString())
                        ' The error is swallowed; the open-state check below then skips the fill.
                        DatabaseState.CanConnect = False
                    End Try

                    'Execute the command, load the table with the result.
                    If connection.State = ConnectionState.Open Then
                        ' Fill raises RowChanged for each row it adds or updates, so listeners get
                        ' one notice per row.
                        adapter.Fill(table)
                    End If
                End Using
            End If
        End Sub

        'Return the rows of the table as default device images
        Public Shared Function GetDefaultDeviceImages() As IEnumerable(Of Valvivio.DefaultDeviceImage)
            Populate()
            If table.Columns.Count = 0 Then
                ' Callers get an empty sequence instead of an error when no schema exists.
                Return Enumerable.Empty(Of Valvivio.DefaultDeviceImage)()
            End If

            Return From row As DataRow In ds.Tables(tableName) Select New Valvivio.DefaultDeviceImage(row)
        End Function

        'Pass on the changes of the table after a row has been added or changed
        Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            ' Deletes, commits and rollbacks are not passed on.
            If e.Action = DataRowAction.Add Or e.Action = DataRowAction.Change Then
                RaiseEvent RowChanged(sender, e)
            End If
        End Sub
        Private Shared theAdapter As DbDataAdapter

    End Class

End Namespace
