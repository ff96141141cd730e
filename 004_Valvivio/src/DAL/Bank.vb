' Keeps the Bank rows of the shared dataset table Common.ds.Tables("Bank") in step with the
' database, one site at a time, and sends local edits back through one shared data adapter. The
' shared constructor builds that adapter (a site-filtered select plus stored procedures for
' insert, update and delete) and reads the table schema. Populate fills a scratch copy from the
' database, removes local rows the query no longer returns, and merges in only rows whose
' RowVersion is newer than any held locally, raising events so listeners can follow additions and
' removals. The remaining members hand row work to Common or run small direct queries.
Imports System.Data.Common
Imports Valvivio.Design
Imports System.Security.Principal

Namespace DAL

    ''' <summary>
    ''' Every member is Shared, so all callers use the same adapter and the same dataset table, and
    ''' Populate locks that table around its removals and merges.
    ''' </summary>
    Friend Class Bank

        ''' <summary>
        ''' Raised by Populate for a fetched row whose ID has no local counterpart, before the row
        ''' is merged into the dataset.
        ''' </summary>
        Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised by Populate with the row's ID just before that row is removed from the local
        ''' table.
        ''' </summary>
        Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)

        ''' <summary>
        ''' Raised during partial repopulation for a modified ID that the site query did not return
        ''' but that exists locally and is not a newly added row.
        ''' </summary>
        Public Shared Event ModifiedRowDeletedEvent(ByVal id As Guid)

        Private Const tableName As String = "Bank"

        ''' <summary>
        ''' Holds the schema only; Populate and GetBanks check its column count to tell whether the
        ''' schema was read, while the rows themselves live in Common.ds.
        ''' </summary>
        Private Shared table As DataTable
        Private Shared theAdapter As DbDataAdapter

        Shared Sub New()
            theAdapter = CreateDataAdapter()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateDataAdapter() As DbDataAdapter

            Dim da As DbDataAdapter = Common.GetNewDataAdapter
            Dim selCmd As DbCommand = Common.GetNewCommand(90)
            Dim insCmd As DbCommand = Common.GetNewCommand(90)
            Dim updCmd As DbCommand = Common.GetNewCommand(90)
            Dim delCmd As DbCommand = Common.GetNewCommand(90)

            With selCmd
                .CommandText = "SELECT * FROM Bank WHERE Site_ID = @Site_ID AND Deleted = 0 Order By [Name] ASC"
                .Connection = Common.GetNewConnection
                .Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            End With
            da.SelectCommand = selCmd

            With insCmd
                .CommandText = "InsertBank"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            End With
            da.InsertCommand = insCmd

            With updCmd
                .CommandText = "UpdateBank"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
                ' These two parameters take the row's Original version rather than Current, so
                ' UpdateBank receives the key and RowVersion the row had when it was last loaded
                ' or accepted, even if the ID or other values were edited since.
                .Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
                .Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            End With
            da.UpdateCommand = updCmd

            With delCmd
                .CommandText = "sp_deleteBank"
                .CommandType = CommandType.StoredProcedure
                ' Overrides the 90-second timeout passed to GetNewCommand, for the delete
                ' procedure only.
                .CommandTimeout = 300
                .Parameters.Add(Common.CreateParameter("@bankID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
                ' Has no source column, so its value never comes from the row; Delete sets it
                ' before each row is marked for deletion.
                .Parameters.Add(Common.CreateParameter("@principalID", Enums.DbDataType.UniqueIdentifier, 16))
            End With
            da.DeleteCommand = delCmd

            Return da
        End Function

        ''' <summary>
        ''' With keepChanges False, fetched rows are merged over local values; with keepChanges
        ''' True, rows edited locally keep their current values, and modifiedIDs names rows edited
        ''' locally that may have vanished from the site query.
        ''' </summary>
        Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            ' A failed connection below clears CanConnect, so later calls return here without
            ' touching the local table.
            If DbExtensions.DatabaseState.CanConnect = False Then Return
            ' Retries the schema read when the shared constructor came back with no columns; if it
            ' fails again nothing is loaded.
            If table.Columns.Count = 0 AndAlso Common.FillSchema(table) = False Then Return

            'First the data has to be obtained from the SQL.
            Dim dt As DataTable = Common.ds.Tables(tableName).Clone
            ' The select command, its @Site_ID parameter and its connection are shared, so the
            ' lock stops two callers from swapping the site ID or opening the same connection at
            ' once.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return
                End Try
                Try
                    ' The Finally closes the connection even when Fill throws; the exception
                    ' itself still propagates to the caller.
                    theAdapter.Fill(dt)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' The query is deferred: ToArray below takes a snapshot before rows are removed, while
            ' the later uses at the row-version and old-row steps run it again and so see only the
            ' rows that survived removal.
            Dim rowsToRemove As IEnumerable(Of DataRow) = From row As DataRow In Common.ds.Tables(tableName) _
                Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row.Item("Site_ID"), siteID)

            'Deal with partial repopulation fix
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim queryAppend As New Text.StringBuilder
                For Each id As Guid In modifiedIDs
                    Dim modifiedRow As DataRow = Find(id)
                    ' Picks IDs the site query did not return (for instance a bank now flagged
                    ' Deleted in the database) that are still held locally and are not Added,
                    ' since Added rows do not exist in the database yet.
                    If dt.Rows.Find(id) Is Nothing AndAlso modifiedRow IsNot Nothing AndAlso _
                        modifiedRow.RowState <> DataRowState.Added Then
                        ' Builds a quoted, comma-separated list; two IDs give 'id1','id2', and the
                        ' Remove below drops the trailing comma.
                        queryAppend.Append(String.Format("'{0}',", id.ToString))
                        RaiseEvent ModifiedRowDeletedEvent(id)
                    End If
                Next
                If queryAppend.Length > 0 Then
                    queryAppend.Remove(queryAppend.Length - 1, 1)
                    Using cn1 As DbConnection = Common.GetNewConnection()
                        ' This query filters neither on Deleted nor on Site_ID, so rows flagged
                        ' Deleted come back into dt and are kept locally instead of being removed.
                        Using da As DbDataAdapter = Common.GetNewDataAdapter(String.Format("SELECT * FROM Bank WHERE ID IN ({0})", queryAppend.ToString), cn1, 90)
                            Try
                                cn1.Open()
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                DbExtensions.DatabaseState.CanConnect = False
                                ' Returning here leaves the local table unchanged, because
                                ' removals and merges happen only after this point.
                                Return
                            End Try
                            da.Fill(dt)
                        End Using
                    End Using
                End If
            End If
            'End of partial repopulation fix

            SyncLock Common.ds.Tables(tableName)
                For Each r As DataRow In rowsToRemove.ToArray()
                    ' Rows.Find works because Clone copied the primary key. Rows.Remove detaches
                    ' the row outright instead of marking it Deleted, so nothing is sent to the
                    ' database for it on a later save.
                    If dt.Rows.Find(r("ID")) Is Nothing Then
                        RaiseEvent RowDeletedEvent(r("ID"), New System.EventArgs)
                        Common.ds.Tables(tableName).Rows.Remove(r)
                    End If
                Next
            End SyncLock

            ' Only fetched rows newer than the local maximum are merged; with a local maximum of
            ' 500 and fetched versions 480, 501 and 510, changedRows holds the rows at 501 and
            ' 510.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(rowsToRemove)
            Dim changedRows As New List(Of DataRow)(From row As DataRow In dt Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)

            'Modified -> -rowVersion;  DatabaseVersion <- +rowVersion;
            Dim moreCurrentChanges As New List(Of DataRow)
            For Each r As DataRow In changedRows.ToArray
                ' Matches by ID against the rows that survived removal; no match means the bank is
                ' new to this table.
                Dim oldRow As DataRow = (From row As DataRow In rowsToRemove Where Object.Equals(row.Item("ID"), r.Item("ID"))).FirstOrDefault()
                If oldRow Is Nothing Then
                    RaiseEvent RowAddedEvent(r, New System.EventArgs)
                ElseIf keepChanges AndAlso oldRow.RowState = DataRowState.Unchanged Then
                    moreCurrentChanges.Add(r)
                    changedRows.Remove(r)
                End If
            Next

            'Use this as semaphore ...
            SyncLock Common.ds.Tables(tableName)
                If moreCurrentChanges.Count > 0 Then
                    ' preserveChanges False overwrites both current and original values of the
                    ' matching rows with the fetched ones.
                    Common.ds.Merge(moreCurrentChanges.ToArray, False, MissingSchemaAction.Ignore)
                End If

                If changedRows.Count > 0 Then
                    ' With keepChanges True, DataSet.Merge keeps the local current values and
                    ' stores the fetched values as the original version, so a later UpdateBank
                    ' receives the newer RowVersion as @Original_RowVersion.
                    Common.ds.Merge(changedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock

            'Deal with partial repopulation errors
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

                ' This uses And rather than AndAlso, so both conditions are evaluated for every
                ' row that is not in the Deleted state.
                Dim modifiedDeletedRows As IEnumerable(Of Object) = From row In Common.ds.Tables(tableName).Rows.Cast(Of Object)() _
                    Where row.RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(row("ID")) And row("Deleted") = True)

                ' Modified rows that arrived flagged Deleted are shown as not deleted again, and
                ' the assignment changes each row's current value.
                For Each row As DataRow In modifiedDeletedRows
                    row("Deleted") = False
                Next
            End If
            'End of partial repopulation fix

        End Sub

        ''' <summary>
        ''' Calls Populate without keepChanges on every call, so existing local rows take the
        ''' fetched database values. The result is a lazy query, so each enumeration builds new Bank
        ''' objects from whatever rows the table holds at that moment.
        ''' </summary>
        Public Shared Function GetBanks(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.Bank)

            Populate(site.ID)
            ' Returns an empty sequence when no schema could be read, because the filter below
            ' needs the Site_ID column.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.Bank)

            Return From row As DataRow In Common.ds.Tables(tableName) _
                Where row.RowState <> DataRowState.Deleted AndAlso row.Item("Site_ID") = site.ID _
                Select New Valvivio.Bank(row, site)

        End Function

        Public Shared Function Create() As DataRow
            ' Passes the Deleted column and the value False to Common.CreateRow, which builds the
            ' new row for this table.
            Return Common.CreateRow(tableName, "Deleted", False)
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            Common.AddRow(row, tableName, True)
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)
            ' The current principal must be a ValvivioPrincipal, or the cast throws. The value
            ' stays on the shared delete command until the next Delete call, so a later save sends
            ' the principal from the most recent call.
            theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            ' The principal ID must be on the shared command before the row is marked, since the
            ' adapter reads it only when the delete is saved.
            Common.DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, transaction As DbTransaction)
            ' Both Save overloads use the shared adapter, so they run the commands built in
            ' CreateDataAdapter together with the principal ID set by the most recent Delete.
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(ByVal rows As DataRow(), transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows As DataRow())
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Searches the whole local table by primary key, across all sites, and returns Nothing
        ''' when the ID is absent.
        ''' </summary>
        Public Shared Function Find(ByVal id As Guid) As DataRow
            Return Common.ds.Tables(tableName).Rows.Find(id)
        End Function

        Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
        End Function

        ''' <summary>
        ''' Reads the flag straight from the database, bypassing the local table; it returns False
        ''' both when no row has the ID and when the connection cannot be opened.
        ''' </summary>
        Public Shared Function BankHasBeenDeleted(ByVal id As Guid) As Boolean
            Using cn As DbConnection = Common.GetNewConnection
                Using cmd As DbCommand = Common.GetNewCommand("SELECT [Deleted] FROM [Bank] WHERE [ID] = @ID", cn, 90)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", id))
                    Try
                        cn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try

                    ' CloseConnection ties the connection's lifetime to the reader, and SingleRow
                    ' asks for at most one row since ID selects a single bank.
                    Using dr As DbDataReader = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow Or System.Data.CommandBehavior.CloseConnection)
                        If dr.Read Then
                            Return CType(dr("Deleted"), Boolean)
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns True when at least one non-deleted panel of type CA150EVKX is linked to the bank
        ''' through an ECU row. When CanConnect is already False it returns Nothing, which becomes
        ''' False as a Boolean.
        ''' </summary>
        Public Shared Function BankHasKonePanel(ByVal b As Valvivio.Bank) As Boolean
            Dim result As Boolean = False
            If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing
            Using cn As DbConnection = Common.GetNewConnection()
                Dim sqlString As String = "SELECT TOP 1 ECU.Panel_ID FROM ECU INNER JOIN Panel ON Panel.ID = ECU.Panel_ID WHERE Panel.Deleted = 0 AND Bank_ID = @Bank_ID AND Panel.Type = @KoneType "
                Using cmd As DbCommand = Common.GetNewCommand(sqlString, cn, 90)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, b.ID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@KoneType", Enums.DbDataType.Int, 4, Enums.PanelType.CA150EVKX))
                    Try
                        cn.Open()
                    Catch Exception As Exception
                        ErrorManagement.LogError(Exception.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        Return reader.HasRows
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Mirrors BankHasKonePanel with the type test inverted, so it looks for any non-deleted
        ''' panel of another type; one bank can make both functions return True.
        ''' </summary>
        Public Shared Function BankHasValvivioPanel(ByVal b As Valvivio.Bank) As Boolean
            Dim result As Boolean = False
            If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing
            Using cn As DbConnection = Common.GetNewConnection()
                Dim sqlString As String = "SELECT TOP 1 ECU.Panel_ID FROM ECU INNER JOIN Panel ON Panel.ID = ECU.Panel_ID WHERE Panel.Deleted = 0 AND Bank_ID = @Bank_ID AND Panel.Type != @KoneType "
                Using cmd As DbCommand = Common.GetNewCommand(sqlString, cn, 90)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, b.ID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@KoneType", Enums.DbDataType.Int, 4, Enums.PanelType.CA150EVKX))
                    Try
                        cn.Open()
                    Catch Exception As Exception
                        ErrorManagement.LogError(Exception.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        Return reader.HasRows
                    End Using
                End Using
            End Using
            Return result
        End Function

    End Class

End Namespace
