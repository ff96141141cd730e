' Keeps an in-memory table of routers, which are the Gateway database rows with IsGateway = 0,
' grouped under their parent gateway's number. Populate fetches one gateway's routers into an
' empty copy of the table. It drops local rows the database no longer returns, then merges only
' the rows whose RowVersion is newer than any held locally. GetRouters runs Populate first and
' then wraps the matching rows in router objects. The shared select command is locked while its
' parameter is set and its connection used, and the shared table is locked while rows are removed
' or merged.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class Router

#Region "Event Handlers"
    Public Shared Event RouterDeleted(row As DataRow)
    Public Shared Event RouterAdded(row As DataRow)
#End Region

#Region "Methods"
    Shared Sub New()
        ' Shared field initializers run before this body, so tableName and theAdapter are already
        ' set here.
        table = CreateTableAndFillSchema(tableName, "Gateway")

        AddHandler Table.RowChanged, AddressOf Row_Changed
        ' Deletions are routed to the same handler, but only Add actions raise an event there.
        AddHandler Table.RowDeleted, AddressOf Row_Changed
    End Sub

    Private Shared Function CreateRouterDataAdapter() As DbDataAdapter
        Dim tmpAdapter As DbDataAdapter = GetNewDataAdapter()

        ' Create a new select command
        Dim tmpSelectCommand As DbCommand = GetNewCommand(90)
        ' ParentNumber ties each router row to the Number of its parent gateway.
        tmpSelectCommand.CommandText = "SELECT * FROM Gateway WHERE IsGateway = 0 AND ParentNumber = @ParentNumber ORDER BY Name"
        tmpSelectCommand.Parameters.Add(CreateParameter("@ParentNumber", DbDataType.Int, 4, "ParentNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        tmpSelectCommand.Connection = GetNewConnection()
        tmpAdapter.SelectCommand = tmpSelectCommand

        ' Create a new delete command
        Dim tmpDeleteCommand As DbCommand = GetNewCommand(90)
        tmpDeleteCommand.CommandText = "sp_deleteGateway"
        tmpDeleteCommand.CommandType = CommandType.StoredProcedure
        tmpDeleteCommand.CommandTimeout = 300
        ' A deleted row only keeps its Original version, so the ID is read from it.
        tmpDeleteCommand.Parameters.Add(CreateParameter("@gatewayID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        tmpAdapter.DeleteCommand = tmpDeleteCommand

        Return tmpAdapter
    End Function

    Public Shared Sub Populate(g As Global.Valvivio.Gateway, Optional KeepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        ' get only the data relative to the provided gateway ID
        Dim gateway = g

        ' The flag is cleared when the connection fails to open, so later calls return at once and
        ' leave the cached rows as they are.
        If Not DatabaseState.CanConnect Then
            Exit Sub
        End If

        ' load the schema if necessary
        If (table.Columns.Count = 0) Then
            If Not FillSchema(table) Then
                Exit Sub
            End If
        End If

        ' populate an empty table with the new data
        Dim tmpTable As DataTable = ds.Tables(tableName).Clone()
        ' Fill goes into an empty clone, so the shared rows stay untouched until the merge below.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ParentNumber").Value = gateway.Number

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ' an error occur, give up
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(tmpTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' This query is lazy and is evaluated again at each use, so the max row version and the
        ' lookup below no longer see rows removed in the next loop.
        Dim selectedRows = ds.Tables(tableName).AsEnumerable.Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row.Item("ParentNumber"), gateway.Number))

        ' ToArray takes a snapshot, because removing rows while enumerating the live query would
        ' fail.
        For Each row In selectedRows.ToArray
            ' remove items that were not refreshed (deleted from database)
            If tmpTable.Rows.Find(row.Item("ID")) Is Nothing Then
                ' Locally added rows are not yet in the database, so they are kept rather than
                ' treated as deleted.
                If row.RowState <> DataRowState.Added Then
                    RaiseEvent RouterDeleted(row)
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            End If
        Next

        ' merge the new data with the existing one
        Dim oldRowVersion As Long = Common.GetMaxRowVersion(selectedRows)

        ' For example, with a local maximum of 500 and fetched versions 480, 500 and 510, only the
        ' 510 row is merged.
        Dim newData = New List(Of DataRow)(tmpTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), oldRowVersion) > 0))
        Dim unchangedRows As New List(Of DataRow)

        For Each newRow In newData.ToArray
            Dim oldRow = selectedRows.FirstOrDefault(Function(x) Object.Equals(x.Item("ID"), newRow.Item("ID")))

            If oldRow IsNot Nothing Then
                ' if the row is not modified but was modified in the database
                If KeepChanges AndAlso oldRow.RowState = DataRowState.Unchanged Then
                    unchangedRows.Add(newRow)
                    newData.Remove(newRow)
                End If
            End If

        Next

        SyncLock ds.Tables(tableName)
            If unchangedRows.Count > 0 Then
                ds.Merge(unchangedRows.ToArray, False, MissingSchemaAction.Ignore)
            End If

            If newData.Count > 0 Then
                ds.Merge(newData.ToArray, KeepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock

    End Sub


    Public Shared Function GetRouters(Gateway As Global.Valvivio.Gateway) As IEnumerable(Of Valvivio.Router)
        ' get the data for that gateway
        Populate(Gateway)

        ' No columns means Populate never loaded a schema, for example because the database is
        ' unreachable.
        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.Router)()
        End If

        ' The query is deferred, so each enumeration builds new router objects from the current
        ' rows.
        Return ds.Tables(tableName).Rows.Cast(Of Object).Where(
            Function(row)
                Return DirectCast(row, DataRow).RowState <> DataRowState.Deleted AndAlso row("ParentNumber") = Gateway.Number
            End Function).Select(
            Function(row)
                Return New Valvivio.Router(row, Gateway)
            End Function)
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

#End Region

#Region "Find functions"
    Public Overloads Shared Function Find(Name As String) As DataRow
        ' Searches every parent's routers and returns the first row with that name, or Nothing.
        Return ds.Tables(tableName).Rows.Cast(Of DataRow).FirstOrDefault(Function(x) x.RowState <> DataRowState.Deleted AndAlso Object.Equals(x("Name"), Name))
    End Function
#End Region

#Region "Event Handlers"

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Add
                ' Rows created locally have no Original version, so only rows that arrive already
                ' carrying one raise RouterAdded.
                If e.Row.HasVersion(DataRowVersion.Original) Then
                    RaiseEvent RouterAdded(e.Row)
                End If
            Case Else
        End Select
    End Sub

#End Region

#Region "Members"

    Private Shared tableName As String = "Router"
    Private Shared theAdapter As DbDataAdapter = CreateRouterDataAdapter()
    Private Shared table As DataTable

#End Region

End Class
End Namespace
