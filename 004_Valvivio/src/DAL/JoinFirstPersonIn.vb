' Keeps an in-memory table of time-zone/reader pairs in step with the FirstPersonIn database
' table, one time zone at a time. Populate loads a time zone's rows into a scratch copy, drops
' cached rows the database no longer has (raising a removal event), merges in the fresh rows, then
' raises an added event for each pair that was not cached before. GetFirstPersonInReaders runs
' Populate first and then matches the cached pairs against readers on the site's ACU panels.
' Create, Add, Find, Delete, Save and AcceptChanges work on the shared table and pass persistence
' to the one shared adapter, which treats the (TimeZone_ID, Reader_ID) pair as the row key.
Imports System.Data.Common
Imports EPLEXTools

Namespace DAL
    Friend Class JoinFirstPersonIn

        ''' <summary>
        ''' The same name is used to build the schema and to look the table up in ds.Tables.
        ''' </summary>
        Protected Shared tableName As String = "FirstPersonIn"
        ''' <summary>
        ''' Populate checks its column count to tell whether a schema was actually loaded.
        ''' </summary>
        Private Shared table As DataTable

        Protected Shared timeZoneIDColumnName As String = "TimeZone_ID"
        Protected Shared readerIDColumnName As String = "Reader_ID"

#Region " Data Adapter "
        ''' <summary>
        ''' Built once, when the class is first used, and shared by every caller, so Populate locks
        ''' the select command while it sets the parameter and fills.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreateFirstPersonInDataAdapter()
        Private Shared Function CreateFirstPersonInDataAdapter() As DbDataAdapter

            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter
            Dim selectCommand As DbCommand = Common.GetNewCommand(90)
            Dim insertCommand As DbCommand = Common.GetNewCommand(90)
            Dim updateCommand As DbCommand = Common.GetNewCommand(90)
            Dim deleteCommand As DbCommand = Common.GetNewCommand(90)

            ' Of the four commands, only the select command is given a connection here.
            selectCommand.CommandText = "SELECT * FROM FirstPersonIn WHERE TimeZone_ID = @TimeZone_ID"
            selectCommand.Connection = Common.GetNewConnection()
            selectCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertFirstPersonIn"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Reader_ID", Enums.DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateFirstPersonIn"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Reader_ID", Enums.DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The update procedure receives both the current and the original key values, so a row
            ' whose key columns were edited can still be found by its old pair.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_Reader_ID", Enums.DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            ' Deleted rows expose only their Original version, so the delete matches on the
            ' original pair.
            deleteCommand.CommandText = "DELETE FROM FirstPersonIn WHERE TimeZone_ID = @Original_TimeZone_ID AND Reader_ID = @Original_Reader_ID"
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Reader_ID", Enums.DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = deleteCommand

            Return adapter

        End Function
#End Region

        ''' <summary>
        ''' Runs after the adapter field initializer and before any shared member is used.
        ''' </summary>
        Shared Sub New()
            'Create the table and the schema
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

#Region " Events "

        Shared Event FirstPersonInReaderRemoved(ByVal timeZoneID As Guid, ByVal readerID As Guid)
        Shared Event FirstPersonInReaderAdded(ByVal timeZoneID As Guid, ByVal readerID As Guid)

#End Region

#Region " Populate "
        ''' <summary>
        ''' The database is queried unless keepChanges and wasModified are both True; any other
        ''' combination refreshes the time zone.
        ''' </summary>
        Public Shared Sub Populate( _
            ByVal timeZoneID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

            ' Once a connection attempt has failed, the flag is set False and later calls return
            ' here without touching the table.
            If Not DbExtensions.DatabaseState.CanConnect Then
                ' Might not even have tables available yet.
                Exit Sub
            End If

            ' An empty schema gets one more load attempt; if that also fails, the cache is left as
            ' it is.
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Exit Sub
                End If
            End If

            ' Fill the datatable with a temp datatable because we need to do table specific stuff
            If Not (keepChanges = True And wasModified = True) Then

                ' Copy schema to a temp datatable
                Dim tempTable As DataTable = ds.Tables(tableName).Clone

                ' Setting the parameter, opening, filling and closing must stay under one lock, or
                ' two threads could swap time zones on the shared command.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@TimeZone_ID").Value = timeZoneID

                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        ' Failing to open marks the database unreachable, which turns later
                        ' Populate calls into no-ops.
                        DbExtensions.DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    Try
                        ' Fill the temp datatable
                        theAdapter.Fill(tempTable)
                    Finally
                        ' The connection is closed even when Fill throws; the exception still
                        ' reaches the caller.
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' Remove rows
                Dim oldRows As New List(Of DataRow)(table.Select( _
                    "TimeZone_ID = '" & timeZoneID.ToString & "' " _
                    , Nothing, DataViewRowState.OriginalRows))
                ' Deleted rows can be collected twice; after the first pass removes a row it is
                ' Detached, and the check below skips the second pass.
                oldRows.AddRange(table.Select( _
                    "TimeZone_ID = '" & timeZoneID.ToString & "' " _
                    , Nothing, DataViewRowState.Deleted))
                ' Rows are removed inside the loop, so the loop iterates over an array copy.
                For Each oldRow As DataRow In oldRows.ToArray
                    If oldRow.RowState = DataRowState.Detached Then
                        GoTo nextRow
                    End If
                    Dim version As DataRowVersion
                    ' Reading Default on a deleted row throws, and an edited row is matched by the
                    ' key it had when loaded, so both use Original.
                    If oldRow.RowState = DataRowState.Deleted Or oldRow.RowState = DataRowState.Modified Then
                        version = DataRowVersion.Original
                    Else
                        version = DataRowVersion.Default
                    End If
                    ' Find depends on the primary key that Clone copied from the cached schema.
                    Dim newRow As DataRow = tempTable.Rows.Find(New Object() {oldRow(timeZoneIDColumnName, version), oldRow(readerIDColumnName, version)})
                    If newRow Is Nothing And oldRow.RowState <> DataRowState.Added Then
                        ' The event fires before the row is removed, so handlers still get its key
                        ' values.
                        RaiseEvent FirstPersonInReaderRemoved(oldRow(timeZoneIDColumnName, version), oldRow(readerIDColumnName, version))
                        SyncLock ds.Tables(tableName)
                            ds.Tables(tableName).Rows.Remove(oldRow)
                        End SyncLock
                    End If
nextRow:
                Next

                Dim newReaderRows As New List(Of DataRow)
                ' Add newRows from parent.
                For Each row As DataRow In tempTable.Rows
                    ' Example: if the database returns readers A and B and the cache held only A,
                    ' B has no join row and is queued as newly added.
                    Dim readerIDForJoin = row("Reader_ID")
                    Dim joinRow As DataRow = oldRows.Where( _
                        Function(x)
                            Dim version As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                            Return (Not x.RowState = DataRowState.Detached) _
                                AndAlso (Object.Equals(x("TimeZone_ID", version), timeZoneID) _
                                And Object.Equals(x("Reader_ID", version), readerIDForJoin))
                        End Function).FirstOrDefault
                    If joinRow Is Nothing Then
                        newReaderRows.Add(row)
                    End If
                Next

                SyncLock ds.Tables(tableName)
                    ' With preserveChanges False, incoming values replace those of cached rows
                    ' that share a key, and extra source columns are ignored.
                    table.Merge(tempTable, False, MissingSchemaAction.Ignore)
                End SyncLock

                ' Added events are raised after the merge, so handlers can already find the new
                ' rows in the table.
                For Each newReaderRow As DataRow In newReaderRows
                    RaiseEvent FirstPersonInReaderAdded(newReaderRow(timeZoneIDColumnName), newReaderRow(readerIDColumnName))
                Next

            End If

        End Sub
#End Region

        ''' <summary>
        ''' Only readers on panels of type ACU are considered; a reader linked to the time zone but
        ''' on some other panel type is not returned.
        ''' </summary>
        Public Shared Function GetFirstPersonInReaders(ByVal timeZoneID As Guid, ByVal site As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.Reader)

            Populate(timeZoneID)

            ' Returns an empty sequence when no schema could be loaded, because the column lookups
            ' below would fail.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of Global.Valvivio.Reader)()
            End If

            Dim acus As IEnumerable(Of Global.Valvivio.ACU) = _
                From p In site.Panels _
                Where TypeOf p Is Global.Valvivio.ACU _
                Select CType(p, Global.Valvivio.ACU)

            Dim readers As New List(Of Global.Valvivio.Reader)
            For Each acuPanel As Global.Valvivio.ACU In acus
                For Each acuReader As Global.Valvivio.Reader In acuPanel.Readers
                    readers.Add(acuReader)
                Next
            Next

            ' Deleted rows are left out because their current values cannot be read.
            Dim joinTableRows = _
                From joinRows In ds.Tables(tableName).AsEnumerable() _
                Where Not joinRows.RowState = DataRowState.Deleted

            Dim joinTableReaders As IEnumerable(Of Global.Valvivio.Reader) = _
                From reader In readers _
                Join joinTableRow In joinTableRows _
                On reader.ID Equals joinTableRow("Reader_ID") _
                Where Object.Equals(joinTableRow("TimeZone_ID"), timeZoneID) _
                Select reader

            ' The query is deferred, so the join runs when the caller enumerates it and reflects
            ' the table as it is at that moment.
            Return joinTableReaders

        End Function


#Region " Data Access "

        ''' <summary>
        ''' The row is only built from the table's schema; it stays detached until Add is called.
        ''' </summary>
        Public Shared Function Create(ByVal timeZoneID As Guid, ByVal readerID As Guid) As DataRow

            ' Create a new row from a specified table

            Dim row As DataRow = ds.Tables(tableName).NewRow
            row.Item(timeZoneIDColumnName) = timeZoneID
            row.Item(readerIDColumnName) = readerID
            Return row

        End Function

        ''' <summary>
        ''' Returns Nothing when no row has that key pair.
        ''' </summary>
        Public Shared Function Find(ByVal timeZoneID As Guid, ByVal readerID As Guid) As DataRow

            ' Look up a row in the table.
            Return ds.Tables(tableName).Rows.Find(New Object() {timeZoneID, readerID})

        End Function

        Public Shared Sub Delete(ByVal row As DataRow)

            DeleteRow(row)

        End Sub

        ''' <summary>
        ''' The rows are written through the shared adapter's commands within the given transaction.
        ''' </summary>
        Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)

            Common.Save(rows, theAdapter, transaction)

        End Sub

        ''' <summary>
        ''' Rows that are already attached are left alone, so calling Add twice on the same row does
        ''' nothing.
        ''' </summary>
        Public Shared Sub Add(ByVal row As DataRow)

            ' Add a row to the table
            If row.RowState = DataRowState.Detached Then
                ds.Tables(tableName).Rows.Add(row)
            End If

        End Sub

        ''' <summary>
        ''' Intended for use once Save has succeeded, so the saved rows are treated as unchanged.
        ''' </summary>
        Public Shared Sub AcceptChanges(ByVal rows As DataRow())

            Common.AcceptChanges(rows)

        End Sub

#End Region

    End Class
End Namespace
