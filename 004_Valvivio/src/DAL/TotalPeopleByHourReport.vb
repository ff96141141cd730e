' Caches one total-people-by-hour report row per site and keeps it in step with the database. The
' shared constructor builds an adapter that selects a site's rows and writes them through stored
' procedures, with deletes guarded by the row's original RowVersion. Populate pulls a site's rows
' into a schema clone, removes cached rows the database dropped, and merges only rows whose
' RowVersion is newer than the newest cached one, optionally keeping local edits.
' GetTotalPeopleByHourReport refreshes the cache and then wraps the site's row, while the
' remaining methods create, add, delete, save and look up rows.
Imports System.Data.Common

Namespace DAL
    Friend Class TotalPeopleByHourReport

#Region "Declarations"

        ''' <summary>
        ''' One adapter is shared by every site; its Site_ID select parameter is rewritten per call
        ''' under a SyncLock on the command.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "TotalPeopleByHourReport"
        Private Shared table As DataTable
#End Region

#Region "Shared Constructors"

        ''' <summary>
        ''' Builds the adapter and the cached table once, before any shared method can use them.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateTotalPeopleByHourReportDataAdapter()
            table = CreateTableAndFillSchema(tableName)
        End Sub

#End Region

#Region "Create DataAdapters"

        Private Shared Function CreateTotalPeopleByHourReportDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim cmd As DbCommand

            ' Each command is created with the value 90 passed to GetNewCommand; the select is
            ' given its connection here.
            Dim selectCommand As DbCommand = GetNewCommand(90)
            Dim insertCommand As DbCommand = GetNewCommand(90)
            Dim updateCommand As DbCommand = GetNewCommand(90)
            Dim deleteCommand As DbCommand = GetNewCommand(90)

            'Select Command
            selectCommand.CommandText = "SELECT * FROM TotalPeopleByHourReport WHERE Site_ID = @Site_ID"
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            da.SelectCommand = selectCommand

            'Insert command
            With insertCommand
                .CommandText = "InsertTotalPeopleByHourReport"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@Active", Enums.DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
            End With
            da.InsertCommand = insertCommand

            ' Update Command
            With updateCommand
                .CommandText = "UpdateTotalPeopleByHourReport"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(CreateParameter("@Email", Enums.DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@Active", Enums.DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            End With
            da.UpdateCommand = updateCommand

            ' Delete Command
            cmd = deleteCommand
            ' The delete removes the row only if its RowVersion still equals the value read when
            ' the row was loaded, so a row changed on the server since then is left in place.
            cmd.CommandText = "DELETE FROM TotalPeopleByHourReport WHERE Site_ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            cmd.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            cmd.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            da.DeleteCommand = deleteCommand

            Return da
        End Function
#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' keepChanges decides whether refreshed server data may overwrite locally edited rows; by
        ''' default it does.
        ''' </summary>
        Public Shared Sub Populate(ByVal siteID As Guid, _
                                   Optional ByVal keepChanges As Boolean = False)


            ' First, do no harm if no database connection available
            If DbExtensions.DatabaseState.CanConnect = False Then Exit Sub

            ' Without columns the schema is read again; if that fails nothing is loaded.
            If table.Columns.Count = 0 Then
                If FillSchema(table) = False Then
                    'The table could not fill schema
                    Exit Sub
                End If
            End If

            'Create a temp table that will hold all of the data retrieved
            'from the database
            Dim tempTable As DataTable = ds.Tables(tableName).Clone()

            'Get the data from the database
            SyncLock theAdapter.SelectCommand
                ' Setting the shared parameter and filling happen inside one lock so another
                ' site's call cannot slip its value in between.
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ' A failed open is logged and clears CanConnect, which makes later calls
                    ' return at once instead of retrying.
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    ' Fill runs on the open connection, and the Finally closes it whether or not
                    ' Fill succeeds.
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Deferred query: it is evaluated again after the removal loop, so GetMaxRowVersion
            ' and the lookups below see only the rows that remain.
            Dim ExistingRows As EnumerableRowCollection(Of DataRow) =
        From x As DataRow In ds.Tables(tableName) _
           Where x.RowState <> DataRowState.Deleted _
           AndAlso x.Item("Site_ID") = siteID _
       Select x

            For Each row In ExistingRows.ToArray()
                ' Site_ID alone is the lookup key. Cached rows missing from the server result are
                ' removed unless they were added locally and not yet saved.
                If tempTable.Rows.Find(row.Item("Site_ID")) Is Nothing _
                And row.RowState <> DataRowState.Added Then
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' The newest RowVersion among the remaining cached rows for this site sets the cut-off
            ' for which server rows count as changed.
            Dim rowVersion As Long = Common.GetMaxRowVersion(ExistingRows)

            ' localRows = the data from the database that is newer than the local data.
            Dim localRows As List(Of DataRow) = New List(Of DataRow)(From r As DataRow In tempTable _
                                                                      Where TimestampOperators.Compare(r("RowVersion"), rowVersion) > 0)

            ' notDirtyRows = the data from the database whose local rows are unchanged.
            Dim notDirtyRows As New List(Of DataRow)()

            ' Iterating a copy lets rows be taken out of localRows inside the loop.
            For Each row In localRows.ToArray()
                Dim checkTotalPeopleByHourReport As New With {.ID = row.Item("Site_ID")}
                Dim existing As DataRow = ExistingRows.FirstOrDefault(Function(x) x.Item("Site_ID") = checkTotalPeopleByHourReport.ID)
                ' A server row with no cached counterpart stays in localRows and is added by the
                ' merge.
                If existing Is Nothing Then Continue For

                ' With keepChanges on, rows whose cached copy is unedited move to notDirtyRows so
                ' they can be overwritten; edited ones stay in localRows to be merged without
                ' losing local values.
                If keepChanges Then
                    If existing.RowState = DataRowState.Unchanged Then
                        notDirtyRows.Add(row)
                        localRows.Remove(row)
                    End If
                End If
            Next

            ' Change the rows that I want to change. Completely replaces old info.
            SyncLock ds.Tables(tableName)

                If notDirtyRows.Count > 0 Then
                    ' preserveChanges False replaces the unedited cached rows with the server
                    ' values outright.
                    ds.Merge(notDirtyRows.ToArray, False, MissingSchemaAction.Ignore)
                End If

                ' Change rows that I want to change
                If localRows.Count > 0 Then
                    ' When keepChanges is True, Merge keeps the current local values of edited
                    ' rows; when False, every newer server row replaces the cached one.
                    ds.Merge(localRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End If

            End SyncLock

        End Sub

        ''' <summary>
        ''' Refreshes the cache for the site first, then returns a wrapper over the first matching
        ''' row, or Nothing if the schema never loaded.
        ''' </summary>
        Public Shared Function GetTotalPeopleByHourReport(ByVal reportSite As Global.Valvivio.Site) As Valvivio.TotalPeopleByHourReport
            Populate(reportSite.ID)
            If table.Columns.Count = 0 Then Return Nothing

            Dim query As EnumerableRowCollection(Of Valvivio.TotalPeopleByHourReport) = _
                From row As DataRow In ds.Tables(tableName) _
                        Where row.RowState <> DataRowState.Deleted _
                        AndAlso row("Site_ID") = reportSite.ID _
                Select New Valvivio.TotalPeopleByHourReport(row, reportSite)

            Return query(0)
        End Function

        ''' <summary>
        ''' Returns the row built by CreateRow for the given site; adding it to the table is left to
        ''' Add.
        ''' </summary>
        Public Shared Function Create(ByVal Site_ID As Guid) As DataRow
            Return CreateRow(tableName, "Site_ID", Site_ID)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        ''' <summary>
        ''' Unlike the per-site value used in Populate, this returns the maximum over the whole
        ''' table.
        ''' </summary>
        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

        Public Shared Function Find(ByVal Name As String) As DataRow
            Return ds.Tables(tableName).Rows.Find(Name)
        End Function
#End Region

    End Class
End Namespace
