' Keeps an in-memory table of links between an object (ObjectID) and its images
' (ValvivioImage_ID), each with a Default flag, and syncs it with the database ImageLookup table
' through one shared data adapter. Populate is the centre: it loads one object's links from the
' database into an empty clone and reconciles them with the local rows, consulting and adjusting
' the ValvivioImage table. It then merges the result back and repairs the Default flag. The
' lookup, default and save helpers act on the shared table, or on a caller-supplied table when one
' is passed. ClearImages deletes directly inside the caller's transaction.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    Friend Class JoinImageLookup

#Region "Event Declarations"
        ''' <summary>
        ''' Raised by Populate just before a lookup row is dropped or its deletion is accepted, so
        ''' handlers still get the row with its values.
        ''' </summary>
        Friend Shared Event ImageRemoved(ByVal row As DataRow)
        ''' <summary>
        ''' Raised from Row_Changed only for rows that arrive already accepted, so rows added
        ''' through Create, which stay Added, do not trigger it.
        ''' </summary>
        Friend Shared Event ImageAdded(ByVal e As System.Data.DataRowChangeEventArgs)
#End Region

#Region "Declarations"
        ''' <summary>
        ''' Names the table for schema loading, for Common.AddRow and for lookups in a DataSet.
        ''' </summary>
        Protected Shared tableName As String = "ImageLookup"
        ''' <summary>
        ''' Shared default table, used by every method that receives Nothing for its working table.
        ''' </summary>
        Private Shared table As DataTable
        ''' <summary>
        ''' One adapter serves every call; Populate locks its SelectCommand because the parameter
        ''' value and connection are shared state.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()
#End Region

#Region "Table Handling"
        ''' <summary>
        ''' Loads the schema into the shared table and hooks Row_Changed so ImageAdded can be
        ''' raised.
        ''' </summary>
        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
            AddHandler table.RowChanged, AddressOf Row_Changed
        End Sub

        ''' <summary>
        ''' The select reads one object's links on its own connection. Insert and update use stored
        ''' procedures and delete uses SQL text, and none of the three gets a connection here.
        ''' Update and delete bind the key columns to the Original version, so they target the row
        ''' as it was loaded even if its key columns were edited later.
        ''' </summary>
        Private Shared Function CreateDataAdapter() As DbDataAdapter
            Dim theAdapter As DbDataAdapter = Common.GetNewDataAdapter()
            'Select Command
            Dim selectCommand As DbCommand = Common.GetNewCommand(90)
            selectCommand.CommandText = "SELECT * FROM ImageLookup WHERE ObjectID = @ObjectID"
            selectCommand.Connection = Common.GetNewConnection
            ' The value is set per call inside Populate's lock; the source column mapping is not
            ' used by Fill.
            selectCommand.Parameters.Add(Common.CreateParameter("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.SelectCommand = selectCommand
            'Insert Command
            Dim insertCommand As DbCommand = Common.GetNewCommand(90)
            insertCommand.CommandText = "InsertImageLookup"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(Common.CreateParameter("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@ValvivioImage_ID", DbDataType.UniqueIdentifier, 16, "ValvivioImage_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Default", DbDataType.Bit, 1, "Default", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.InsertCommand = insertCommand
            'Update Command
            Dim updateCommand As DbCommand = Common.GetNewCommand(90)
            updateCommand.CommandText = "UpdateImageLookup"
            updateCommand.CommandType = CommandType.StoredProcedure
            ' Default is the only value the update sends from the Current version; the key arrives
            ' in the two Original parameters below.
            updateCommand.Parameters.Add(Common.CreateParameter("@Default", DbDataType.Bit, 1, "Default", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ValvivioImage_ID", DbDataType.UniqueIdentifier, 16, "ValvivioImage_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            theAdapter.UpdateCommand = updateCommand
            'Delete Command
            Dim deleteCommand As DbCommand = Common.GetNewCommand(90)
            deleteCommand.CommandText = "DELETE FROM ImageLookup WHERE ObjectID = @Original_ObjectID AND ValvivioImage_ID = @Original_ValvivioImage_ID"
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ValvivioImage_ID", DbDataType.UniqueIdentifier, 16, "ValvivioImage_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            theAdapter.DeleteCommand = deleteCommand
            Return theAdapter
        End Function
#End Region

#Region "Data Manipulation Functions"
        ''' <summary>
        ''' Reconciles one object's lookup rows with the database. With keepChanges False, local
        ''' rows the database no longer has are dropped unless still unsaved. With True, local edits
        ''' are kept and may be re-marked Added so a later save re-creates the link. workingTable
        ''' defaults to the shared table.
        ''' </summary>
        Public Shared Sub Populate(ByVal objectID As Guid, _
                                    Optional ByVal keepChanges As Boolean = False, _
                                    Optional ByVal wasModified As Boolean = False, _
                                    Optional ByVal workingTable As DataTable = Nothing)

            ' Once a connection failure has cleared this flag, later calls return at once without
            ' touching the table.
            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub
            If workingTable Is Nothing Then workingTable = table
            ' An empty column set means schema loading failed earlier; retry it and give up if it
            ' still fails.
            If workingTable.Columns.Count = 0 Then
                If Not Common.FillSchema(workingTable) Then Exit Sub
            End If

            'Create New Image Lookup Table
            Dim imageTable As DataTable = workingTable.DataSet.Tables("ValvivioImage")
            ' Clone copies the schema and the composite primary key but no rows, so Fill leaves
            ' only this object's database rows in newTable and Rows.Find works on it.
            Dim newTable As DataTable = workingTable.Clone

            ' Serialises concurrent Populate calls so one call cannot overwrite another's
            ' @ObjectID value or share its open connection.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@ObjectID").Value = objectID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    ' Finally closes the connection even when Fill throws; the exception still
                    ' propagates to the caller.
                    theAdapter.Fill(newTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Deleted rows only hold Original values, and reading their Default version throws, so
            ' ObjectID is read from Original for them. The query is lazy and runs inside
            ' Parallel.ForEach.
            Dim rows = workingTable.AsEnumerable.Where(Function(row) CType(row("ObjectID", If(row.RowState = DataRowState.Deleted, _
                                                                                              DataRowVersion.Original, _
                                                                                              DataRowVersion.Default)), Guid) = objectID)

            'The first Parallel.Foreach loop gathers a List of Rows that need to be deleted,
            'and the second foreach (outside this new code) deletes them in lockstep.
            'This was done in order not to lock the workingTable
            Dim rowsToDelete As New List(Of DataRow)
            Parallel.ForEach(rows.AsEnumerable, Sub(row)
                                                    Dim version = If(row.RowState = DataRowState.Deleted, _
                                                                     DataRowVersion.Original, _
                                                                     DataRowVersion.Default)

                                                    ' The lookup is by the two-column primary key
                                                    ' (ObjectID, ValvivioImage_ID), which newTable keeps
                                                    ' from Clone. A row that is not found no longer
                                                    ' exists in the database.
                                                    If (newTable.Rows.Find(New Object() {row.Item("ObjectID", version), row.Item("ValvivioImage_ID", version)}) Is Nothing) Then
                                                        ' Several loop bodies can add at once, so the list
                                                        ' is locked around each Add.
                                                        SyncLock rowsToDelete
                                                            rowsToDelete.Add(row)
                                                        End SyncLock
                                                    End If
                                                End Sub)


            ' A row still Added was never saved, so it is not expected in the database and is
            ' kept.
            If Not keepChanges Then
                'Delete All Lookup Rows That Are no Longer in Table Returned from DB
                For Each row In rowsToDelete
                    If row.RowState <> DataRowState.Added Then
                        RaiseEvent ImageRemoved(row)
                        workingTable.Rows.Remove(row)
                        ValvivioImage.Remove(objectID, imageTable)
                    End If
                Next
            Else
                ' Unchanged rows missing from the database are dropped unless their image row has
                ' pending changes. Deleted rows only need their deletion accepted. Modified rows
                ' survive only when they are the default or their image is pending. Added rows are
                ' left alone.
                For Each row In rowsToDelete
                    If row.RowState = DataRowState.Unchanged Then
                        Dim theImageRow = ValvivioImage.Find(CType(row("ValvivioImage_ID"), Guid), imageTable)
                        If theImageRow Is Nothing OrElse theImageRow.RowState = DataRowState.Unchanged Then
                            RaiseEvent ImageRemoved(row)
                            workingTable.Rows.Remove(row)
                            ValvivioImage.Remove(objectID, imageTable)
                        ElseIf theImageRow IsNot Nothing And theImageRow.RowState = DataRowState.Deleted Then
                            RaiseEvent ImageRemoved(row)
                            workingTable.Rows.Remove(row)

                            'Accept Changes so it can be readded
                            theImageRow.AcceptChanges()
                        ElseIf theImageRow IsNot Nothing Then
                            ' The image row is Added or Modified locally, so the link is re-marked
                            ' Added to be inserted again with it.
                            row.SetAdded()
                            ValvivioImage.SetRowToAdded(theImageRow)
                        End If

                    ElseIf row.RowState = DataRowState.Deleted Then
                        ' The database already lacks the row, so AcceptChanges finalises the local
                        ' delete and the adapter never sends a DELETE.
                        RaiseEvent ImageRemoved(row)
                        ValvivioImage.Remove(objectID, imageTable)
                        row.AcceptChanges()
                    ElseIf row.RowState <> DataRowState.Added Then
                        'Verify whether row should stay
                        Dim theImageRow = ValvivioImage.Find(CType(row("ValvivioImage_ID"), Guid), imageTable)
                        ' Example: a Modified row with Default True and an Unchanged image is kept
                        ' and re-created as Added. With Default False and an Unchanged or Deleted
                        ' image, it falls to the Else and is discarded.
                        If row("Default") = True OrElse (theImageRow IsNot Nothing AndAlso Not (theImageRow.RowState = DataRowState.Unchanged OrElse theImageRow.RowState = DataRowState.Deleted)) Then
                            'If the row is still in DB or should be there, then add this row to the table to be included in a save to relink image if necessary
                            Dim newRow As DataRow = workingTable.Clone.NewRow
                            For Each column As DataColumn In workingTable.Columns
                                newRow.Item(column.ColumnName) = row.Item(column.ColumnName)
                            Next
                            row.RejectChanges()
                            row.SetAdded()
                            For Each column As DataColumn In workingTable.Columns
                                row.Item(column.ColumnName) = newRow.Item(column.ColumnName)
                            Next
                            If theImageRow IsNot Nothing Then ValvivioImage.SetRowToAdded(theImageRow)

                            ' This row stays the default, so Default is cleared on the database
                            ' rows in newTable so the merge cannot bring in a second default. The
                            ' row itself is not in newTable, being absent from the database.
                            If row("Default") = True Then
                                Dim theDefaultRows = newTable.Select("Default = True")
                                For Each theDefaultRow In theDefaultRows
                                    theDefaultRow("Default") = False
                                Next
                            End If

                        Else
                            RaiseEvent ImageRemoved(row)
                            row.RejectChanges()
                            workingTable.Rows.Remove(row)
                            ValvivioImage.Remove(objectID, imageTable)
                        End If
                    End If
                Next
            End If

            'Add any new rows that were in newTable and are not in our current collection
            Dim defaultImageID As Guid = Nothing
            ' GetChanges copies pending rows for every object, so rows of other objects are
            ' removed from the copy before it is merged into this object's newTable.
            Dim changes As DataTable = workingTable.GetChanges
            If changes IsNot Nothing Then
                Dim badChanges As DataRow() = changes.Select(String.Format("ObjectID<>'{0}'", objectID.ToString))
                If badChanges.Count > 0 Then
                    For Each badChange In badChanges
                        changes.Rows.Remove(badChange)
                    Next
                End If

                Dim defaultChanges As DataRow() = changes.Select("Default = True")
                ' Remembers the first pending default image so the duplicate-default cleanup below
                ' knows which one to keep.
                If defaultChanges.Count > 0 Then defaultImageID = CType(defaultChanges(0).Item("ValvivioImage_ID"), Guid)
                ' With keepChanges False, preserveChanges is True and database values stay current
                ' for rows found in both tables. With True, the local pending values overwrite
                ' them.
                newTable.Merge(changes, Not keepChanges)
            End If

            SyncLock workingTable
                ' preserveChanges False lets newTable's values replace those in workingTable;
                ' Ignore drops any columns workingTable lacks. The lock serialises merges into the
                ' same table.
                workingTable.Merge(newTable, False, MissingSchemaAction.Ignore)
            End SyncLock

            ' Example: the database marks image A as default and a local pending change marks
            ' image B. After the merge both rows are True, the count is 2, and A is reset to
            ' False.
            If keepChanges AndAlso Not Guid.Equals(defaultImageID, Guid.Empty) Then
                Dim defaultImageLookups As DataRow() = workingTable.Select(String.Format("Default = True AND ObjectID='{0}'", objectID))
                If defaultImageLookups.Count > 1 Then
                    For Each defaultImageLookup As DataRow In defaultImageLookups
                        If Not Guid.Equals(defaultImageLookup("ValvivioImage_ID"), defaultImageID) Then
                            defaultImageLookup("Default") = False
                        End If
                    Next
                End If
            End If

        End Sub

        ''' <summary>
        ''' imageObject is late-bound and must expose an id member. A detached Person gets a fresh
        ''' DataSet with two empty tables, which Populate fills with schema; otherwise the shared
        ''' tables in Common.ds are used. The image table is populated first because lookup
        ''' reconciliation consults it.
        ''' </summary>
        Public Shared Function GetImageLookup(ByVal imageObject As Object) As IEnumerable(Of Global.Valvivio.ValvivioImage)
            Dim workingDataSet As DataSet = Nothing
            If TypeOf imageObject Is Global.Valvivio.Person AndAlso CType(imageObject, Global.Valvivio.Person).IsDetached AndAlso workingDataSet Is Nothing Then
                workingDataSet = New DataSet
                workingDataSet.Tables.Add("ValvivioImage")
                workingDataSet.Tables.Add("ImageLookup")
            End If

            If workingDataSet Is Nothing Then
                ValvivioImage.Populate(imageObject.id, False, Nothing)
                Populate(imageObject.id, False, False, Nothing)
                'Check if table exists
                If table.Columns.Count = 0 OrElse Common.ds.Tables("ValvivioImage").Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.ValvivioImage)()

                ' Deleted rows are skipped on both sides because their Current values cannot be
                ' read. The query is lazy and runs when the caller enumerates it.
                Return From imageRow In Common.ds.Tables("ValvivioImage").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted)
                       Join imageLookupRow In Common.ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) _
                          On imageRow("ID") Equals imageLookupRow("ValvivioImage_ID") _
                       Where Object.Equals(imageLookupRow.Item("ObjectID"), imageObject.id) _
                       Select New Global.Valvivio.ValvivioImage(imageRow, imageObject)


            End If

            ValvivioImage.Populate(imageObject.id, False, workingDataSet)
            Populate(imageObject.id, False, False, workingDataSet.Tables("ImageLookup"))
            'Check if table exists
            If workingDataSet.Tables("ImageLookup").Columns.Count = 0 OrElse workingDataSet.Tables("ValvivioImage").Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.ValvivioImage)()

            ' Joins the freshly loaded image and lookup tables of the private DataSet on image ID
            ' and keeps the links of this object.
            Return From imageRow In workingDataSet.Tables("ValvivioImage")
                   Join imageLookupRow In workingDataSet.Tables(tableName) _
                      On imageRow("ID") Equals imageLookupRow("ValvivioImage_ID") _
                   Where Object.Equals(imageLookupRow.Item("ObjectID"), imageObject.id) _
                   Select New Global.Valvivio.ValvivioImage(imageRow, imageObject)
        End Function

        ''' <summary>
        ''' Adds a new link in Added state with Default False and returns it so the caller can set
        ''' the default or save it.
        ''' </summary>
        Public Shared Function Create(ByVal objectID As Guid, _
                                       ByVal valvivioImageID As Guid, _
                                       ByVal workingTable As DataTable) As DataRow
            If workingTable Is Nothing Then workingTable = table
            Dim newRow = workingTable.NewRow
            newRow("ObjectID") = objectID
            newRow("ValvivioImage_ID") = valvivioImageID
            newRow("Default") = False
            workingTable.Rows.Add(newRow)
            Return newRow
        End Function

        ''' <summary>
        ''' With no table, the row goes to the shared table through Common.AddRow. Otherwise it is
        ''' added only when detached, so a row already in a table is left where it is.
        ''' </summary>
        Public Shared Sub Add(ByVal row As DataRow, _
                               ByVal workingTable As DataTable)
            If workingTable Is Nothing Then
                Common.AddRow(row, tableName)
            ElseIf row.RowState = DataRowState.Detached Then
                workingTable.Rows.Add(row)
            End If
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)
            Common.DeleteRow(row)
        End Sub
#End Region

#Region "Persistence"
        ''' <summary>
        ''' A detached row without an Original version has never been accepted, so it is attached to
        ''' its table first and the adapter then sees it as Added and inserts it.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then row.Table.Rows.Add(row)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            For Each row In rows
                If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then row.Table.Rows.Add(row)
            Next
            Common.Save(rows, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Sends only this object's Modified rows; SaveAdded handles Added rows, and neither picks
        ''' up Deleted rows.
        ''' </summary>
        Public Shared Sub Save(ByVal objectID As Guid, _
                                ByVal transaction As DbTransaction, _
                                ByVal workingTable As DataTable)
            If workingTable Is Nothing Then workingTable = table
            Common.Save(workingTable.Select(String.Format("ObjectID='{0}'", objectID), Nothing, DataViewRowState.ModifiedCurrent), theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Select without a row-state argument returns current rows only, so Deleted rows of the
        ''' object are not accepted here.
        ''' </summary>
        Public Shared Sub AcceptChanges(ByVal objectID As Guid, _
                                         ByVal workingTable As DataTable)
            If workingTable Is Nothing Then workingTable = table
            Common.AcceptChanges(workingTable.Select(String.Format("ObjectID='{0}'", objectID), Nothing))
        End Sub

        ''' <summary>
        ''' Sends only this object's Added rows through the adapter's insert procedure.
        ''' </summary>
        Public Shared Sub SaveAdded(ByVal objectID As Guid, _
                                     ByVal transaction As DbTransaction, _
                                     ByVal workingTable As DataTable)
            If workingTable Is Nothing Then workingTable = table
            Common.Save(workingTable.Select(String.Format("ObjectID='{0}'", objectID), Nothing, DataViewRowState.Added), theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub
#End Region

#Region "Helper Functions"
        ''' <summary>
        ''' Key values must follow the primary key order (ObjectID, ValvivioImage_ID). Returns
        ''' Nothing when no row matches.
        ''' </summary>
        Public Shared Function Find(ByVal objectID As Guid, ByVal valvivioImageID As Guid, ByVal workingTable As DataTable) As DataRow
            If workingTable Is Nothing Then workingTable = table
            Return workingTable.Rows.Find(New Object() {objectID, valvivioImageID})
        End Function

        ''' <summary>
        ''' Example: links A (Default False) and B (True) return B. With no default the first link
        ''' in table order is returned, and with no links Guid.Empty.
        ''' </summary>
        Public Shared Function GetDefault(ByVal objectID As Guid, ByVal workingTable As DataTable) As Guid
            'Find Default Row
            If workingTable Is Nothing Then workingTable = table
            Dim rows As New List(Of DataRow)(From row As DataRow In workingTable.Rows
                                             Where row.RowState <> DataRowState.Deleted _
                                                AndAlso Object.Equals(row("ObjectID"), objectID)
                                             Select row)
            Dim returnRow As DataRow = Nothing
            If rows.Count > 0 Then
                returnRow = rows.FirstOrDefault(Function(r) r("Default") = True)
                If returnRow Is Nothing Then returnRow = rows(0)
                Return returnRow.Field(Of Guid)("ValvivioImage_ID")
            End If
            Return Guid.Empty

        End Function

        ''' <summary>
        ''' Clears every default first so at most one remains. If the link is not found it returns
        ''' False, and the object is left with no default.
        ''' </summary>
        Public Shared Function SetDefault(ByVal objectID As Guid, ByVal imageID As Guid, ByVal workingTable As DataTable) As Boolean
            If workingTable Is Nothing Then workingTable = table
            ClearDefault(objectID, workingTable)
            Dim theRow = (From row As DataRow In workingTable.Rows
                         Where row.RowState <> DataRowState.Deleted _
                            AndAlso (Object.Equals(row("ObjectID"), objectID) _
                            And Object.Equals(row("ValvivioImage_ID"), imageID))).FirstOrDefault
            If theRow IsNot Nothing Then
                theRow("Default") = True
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Deleted rows are skipped because their Current values cannot be read.
        ''' </summary>
        Public Shared Sub ClearDefault(ByVal objectID As Guid, ByVal workingTable As DataTable)
            If workingTable Is Nothing Then workingTable = table
            Dim rows = (From row As DataRow In workingTable.Rows
                         Where row.RowState <> DataRowState.Deleted _
                            AndAlso (Object.Equals(row("ObjectID"), objectID) _
                            And row("Default") = True))
            If rows IsNot Nothing Then
                For Each row In rows
                    row("Default") = False
                Next
            End If


        End Sub

        ''' <summary>
        ''' Populates both tables for the object, then returns the image of its default link, or of
        ''' its first link. Returns Nothing when the schema is missing, the object has no links or
        ''' the image row is absent.
        ''' </summary>
        Public Shared Function GetImage(ByVal ObjectID As Guid, ByVal workingDataSet As DataSet) As Global.Valvivio.ValvivioImage
            If workingDataSet Is Nothing Then workingDataSet = Common.ds
            ValvivioImage.Populate(ObjectID, False, workingDataSet)
            Populate(ObjectID, False, False, workingDataSet.Tables(tableName))
            Dim DBTable = workingDataSet.Tables(tableName)
            If DBTable.Columns.Count = 0 Then Return Nothing

            Dim defaultID = GetDefault(ObjectID, workingDataSet.Tables(tableName))
            If Not Guid.Equals(defaultID, Guid.Empty) Then
                Dim defaultImage = From imageRow As DataRow In workingDataSet.Tables("ValvivioImage").Rows
                                      Where Object.Equals(imageRow("ID"), defaultID)
                If defaultImage.Count > 0 Then Return New Global.Valvivio.ValvivioImage(defaultImage(0))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Deleted rows are matched through their Original ObjectID. Rejecting reverts Modified and
        ''' Deleted rows and removes Added ones.
        ''' </summary>
        Friend Shared Sub RejectChanges(ByVal objectID As Guid, ByVal workingTable As DataTable)
            If workingTable Is Nothing Then workingTable = table
            Dim rows = From row As DataRow In workingTable
                                Where Object.Equals(If(row.RowState = DataRowState.Deleted, row("ObjectID", DataRowVersion.Original), row("ObjectID")), objectID)
            For Each row In rows
                row.RejectChanges()
            Next
        End Sub

        ''' <summary>
        ''' Only Add actions on rows already Unchanged raise ImageAdded.
        ''' </summary>
        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            Select Case e.Action
                Case DataRowAction.Add
                    If e.Row.RowState = DataRowState.Unchanged Then RaiseEvent ImageAdded(e)
            End Select
        End Sub

        ''' <summary>
        ''' Runs on the caller's transaction and connection and leaves the in-memory tables
        ''' untouched. Images are deleted first because their DELETE finds them through the
        ''' ImageLookup join. Deleting the lookups first would leave that join empty and the images
        ''' in place.
        ''' </summary>
        Friend Shared Sub ClearImages(ByVal objectID As Guid, _
                                       ByVal excludePhotoID As Guid, _
                                       ByVal transaction As DbTransaction)

            Using imageCommand As DbCommand = Common.GetNewCommand(90)
                imageCommand.CommandText = "DELETE FROM [ValvivioImage] " _
                                         & "FROM   [ValvivioImage] ki " _
                                         & "       JOIN [ImageLookup] il ON ki.[ID] = il.[ValvivioImage_ID] " _
                                         & "WHERE  il.[ObjectID] = @ObjectID " _
                                         & "       AND ki.[ID] <> @ImageID"
                imageCommand.Parameters.Add(Common.CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", objectID))
                imageCommand.Parameters.Add(Common.CreateParameterWithValue("@ImageID", DbDataType.UniqueIdentifier, 16, "ID", excludePhotoID))
                imageCommand.Connection = transaction.Connection
                imageCommand.Transaction = transaction
                imageCommand.ExecuteNonQuery()
            End Using

            Using imagelookupCommand As DbCommand = Common.GetNewCommand(90)
                ' Removes the remaining links of the object, keeping only the excluded image's
                ' link.
                imagelookupCommand.CommandText = "DELETE FROM [ImageLookup] WHERE [ObjectID] = @ObjectID AND [ValvivioImage_ID] <> @ImageID"
                imagelookupCommand.Parameters.Add(Common.CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", objectID))
                imagelookupCommand.Parameters.Add(Common.CreateParameterWithValue("@ImageID", DbDataType.UniqueIdentifier, 16, "ValvivioImage_ID", excludePhotoID))
                imagelookupCommand.Connection = transaction.Connection
                imagelookupCommand.Transaction = transaction
                imagelookupCommand.ExecuteNonQuery()
            End Using

        End Sub
#End Region

    End Class

End Namespace
