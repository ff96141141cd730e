' Keeps the dataset's BankFloors table, which links banks to floors by the key pair Bank_ID and
' Floor_ID, in step with the database. A shared adapter, built once by the static constructor,
' selects one bank's links with SQL, writes inserts and updates through stored procedures and
' deletes with SQL keyed on original values. Populate fetches a bank's rows into a scratch copy,
' reconciles them with local rows according to keepChanges and wasModified, merges them and raises
' RowDeletedEvent and RowAddedEvent for rows that vanished or appeared. The other members look up,
' create, delete, save and accept rows, delegating to helpers in Common.
Imports System.Data.Common

Namespace DAL
    Friend Class JoinBankFloors
        Protected Const tableName As String = "BankFloors"
        Private Shared table As DataTable
        Protected Shared theAdapter As DbDataAdapter

        ''' <summary>
        ''' Raised by Populate after the merge, once per floor ID that no local row matched;
        ''' floorRow is whatever Floor.Find returns for that ID.
        ''' </summary>
        Friend Shared Event RowAddedEvent(ByVal bankID As Guid, ByVal floorID As Guid, ByVal floorRow As DataRow)
        ''' <summary>
        ''' Raised by Populate just before a local row is removed from the dataset table, with the
        ''' row's original key values.
        ''' </summary>
        Friend Shared Event RowDeletedEvent(ByVal bankID As Guid, ByVal floorID As Guid)


#Region "DataAdapter"
        ''' <summary>
        ''' Runs once, before the class is first used, so every shared method can rely on the
        ''' adapter and the schema table already existing.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateDataAdapter()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateDataAdapter() As DbDataAdapter
            ' Create a DataAdapter. 
            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()

            ' Create command for SELECT statement. 
            Dim selectCommand As DbCommand = Common.GetNewCommand(90)
            selectCommand.CommandText = "SELECT * FROM BankFloors WHERE Bank_ID = @Bank_ID"
            selectCommand.Connection = Common.GetNewConnection()
            selectCommand.Parameters.Add(Common.CreateParameter("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            ' Create command for INSERT statement. 
            Dim insertCommand As DbCommand = Common.GetNewCommand(90)
            insertCommand.CommandText = "InsertBankFloors"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(Common.CreateParameter("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Floor_ID", Enums.DbDataType.UniqueIdentifier, 16, "Floor_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            ' Create command for UPDATE statement. 
            Dim updateCommand As DbCommand = Common.GetNewCommand(90)
            updateCommand.CommandText = "UpdateBankFloors"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(Common.CreateParameter("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Floor_ID", Enums.DbDataType.UniqueIdentifier, 16, "Floor_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Update and delete bind key parameters to the Original row version, so the database
            ' record is found by the key it was loaded with even if the row's key was edited.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_Floor_ID", Enums.DbDataType.UniqueIdentifier, 16, "Floor_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            ' Create command for DELETE statement. 
            Dim deleteCommand As DbCommand = Common.GetNewCommand(90)
            ' A deleted DataRow has no Current version, so the delete command can only read the
            ' key from the Original version.
            deleteCommand.CommandText = "DELETE FROM BankFloors WHERE Bank_ID = @Original_Bank_ID AND Floor_ID = @Original_Floor_ID"
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Floor_ID", Enums.DbDataType.UniqueIdentifier, 16, "Floor_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function
#End Region

        Public Shared Sub Populate(ByVal bankID As Guid, ByVal keepChanges As Boolean, ByVal wasModified As Boolean)
            ' Does nothing when the database is marked unreachable; a failed open below sets that
            ' flag, so later calls are skipped too.
            If DatabaseState.CanConnect Then
                If table.Columns.Count = 0 Then
                    If Not FillSchema(table) Then
                        Exit Sub
                    End If
                End If

                ' The fetched rows go into an empty clone with the same schema and key, so they
                ' can be compared with local rows before anything in the dataset changes.
                Dim theDataTable As DataTable = ds.Tables(tableName).Clone()

                ' The select command, its parameter and its connection are shared, so the lock
                ' keeps concurrent Populate calls from overwriting each other's Bank_ID or closing
                ' each other's connection.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Bank_ID").Value = bankID
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    Try
                        theAdapter.Fill(theDataTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' The snapshot holds this bank's Added, Unchanged and Modified rows, with Deleted
                ' rows appended. The deleted-state Select matches the filter against original
                ' values, which are the only ones a deleted row has.
                Dim existingDataRows As New List(Of DataRow)(ds.Tables(tableName).Select(String.Format("Bank_ID = '{0}'", bankID), Nothing, DataViewRowState.CurrentRows))
                existingDataRows.AddRange(ds.Tables(tableName).Select(String.Format("Bank_ID = '{0}'", bankID), Nothing, DataViewRowState.Deleted))

                ' This first pass settles only locally Modified and Deleted rows; rows it removes
                ' become Detached and are skipped by the second pass.
                If keepChanges AndAlso wasModified Then
                    Dim changedDataRows As DataRow() = ds.Tables(tableName).Select(String.Format("Bank_ID = '{0}'", bankID), Nothing, DataViewRowState.ModifiedCurrent)
                    Dim deletedRows As DataRow() = ds.Tables(tableName).Select(String.Format("Bank_ID = '{0}'", bankID), Nothing, DataViewRowState.Deleted)
                    Dim changedRows As New List(Of DataRow)
                    If Not changedDataRows Is Nothing AndAlso changedDataRows.Length > 0 Then
                        changedRows.AddRange(changedDataRows)
                    End If
                    If Not deletedRows Is Nothing AndAlso deletedRows.Length > 0 Then
                        changedRows.AddRange(deletedRows)
                    End If

                    For Each existingRow As DataRow In changedRows
                        ' Deleted rows can only be read through Original, and Modified rows are
                        ' matched by the key the server knew them under, so both use Original;
                        ' Added and Unchanged rows use Current.
                        Dim theVersion As DataRowVersion = If(existingRow.RowState = DataRowState.Deleted Or existingRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                        Dim newRow As DataRow = theDataTable.Rows.Find( _
                                New Object() _
                                        { _
                                        existingRow("Bank_ID", theVersion), _
                                        existingRow("Floor_ID", theVersion)
                                        })

                        ' Only Modified and Deleted rows are in changedRows, so this branch
                        ' catches a locally edited row whose original key the server no longer
                        ' returns. The row is re-marked as Added with its edits kept, so a later
                        ' save inserts it again.
                        If newRow Is Nothing AndAlso
                                existingRow.RowState <> DataRowState.Added AndAlso
                                existingRow.RowState <> DataRowState.Deleted Then
                            'the same row was deleted in the newly arrived table
                            'remove it but keep your changes
                            Dim existingCurrentRow As DataRow = ds.Tables(tableName).Rows.Find( _
                                New Object() _
                                        { _
                                        existingRow("Bank_ID", theVersion), _
                                        existingRow("Floor_ID", theVersion)
                                        })

                            ' When the key lookup misses, for example because the key itself was
                            ' edited, the row is left untouched.
                            If Not existingCurrentRow Is Nothing Then
                                Dim newTempRow As DataRow = ds.Tables(tableName).NewRow()
                                For Each theColumn As DataColumn In ds.Tables(tableName).Columns
                                    If Not theColumn.ReadOnly Then
                                        newTempRow(theColumn.ColumnName) = existingCurrentRow(theColumn.ColumnName)
                                    End If
                                Next

                                'this next call will fail if we call the newTempRow.ResetOriginalValues()
                                existingCurrentRow.RejectChanges()
                                ' SetAdded only works on an Unchanged row, which is why
                                ' RejectChanges runs first. The non-read-only values saved in
                                ' newTempRow are then written back, leaving an Added row that
                                ' carries the local edits.
                                existingCurrentRow.SetAdded()

                                For Each theColumn As DataColumn In ds.Tables(tableName).Columns
                                    If Not theColumn.ReadOnly Then
                                        existingCurrentRow(theColumn.ColumnName) = newTempRow(theColumn.ColumnName)
                                    End If
                                Next
                            End If

                        ElseIf existingRow.RowState = DataRowState.Deleted Then
                            'this row was deleted from the current row but has a change in the newly arrived table
                            'delete the row from the current table regardless of any changes
                            RaiseEvent RowDeletedEvent( _
                                            existingRow("Bank_ID", DataRowVersion.Original), _
                                            existingRow("Floor_ID", DataRowVersion.Original))
                            ' Every local deletion in this bank is dropped from the table whether
                            ' or not the server still has the row. If it does, the row is Detached
                            ' now, so the new-row scan below treats it as new and announces it
                            ' again after the merge.
                            SyncLock ds.Tables(tableName)
                                ds.Tables(tableName).Rows.Remove(existingRow)
                            End SyncLock

                        End If
                    Next
                End If

                ' The second pass compares every surviving snapshot row with the fetched rows;
                ' locally Added rows are never removed here.
                For Each existingRow As DataRow In existingDataRows
                    If existingRow.RowState <> DataRowState.Detached Then
                        Dim theVersion As DataRowVersion = If(existingRow.RowState = DataRowState.Deleted Or existingRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                        Dim newRow As DataRow = theDataTable.Rows.Find( _
                        New Object() _
                                { _
                                existingRow("Bank_ID", theVersion), _
                                existingRow("Floor_ID", theVersion)
                                })

                        ' A non-Added local row missing from the fetched rows is normally removed
                        ' after raising RowDeletedEvent. For example, local Unchanged (B, F) that
                        ' is absent from the server is removed, unless keepChanges and wasModified
                        ' are both set.
                        If newRow Is Nothing And existingRow.RowState <> DataRowState.Added Then
                            'the newTable doesn't have a row that the ds does
                            If keepChanges AndAlso wasModified AndAlso existingRow.RowState = DataRowState.Unchanged Then
                                'we have the same row marked as deleted in the current table and the newData table doesn't have it
                                'we need to mark it as added
                                Dim rowToAccept As DataRow = ds.Tables(tableName).Rows.Find( _
                                New Object() _
                                        { _
                                        existingRow("Bank_ID", theVersion), _
                                        existingRow("Floor_ID", theVersion)
                                        })

                                ' Under keepChanges and wasModified, an Unchanged row the server
                                ' lacks is kept and re-marked as Added, so a later save inserts it
                                ' back.
                                If Not rowToAccept Is Nothing Then
                                    rowToAccept.SetAdded()
                                End If
                            Else
                                RaiseEvent RowDeletedEvent( _
                                                existingRow("Bank_ID", DataRowVersion.Original), _
                                                existingRow("Floor_ID", DataRowVersion.Original))
                                SyncLock ds.Tables(tableName)
                                    ds.Tables(tableName).Rows.Remove(existingRow)
                                End SyncLock
                            End If

                        ElseIf newRow Is Nothing = False Then
                            'the newTable has the row so we need to see if changes are to be preserved
                            If keepChanges Then
                                'we save only the changed values
                                If wasModified Then
                                    'only the current fields
                                    For Each col As DataColumn In ds.Tables(tableName).Columns
                                        ' Each edited, writable column is copied onto the fetched
                                        ' row, so the Merge below carries the local value into the
                                        ' dataset instead of the server's; when keepChanges is
                                        ' False the fetched values win.
                                        If Not col.ReadOnly AndAlso ColumnWasChanged(existingRow, col) Then
                                            newRow(col.ColumnName) = existingRow(col.ColumnName)
                                        End If
                                    Next
                                End If
                            Else
                                'we discard the changes
                            End If
                        End If
                    End If
                Next

                ' Floor IDs collected here are announced only after the merge, so handlers can
                ' already find the merged rows.
                Dim newRows As New List(Of Guid)

                'let's add the new rows
                For Each newRow In theDataTable.Rows
                    Dim newBankID As Object = newRow("Bank_ID")
                    Dim newFloorID As Object = newRow("Floor_ID")
                    ' A fetched row counts as new when no non-Detached snapshot row has the same
                    ' key, again read through Original for Deleted and Modified rows.
                    Dim existingRow As DataRow = existingDataRows.FirstOrDefault(
                        Function(x As DataRow)
                            Dim rowVersion As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                            Return x.RowState <> DataRowState.Detached AndAlso
                                (Object.Equals(x("Bank_ID", rowVersion), newBankID) And Object.Equals(x("Floor_ID", rowVersion), newFloorID))
                        End Function)
                    If existingRow Is Nothing Then
                        'did we find it?
                        'nope, let's add new
                        newRows.Add(newFloorID)
                    End If
                Next

                SyncLock ds.Tables(tableName)
                    ' With preserveChanges False, the fetched values overwrite the matching local
                    ' rows. Fetched rows with no local match are added, and columns the dataset
                    ' table lacks are ignored.
                    ds.Tables(tableName).Merge(theDataTable, False, MissingSchemaAction.Ignore)
                End SyncLock

                'now that we have added it, raise event to display
                For Each floorID In newRows
                    RaiseEvent RowAddedEvent(bankID, floorID, Floor.Find(floorID))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Refreshes the floors first and then this bank's links, keeping local changes
        ''' (keepChanges True, wasModified False). The query itself runs lazily, only when the
        ''' result is enumerated.
        ''' </summary>
        Public Shared Function GetBankFloors(ByVal bank As Global.Valvivio.Bank) As IEnumerable(Of Global.Valvivio.Floor)
            Floor.Populate(bank.ID, False, Nothing)
            Populate(bank.ID, True, False)

            ' Joins non-deleted floor rows on ID to non-deleted link rows on Floor_ID, keeps links
            ' whose Bank_ID equals the bank's ID and wraps each floor row in a Floor object bound
            ' to the bank.
            Return From floors In ds.Tables("Floor").AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted).Join( _
                            ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted), _
                            Function(floorRow) floorRow("ID"), _
                            Function(bankFloorRow) bankFloorRow("Floor_ID"), _
                            Function(floorRow, bankFloorRow) New With {.floorRow = floorRow, .bankFloorRow = bankFloorRow})
                    Where Object.Equals(floors.bankFloorRow("Bank_ID"), bank.ID) _
                    Select New Global.Valvivio.Floor(floors.floorRow, bank)
        End Function

        ''' <summary>
        ''' Returns the row already present for the key pair if there is one, so calling it twice
        ''' with the same IDs yields one row rather than a duplicate key.
        ''' </summary>
        Public Shared Function Create(ByVal bankID As Guid, ByVal floorID As Guid) As DataRow
            Dim row As DataRow = Find(bankID, floorID)
            If row Is Nothing Then
                'let's create a new row
                row = ds.Tables(tableName).NewRow
                row("Bank_ID") = bankID
                row("Floor_ID") = floorID
                table.Rows.Add(row)
            End If
            Return row
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            ' The key pair is looked up before the row is added, so adding a row whose key already
            ' exists does nothing.
            If Not ds.Tables(tableName).Rows.Contains( _
                    New Object() {row("Bank_ID"), row("Floor_ID")}) Then
                'we only add it if it's not already there
                AddRow(row, tableName)
            End If
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' The shared adapter's commands, together with the caller's transaction, decide whether
        ''' the row is inserted, updated or deleted according to its RowState.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        Public Shared Function Find(ByVal bankID As Guid, ByVal floorID As Guid) As DataRow
            ' Rows.Find needs the table's primary key to be (Bank_ID, Floor_ID) in that order. It
            ' returns Nothing when there is no match and can return a row that is marked Deleted.
            Return ds.Tables(tableName).Rows.Find(New Object() {bankID, floorID})
        End Function

        Public Shared Function Find(ByVal bankID As Guid) As IEnumerable(Of DataRow)
            ' Deleted rows are filtered out before Bank_ID is read, because reading the Current
            ' version of a deleted row throws. The query is lazy, so it reflects the table at the
            ' time it is enumerated.
            Return From row In ds.Tables(tableName).Rows.Cast(Of Object) _
                    Let r = (CType(row, DataRow))
                    Where r.RowState <> DataRowState.Deleted AndAlso CType(r("Bank_ID"), Guid) = bankID _
                    Select r
        End Function

        Public Shared Function FindByFloor(ByVal floorID As Guid) As DataRow
            ' Select without a row-state argument searches only current rows and returns the first
            ' match or Nothing. When a floor is linked to several banks, which bank's row comes
            ' back is not defined.
            Return ds.Tables(tableName).Select(String.Format("Floor_ID = '{0}'", floorID)).FirstOrDefault()
        End Function

    End Class

End Namespace
