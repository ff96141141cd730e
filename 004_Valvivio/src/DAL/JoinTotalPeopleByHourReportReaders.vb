' Keeps a cached table of links between sites and readers in step with the database, and offers
' helpers to create, find, delete, add and save those links. A shared constructor builds the table
' schema, and a shared adapter selects one site's links and inserts or deletes link rows. Populate
' loads a site's links into a scratch copy and compares them with the cached rows. It removes
' links that are gone from the database, merges the rest, and raises ReaderRemoved or ReaderAdded
' for each change. GetReaders calls Populate first, then maps the cached links onto the readers of
' the site's ACU panels.
Imports Valvivio.Enums
Imports System.Data.Common
Imports Valvivio.DAL.Common

Namespace DAL
Friend Class JoinTotalPeopleByHourReportReaders

#Region " Variables "

    ''' <summary>
    ''' The name is used in several places: the SELECT and DELETE text, the stored procedure name
    ''' "Insert" plus this value, and the key into Common.ds.Tables.
    ''' </summary>
    Protected Shared tableName As String = "TotalPeopleByHourReportReaders"
    ''' <summary>
    ''' Create adds new rows here, and Populate selects its comparison rows here. Find, GetReaders
    ''' and the removal in Populate use Common.ds.Tables(tableName) instead.
    ''' </summary>
    Private Shared table As DataTable

    Protected Shared siteColumnName As String = "Site_ID"
    Protected Shared readerColumnName As String = "Reader_ID"

    ''' <summary>
    ''' In VB, shared field initializers run in textual order before the shared constructor body, so
    ''' tableName and both column names must be declared above this line.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateTotalPeopleByHourReportReadersDataAdapter()

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Runs once, before any shared member of the class is first used.
    ''' </summary>
    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Both columns form the key, so a link is only ever inserted or deleted. Only the select,
    ''' insert and delete commands are attached to the adapter.
    ''' </summary>
    Private Shared Function CreateTotalPeopleByHourReportReadersDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim SelectCommand As DbCommand = GetNewCommand(90)
        Dim InsertCommand As DbCommand = GetNewCommand(90)
        Dim UpdateCommand As DbCommand = GetNewCommand(90)
        Dim DeleteCommand As DbCommand = GetNewCommand(90)

        ' SELECT

        SelectCommand.CommandText = "SELECT * FROM " & tableName & " " & _
            "WHERE Site_ID = @Site_ID"
        ' Populate opens and closes this connection itself around each Fill.
        SelectCommand.Connection = GetNewConnection()
        SelectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, siteColumnName, DataRowVersion.Current, False, ParameterDirection.Input))

        da.SelectCommand = SelectCommand

        ' INSERT

        InsertCommand.CommandText = "Insert" & tableName
        ' Makes the insert call a stored procedure named "Insert" followed by the table name.
        InsertCommand.CommandType = CommandType.StoredProcedure

        InsertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, siteColumnName, DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@Reader_ID", DbDataType.UniqueIdentifier, 16, readerColumnName, DataRowVersion.Current, False, ParameterDirection.Input))

        da.InsertCommand = InsertCommand

        ' DELETE

        DeleteCommand.CommandText = "DELETE FROM " & tableName & " " & _
            "WHERE Site_ID = @Original_Site_ID " & _
            "AND Reader_ID = @Original_Reader_ID"

        ' Deleted rows have no Current version, so the key values are read from the Original
        ' version.
        DeleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, siteColumnName, DataRowVersion.Original, False, ParameterDirection.Input))
        DeleteCommand.Parameters.Add(CreateParameter("@Original_Reader_ID", DbDataType.UniqueIdentifier, 16, readerColumnName, DataRowVersion.Original, False, ParameterDirection.Input))

        da.DeleteCommand = DeleteCommand

        Return da
    End Function

    ''' <summary>
    ''' keepChanges and wasModified together let an unchanged local link that is missing from the
    ''' database be re-marked as added instead of being removed.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        If DatabaseState.CanConnect Then
            ' An earlier schema fill may have failed, so it is retried here; if it fails again the
            ' cache is left untouched.
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    'something is wrong with the database
                    Exit Sub
                End If
            End If

            ' Clone copies the schema and primary key but no rows, so Rows.Find works on dsTable
            ' and Merge can match rows by key.
            Dim dsTable As DataTable = Common.ds.Tables(tableName).Clone()

            ' The adapter, its parameter and its connection are shared, so setting the parameter
            ' and filling must happen under one lock.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' Clearing CanConnect makes later Populate calls skip all work until something
                    ' sets it back to True.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    theAdapter.Fill(dsTable)
                Finally
                    ' The connection is closed even when Fill throws; the exception still reaches
                    ' the caller.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' OriginalRows holds Unchanged, Modified and Deleted rows, so links added locally and
            ' not yet saved are never treated as removed.
            Dim deleted As New List(Of DataRow)(table.Select(String.Format("Site_ID = '{0}' ", siteID), Nothing, DataViewRowState.OriginalRows)) 'unchanged records
            deleted.AddRange(table.Select(String.Format("Site_ID = '{0}' ", siteID), Nothing, DataViewRowState.Deleted)) 'deleted records

            'check deleted
            For Each row As DataRow In deleted
                ' A detached row has no versions to read, so it is skipped.
                If row.RowState <> DataRowState.Detached Then
                    ' Modified and Deleted rows are matched by their key as originally loaded, not
                    ' by any edited value.
                    Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                    Dim dsRow As DataRow = dsTable.Rows.Find(New Object() {row("Site_ID", version), _
                                                                           row("Reader_ID", version)})

                    ' The link is cached but was not returned by the database.
                    If dsRow Is Nothing And row.RowState <> DataRowState.Added Then
                        'if the row was modified then reset it
                        'so it is added again when we call table.Merge() and don't keep changes and the row is unchanged
                        If keepChanges And wasModified And row.RowState = DataRowState.Unchanged Then
                            ' SetAdded makes the cached link count as new, so it is kept through
                            ' the merge and inserted again on save.
                            Dim resetRow As DataRow = ds.Tables(tableName).Rows.Find(New Object() {row("Site_ID", version), _
                                                                                                   row("Reader_ID", version)})
                            If resetRow IsNot Nothing Then resetRow.SetAdded()
                            Continue For
                        End If

                        'the row was deleted from database so fire the ReaderRemoved event before removing it from the table
                        RaiseEvent ReaderRemoved(row(siteColumnName, version), _
                                                 row(readerColumnName, version))

                        ' The shared cache table is locked against concurrent edits while the row
                        ' is removed.
                        SyncLock ds.Tables(tableName)
                            ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                End If
            Next

            'check added
            Dim addedRows As New List(Of DataRow)
            ' Example: the cache holds readers A and B for site S, and the database returns B and
            ' C. A was removed above, B matches a candidate here, and only C is collected as
            ' added.
            For Each dsRow As Object In dsTable.Rows
                Dim readerID As Object = dsRow("Reader_ID")
                Dim row As DataRow = deleted.FirstOrDefault(Function(x)
                                                                Dim version As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                                                                Return (x.RowState <> DataRowState.Detached) AndAlso _
                                                                       (Object.Equals(x("Site_ID", version), siteID) And _
                                                                        Object.Equals(x("Reader_ID", version), readerID))
                                                            End Function)
                ' The row is added without a cast even though the loop variable is Object.
                If row Is Nothing Then addedRows.Add(dsRow)

            Next

            SyncLock ds.Tables(tableName)
                ' preserveChanges False lets fetched values overwrite the current values of
                ' matching rows. Ignore drops any fetched column the cache lacks.
                ds.Tables(tableName).Merge(dsTable, False, MissingSchemaAction.Ignore)
            End SyncLock

            ' The events fire only after the merge, so handlers already see the new link in the
            ' cache.
            For Each addedRow As DataRow In addedRows
                'fire the ReaderAdded event after the row has been added to the table
                RaiseEvent ReaderAdded(addedRow(siteColumnName), _
                                       addedRow(readerColumnName))
            Next
        End If
    End Sub


    ''' <summary>
    ''' Populate refreshes this site's links before they are read, so the result reflects the
    ''' database when it is reachable.
    ''' </summary>
    Public Shared Function GetReaders(ByVal reportSite As Global.Valvivio.Site) As ObjectModel.ObservableCollection(Of Valvivio.Reader)
        Populate(reportSite.ID)
        Dim Readers As Collections.ObjectModel.ObservableCollection(Of Valvivio.Reader) = New Collections.ObjectModel.ObservableCollection(Of Valvivio.Reader)
        ' The query is deferred: Count and each panel's join enumerate the cache table again.
        Dim readerSourceRows = From dr As DataRow In Common.ds.Tables(tableName)
                               Where dr.RowState <> DataRowState.Deleted _
                               AndAlso CType(dr("Site_ID"), Guid) = reportSite.ID _
                               Select dr

        If readerSourceRows.Count > 0 Then
            For Each panel As Global.Valvivio.Panel In reportSite.Panels
                ' This is an exact type test, so panels of a type derived from ACU are skipped.
                If panel.GetType Is GetType(Global.Valvivio.ACU) Then
                    With CType(panel, Global.Valvivio.ACU)
                        'First we filter for panels that are selected
                        Dim filter = From row In readerSourceRows
                                     Join Reader In .Readers On row("Reader_ID") Equals Reader.ID
                                     Where CType(row("Reader_ID"), Guid) = Reader.ID
                                     Select Reader

                        'now populate the collection reader
                        For Each reader As Global.Valvivio.Reader In filter
                            Readers.Add(reader)
                        Next
                    End With
                End If
            Next
        End If

        Return Readers
    End Function

    ''' <summary>
    ''' Returns the existing link if one is cached; otherwise it adds a new row in Added state to
    ''' the private table, to be written later by Save.
    ''' </summary>
    Public Shared Function Create(ByVal siteID As Guid, ByVal readerID As Guid) As DataRow
        Dim row As DataRow = Find(siteID, readerID)

        If row Is Nothing Then
            row = table.NewRow()

            row(siteColumnName) = siteID
            row(readerColumnName) = readerID

            table.Rows.Add(row)
        End If

        Return row
    End Function

    Public Shared Function Find(ByVal siteID As Guid, ByVal readerID As Guid) As DataRow
        ' Rows.Find needs the cache table's primary key to be Site_ID then Reader_ID, in that
        ' order.
        Return ds.Tables(tableName).Rows.Find(New Object() {siteID, readerID})
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        ' Delegates to the common DeleteRow helper.
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Saves through this class's adapter, so new rows use the insert procedure and deleted
        ' rows use the DELETE text.
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        ' Hands the row to the common helper along with this class's table name.
        AddRow(row, tableName)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        DAL.Common.AcceptChanges(rows)
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' The events are Shared, so handlers attach to the class itself; only Populate raises them.
    ''' </summary>
    Friend Shared Event ReaderAdded(ByVal siteID As Guid, ByVal readerID As Guid)
    Friend Shared Event ReaderRemoved(ByVal siteID As Guid, ByVal readerID As Guid)

#End Region
End Class
End Namespace
