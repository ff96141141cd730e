' Loads the device status image rows from the database into one shared DataTable and hands them
' out as Valvivio.DeviceStatusImage objects. The table is built when the class initializes, and
' the shared constructor forwards the table's add and change notifications through the RowChanged
' event. Each call to GetDeviceStatusImages refills the table first through Populate, which skips
' the database while the shared CanConnect flag is off.
Namespace DAL
    Friend Class DeviceStatusImage
        Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)
        Private Shared tableName As String = "DeviceStatusImage"
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)
        Private Shared theAdapter As Data.Common.DbDataAdapter

        Shared Sub New()
            AddHandler table.RowChanged, AddressOf OnRowChanged
        End Sub

        Friend Shared Sub Populate()
            ' An empty schema gets one more FillSchema attempt, and if that fails the table is
            ' left untouched.
            If 0 = table.Columns.Count AndAlso Not FillSchema(table) Then
                Exit Sub
            End If

            If DbExtensions.DatabaseState.CanConnect Then
                Using cnnIcon As Data.Common.DbConnection = GetNewConnection()
                    Using cmmDeviceStatusImage As Data.Common.DbCommand = GetNewCommand("SELECT * FROM DeviceStatusImage ORDER BY Status", cnnIcon, 90)
                        Using adtDeviceStatusImage As Data.Common.DbDataAdapter = GetNewDataAdapter(cmmDeviceStatusImage, 90)
                            Try
                                cnnIcon.Open()
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                ' Clearing the shared flag makes later Populate calls skip the
                                ' database entirely.
                                DbExtensions.DatabaseState.CanConnect = False
                            End Try
                            ' When the open fails, the rows already loaded stay as they were.
                            If cnnIcon.State = ConnectionState.Open Then
                                adtDeviceStatusImage.Fill(table)
                            End If
                        End Using
                    End Using
                End Using
            End If
        End Sub

        Public Shared Function GetDeviceStatusImages() As IEnumerable(Of Valvivio.DeviceStatusImage)
            Populate()
            ' With no schema, no rows can be mapped, so an empty sequence is returned.
            If 0 = table.Columns.Count Then
                Return Enumerable.Empty(Of Valvivio.DeviceStatusImage)()
            End If
            ' The query is deferred, so the rows are read only when the caller enumerates the
            ' result.
            Return From row As DataRow In table.Rows
                   Select New Valvivio.DeviceStatusImage(row)
        End Function

        Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            ' Only added and changed rows are forwarded; deletions and other row actions raise
            ' nothing.
            If e.Action = DataRowAction.Add Or e.Action = DataRowAction.Change Then
                RaiseEvent RowChanged(sender, e)
            End If
        End Sub
    End Class
End Namespace
