' Keeps a local copy of the links between sites and optional fields in a table of the shared
' DataSet, and keeps that copy in step with the database. Populate reads one site's links from the
' database. It drops local rows the result no longer has, merges in new ones, and raises the
' removed and added events for each. GetSiteOptionalFields calls Populate and then joins the rows
' against ApplicationSettings.SiteOptionalFields. Create, Add, Delete, Save and AcceptChanges let
' callers build rows, attach them and write them through one shared adapter. Deleting an optional
' field elsewhere also removes its link rows here, through a handler hooked up in the shared
' constructor.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL


    Friend Class JoinSiteOptionalFields


        Protected Shared tableName As String = "SiteOptionalFields"
        ''' <summary>
        ''' Only the column count of this table is checked here, to see whether the schema has
        ''' loaded; rows are always read and written through Common.ds.Tables(tableName).
        ''' </summary>
        Shared table As DataTable ' The in-memory representation of the database table (copy of what the database table looks like at a particular point in time as far as this application is concerned.


        ''' <summary>
        ''' Find and Add pass keys as {Site_ID, OptionalField_ID}, so the table's primary key must
        ''' use these two columns in this order.
        ''' </summary>
        Protected Shared firstColumnName As String = "Site_ID"
        Protected Shared secondColumnName As String = "OptionalField_ID"


        ''' <summary>
        ''' Built once when the type is initialized and shared by every caller, which is why
        ''' Populate locks its SelectCommand before setting the parameter value.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreateSiteOptionalFieldsDataAdapter()

        Private Shared Function CreateSiteOptionalFieldsDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter
            Dim InsertCommand, SelectCommand, UpdateCommand, deleteCommand As DbCommand
            SelectCommand = Common.GetNewCommand(90)
            InsertCommand = Common.GetNewCommand(90)
            UpdateCommand = Common.GetNewCommand(90)
            deleteCommand = Common.GetNewCommand(90)

            ' Only the select command gets its own connection here; Populate opens it and closes
            ' it around each fill.
            SelectCommand.CommandText = "SELECT * FROM SiteOptionalFields WHERE Site_ID = @Site_ID"
            SelectCommand.Connection = Common.GetNewConnection
            SelectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.SelectCommand = SelectCommand

            InsertCommand.CommandText = "InsertSiteOptionalFields"
            InsertCommand.CommandType = CommandType.StoredProcedure
            InsertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(Common.CreateParameter("@OptionalField_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = InsertCommand

            UpdateCommand.CommandText = "UpdateSiteOptionalFields"
            UpdateCommand.CommandType = CommandType.StoredProcedure
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@OptionalField_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The Original parameters carry the key as it was last loaded or accepted, so the
            ' procedure can find the stored row even after the key columns were edited.
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_OptionalField_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = UpdateCommand

            deleteCommand.CommandText = "sp_deleteSiteOptionalFieldAssignment"
            deleteCommand.CommandType = CommandType.StoredProcedure
            ' Both parameters bind the Original version because a deleted row has no Current
            ' version, and reading Current on it would throw.
            deleteCommand.Parameters.Add(Common.CreateParameter("@optFieldID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@siteID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function

        ''' <summary>
        ''' Runs before the first use of the type, so the table schema exists and the deletion
        ''' handler is in place before any Populate or Add call.
        ''' </summary>
        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
            AddHandler SiteOptionalField.SiteOptionalFieldDeleted, AddressOf SiteOptionalFieldDeleted
        End Sub


        Friend Shared Event OptionalFieldSiteRemoved(ByVal SiteID As Guid, ByVal OptID As Guid)
        Friend Shared Event OptionalFieldSiteAdded(ByVal SiteID As Guid, ByVal OptID As Guid)


        ''' <summary>
        ''' keepChanges is passed to Merge as preserveChanges, so local edits can win over fetched
        ''' values. Rows in the Added state are never removed, because they are not in the database
        ''' yet.
        ''' </summary>
        Public Shared Sub Populate(ByVal id As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            ' Update the in-memory representation of this table by copying in rows from the database which meet the provided criteria.
            ' This function may also remove any rows from the in-memory table where the corresponding database record meets the following criteria:
            '    1. AND EITHER:
            '          a) the row we would expect to be returned by the query, but no longer exists in the database
            '       OR
            '          b) the row does exists in the database, but no longer meets the criteria and
            '    2. the row was not ACTED UPON by this instance of the application.
            Dim theDataGatewayDataTable As DataTable
            Dim rows As IEnumerable(Of DataRow)
            Dim keepIfNotFound As Boolean = False

            ' Once a connection has failed, the method returns at once and leaves the local rows
            ' as they are.
            If Not DatabaseState.CanConnect Then Exit Sub
            ' Bail out if the schema is still not present and not filled.
            If table.Columns.Count = 0 Then
                If Not Common.FillSchema(table) Then
                    Exit Sub
                End If
            End If
            ApplicationSettings.SiteOptionalFields.Refresh(False)
            ' Clone copies the schema, including the primary key, but no rows, so Rows.Find can be
            ' called on the fetched result below.
            theDataGatewayDataTable = Common.ds.Tables(tableName).Clone()
            Try
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Site_ID").Value = id
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        ' Marks the database as unreachable, so later calls leave at the
                        ' CanConnect check instead of trying the connection again.
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    Try
                        theAdapter.Fill(theDataGatewayDataTable)
                    Finally
                        ' Closes the connection even if Fill throws; the exception then goes to
                        ' the outer handler.
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' The query is lazy and runs again each time it is enumerated. Its second use,
                ' inside the newRows filter, sees the table after the removals below. Deleted rows
                ' must be read through their Original version.
                rows = From row As DataRow In Common.ds.Tables(tableName).Rows
                       Where (row.RowState = DataRowState.Deleted AndAlso row(JoinSiteOptionalFields.firstColumnName, DataRowVersion.Original) = id) OrElse
                       (row.RowState <> DataRowState.Deleted AndAlso row(JoinSiteOptionalFields.firstColumnName) = id)

                SyncLock Common.ds.Tables(tableName)
                For Each row As DataRow In rows.ToArray  ' We use ToArray here to be thread-safe because we modifying the underlying collection.
                    Dim sOptID As Object = If(row.RowState = DataRowState.Deleted, row(firstColumnName, DataRowVersion.Original), row(firstColumnName))
                    Dim optID As Object = If(row.RowState = DataRowState.Deleted, row(secondColumnName, DataRowVersion.Original), row(secondColumnName))
                    ' Example: local rows (S,A) Unchanged, (S,B) Added and (S,C) Deleted, with the
                    ' database returning (S,A) and (S,D). A is found and kept, B is skipped as
                    ' Added, and C is not found, so it is reported as removed and dropped.
                    If row.RowState <> DataRowState.Added AndAlso theDataGatewayDataTable.Rows.Find(New Object() {sOptID, optID}) Is Nothing Then
                        ' We didn't find the row in the result set.  Remove it unless flagged to keep it.
                        If row.RowState = DataRowState.Deleted Then
                            RaiseEvent OptionalFieldSiteRemoved(row(firstColumnName, DataRowVersion.Original), row(secondColumnName, DataRowVersion.Original))
                        Else
                            RaiseEvent OptionalFieldSiteRemoved(row(firstColumnName, DataRowVersion.Original), row(secondColumnName))
                        End If
                        ' Rows.Remove takes the row out without marking it Deleted, so no delete
                        ' command is sent for it on a later Save.
                        Common.ds.Tables(tableName).Rows.Remove(row)
                    End If
                Next
                End SyncLock

                ' Picks each fetched row that has no local match, where Added and Deleted local
                ' rows do not count as matches. In the example above only (S,D) qualifies; (S,A)
                ' already has an Unchanged match.
                Dim newRows As New List(Of DataRow)(From databaseRow As DataRow In theDataGatewayDataTable.Rows
                                                    Where Not databaseRow.RowState = DataRowState.Deleted
                                                    Where rows.FirstOrDefault(Function(x As DataRow) x.RowState <> DataRowState.Deleted AndAlso x.RowState <> DataRowState.Added AndAlso
                                                                                  Object.Equals(x(firstColumnName), databaseRow(firstColumnName)) AndAlso
                                                                                  Object.Equals(x(secondColumnName), databaseRow(secondColumnName))) Is Nothing
                                                    Select databaseRow)

                For Each row In newRows
                    RaiseEvent OptionalFieldSiteAdded(row(firstColumnName), row(secondColumnName))
                Next

                SyncLock Common.ds.Tables(tableName)
                    ' Merge matches the rows to the DataSet table by name.
                    ' MissingSchemaAction.Ignore drops any fetched columns the local table lacks.
                    Common.ds.Merge(newRows.ToArray(), keepChanges, MissingSchemaAction.Ignore)
                End SyncLock
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Rethrows after logging, so callers still see the failure even though the row
                ' changes made before it are kept.
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Returns an empty sequence when the schema could not be loaded. Otherwise the join is
        ''' lazy, so later changes to the table show up each time the result is enumerated.
        ''' </summary>
        Public Shared Function GetSiteOptionalFields(ByVal site As Global.Valvivio.Site) As IEnumerable(Of OptionalField)
            Populate(site.ID)
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of OptionalField)()
            Else
                Dim theRows As IEnumerable(Of DataRow) = From joinTableRow In Common.ds.Tables(JoinSiteOptionalFields.tableName) _
                                               Where Not joinTableRow.RowState = DataRowState.Deleted _
                                               Select joinTableRow

                Dim theSiteOptFields As IEnumerable(Of OptionalField) = From soptField In ApplicationSettings.SiteOptionalFields
                                      Join joinTableRow In theRows
                                      On soptField.ID Equals joinTableRow.Item("OptionalField_ID")
                                      Where Object.Equals(joinTableRow.Item("Site_ID"), site.ID)
                                      Select soptField

                Return theSiteOptFields
            End If
        End Function

        ''' <summary>
        ''' The new row is detached; it joins the table only when passed to Add.
        ''' </summary>
        Public Shared Function Create(ByVal firstColumnID As Guid, ByVal secondColumnID As Guid) As DataRow
            ' Place a row in the local in-memory representation of this table that represent the association of two objects that
            ' could be associated with each other.
            Dim locDataRow As DataRow
            locDataRow = Common.ds.Tables(JoinSiteOptionalFields.tableName).NewRow
            locDataRow.Item(firstColumnName) = firstColumnID
            locDataRow.Item(secondColumnName) = secondColumnID
            Return locDataRow
        End Function

        Public Shared Function Find(ByVal siteID As Guid, ByVal optFieldID As Guid) As DataRow
            Find = Common.ds.Tables(JoinSiteOptionalFields.tableName).Rows.Find(New Object() {siteID, optFieldID})
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            Common.DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal rowsToSave As DataRow(), ByVal transaction As DbTransaction)
            Common.Save(rowsToSave, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Events come before Common.AcceptChanges because accepting a deleted row removes it from
        ''' the table, and after that its values can no longer be read.
        ''' </summary>
        Public Shared Sub AcceptChanges(ByVal rows As DataRow())
            ' First raise any events for rows to be deleted!
            For Each row As DataRow In rows
                If row.RowState = DataRowState.Deleted Then RaiseEvent OptionalFieldSiteRemoved(row("Site_ID", DataRowVersion.Original), row("OptionalField_ID", DataRowVersion.Original))
            Next
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Only detached rows whose key pair is not already in the table are attached; a duplicate
        ''' key is ignored without error. Add raises no added event; RaiseEventsForRowsAdded does
        ''' that.
        ''' </summary>
        Public Shared Sub Add(ByVal row As DataRow)
            Dim shouldAdd As Boolean
            shouldAdd = (row.RowState = DataRowState.Detached)
            shouldAdd = shouldAdd And Not Common.ds.Tables(JoinSiteOptionalFields.tableName).Rows.Contains(New Object() {row.Item(firstColumnName), row.Item(secondColumnName)})
            If shouldAdd Then
                Common.ds.Tables(JoinSiteOptionalFields.tableName).Rows.Add(row)
            End If
        End Sub

        ''' <summary>
        ''' Removes the link rows of the deleted optional field for every site. Added rows are
        ''' matched on their current value because they have no Original version; all other rows are
        ''' matched on Original.
        ''' </summary>
        Private Shared Sub SiteOptionalFieldDeleted(ByVal id As Guid, ByVal e As EventArgs)

            Dim rows As IEnumerable(Of Object) = From r In Common.ds.Tables(JoinSiteOptionalFields.tableName).Rows _
                             Where If(r.RowState = DataRowState.Added, r("OptionalField_ID"), r("OptionalField_ID", DataRowVersion.Original)) = id _
                             Select r

            ' ToList takes a snapshot first, because the loop removes rows from the collection the
            ' query reads.
            For Each row In rows.ToList
                ' Raise events to notify the parent levels of the change
                If row.RowState = DataRowState.Added Then
                    RaiseEvent OptionalFieldSiteRemoved(row("Site_ID"), row("OptionalField_ID"))
                Else
                    RaiseEvent OptionalFieldSiteRemoved(row("Site_ID", DataRowVersion.Original), row("OptionalField_ID", DataRowVersion.Original))
                End If
                ' The row is removed outright rather than marked Deleted, so nothing about this
                ' link is sent to the database on a later Save.
                Common.ds.Tables(JoinSiteOptionalFields.tableName).Rows.Remove(row)
            Next

        End Sub

        ''' <summary>
        ''' Raises an added event for each row passed in, reading current values, so the rows must
        ''' not be in the Deleted state.
        ''' </summary>
        Friend Shared Sub RaiseEventsForRowsAdded(ByVal addedRows As DataRow())
            For Each row As DataRow In addedRows
                RaiseEvent OptionalFieldSiteAdded(row(firstColumnName), row(secondColumnName))
            Next
        End Sub


    End Class


End Namespace
