Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class DeviceTransaction

#Region " Data "

    ''' <summary>
    ''' Detached copies of rows deleted locally but not yet saved. A row marked Deleted has no
    ''' current values to read, so these copies keep Device_ID, TransactionType and the settings ID
    ''' available for the lookups below.
    ''' </summary>
    Protected Shared deletedTransactionDevices As List(Of DataRow)
    Protected Shared tableName As String = "DeviceTransaction"
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared fields are initialized in declaration order, so tableName must stay above this line.
    ''' CreateDataAdapter reads it to build the delete command, and later changes to tableName do
    ''' not reach that command.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

#End Region

#Region " Events "

    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As System.EventArgs)
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal transactionSettingsID As Guid, ByVal e As System.EventArgs)

#End Region

#Region " Create Adapter "

    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

        ' Create Select Command
        Dim selectCommand As DbCommand = GetNewCommand(90)
        ' Create Insert Command
        Dim insertCommand As DbCommand = GetNewCommand(90)
        ' Create Update Command
        Dim updateCommand As DbCommand = GetNewCommand(90)
        ' Create Delete Command
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        With selectCommand
            .CommandText = String.Format(
                            "SELECT * FROM DeviceTransaction " &
                            "WHERE TransactionSettings_ID = @TransactionSettings_ID " &
                            "ORDER BY TransactionType")
            ' Only the select command gets its own connection here. Populate opens and closes it
            ' around Fill.
            .Connection = GetNewConnection()
            .Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.SelectCommand = selectCommand
        End With

        ' Insert Command
        With insertCommand
            .CommandText = "InsertDeviceTransaction"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@DeviceType", DbDataType.Int, 4, "DeviceType", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Parent_ID", DbDataType.UniqueIdentifier, 16, "Parent_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@TransactionType", DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.InsertCommand = insertCommand
        End With

        ' Update Command
        With updateCommand
            .CommandText = "UpdateDeviceTransaction"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@DeviceType", DbDataType.Int, 4, "DeviceType", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Parent_ID", DbDataType.UniqueIdentifier, 16, "Parent_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@TransactionType", DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The original ID and RowVersion identify the row as it was loaded. RowVersion is
            ' passed as 8 bytes.
            .Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            theAdapter.UpdateCommand = updateCommand
        End With

        ' Delete Command
        With deleteCommand
            ' A deleted row has only original values, so the key comes from the Original version.
            .CommandText = String.Format("DELETE FROM {0} WHERE ID = @Original_ID", tableName)
            .Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            theAdapter.DeleteCommand = deleteCommand
        End With

        Return theAdapter
    End Function

#End Region

#Region " Populate "

    ''' <summary>
    ''' Runs once before first use. The shared field initializers, including the adapter, have
    ''' already run by then.
    ''' </summary>
    Shared Sub New()
        ' Create the table that will contain the buffered data for this object
        table = CreateTableAndFillSchema(tableName)
        deletedTransactionDevices = New List(Of DataRow)
    End Sub

    ''' <summary>
    ''' Refreshes the buffered links of one settings ID from the database. Rows the database no
    ''' longer has are removed, and new or changed rows are merged in. keepChanges only has an
    ''' effect together with a non-empty wasModifiedIDs.
    ''' </summary>
    Public Overloads Shared Sub Populate(transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional wasModifiedIDs As List(Of Guid) = Nothing)

        ' Check if we can connect, get new data, if not just use what is is stored in the database
        If Not DatabaseState.CanConnect Then
            ' When offline, the buffer is left as it is.
            Return
        End If

        'Check to see if the table has a schema.  If not, attempt to fill it.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
            ' If the FillSchema routine failed, the table is not correctly
            ' structured and therefore data can not be stored in it.
            Return
        End If

        ' Create a new temporary table to store the data about to be fetch from the DB
        Dim tmp As DataTable = ds.Tables(tableName).Clone

        ' Also fetch data not recently added
        SyncLock theAdapter.SelectCommand ' scope is key
            ' The adapter and its command are shared, so the parameter must be set inside the
            ' lock. Set outside it, another thread could change the value before Fill runs.
            theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ' Log the error
                Valvivio.ErrorManagement.LogError(ex.ToString)

                ' Disable database operations
                DatabaseState.CanConnect = False
                ' A failed open turns off database access for every caller until CanConnect is set
                ' again.
                Return
            End Try
            Try
                ' Filling a clone leaves the buffered table untouched until the merge below.
                theAdapter.Fill(tmp) ' fill the temp table with any changes
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Q is deferred and is evaluated again each time it is enumerated. The row-version maximum
        ' and the match search below therefore see the table after the removals in the loop.
        Dim Q = From row As DataRow In ds.Tables(tableName).Rows
        Q = Q.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("TransactionSettings_ID"), transactionSettingsID))

        ' Find takes primary key values in key order, so this relies on the key being settings ID,
        ' Device_ID and TransactionType. Added rows are skipped because they exist only locally
        ' and are not expected in the database yet.
        Dim currentRows As New List(Of DataRow)(From r In Q Where r.RowState <> DataRowState.Added AndAlso
                                                   tmp.Rows.Find(New Object() {transactionSettingsID, r("Device_ID"), r("TransactionType")}) Is Nothing)
        ' Pending-delete copies whose key is also gone from the database are cleared from the list
        ' here, not from the table.
        currentRows.AddRange(From r In deletedTransactionDevices Where Object.Equals(r("TransactionSettings_ID"), transactionSettingsID) AndAlso tmp.Rows.Find(New Object() {transactionSettingsID, r("Device_ID"), r("TransactionType")}) Is Nothing)


        ' Delete all local rows that are not recently added and are no longer present in the DB
        SyncLock ds.Tables(tableName)
        For Each deviceTransactionRow As DataRow In currentRows
            Dim selectedRow As New With {.deviceTransactionID = deviceTransactionRow("ID")}

            Dim deviceTransactionDevice = (From row In deletedTransactionDevices
                                           Where row("ID") = selectedRow.deviceTransactionID).FirstOrDefault

            ' False when wasModifiedIDs is Nothing or empty.
            Dim r As Boolean = Not wasModifiedIDs Is Nothing AndAlso
                               wasModifiedIDs.Count <> 0 AndAlso
                               wasModifiedIDs.Contains(deviceTransactionRow("ID"))

            ' With keepChanges, a listed row that is not a pending-delete copy stays in the buffer
            ' even though the database no longer has it. Pending-delete copies are cleared in
            ' every case.
            If keepChanges Then
                If r AndAlso (deviceTransactionDevice Is Nothing) Then
                    Continue For
                End If
            End If

            ' Handlers receive only the ID. The row is removed after the event.
            RaiseEvent RowDeletedEvent(deviceTransactionRow("ID"), transactionSettingsID, EventArgs.Empty)

            If deviceTransactionDevice IsNot Nothing Then
                deletedTransactionDevices.Remove(deviceTransactionDevice)
            Else
                ' Rows.Remove detaches the row instead of marking it Deleted, so no DELETE is sent
                ' for it on a later save.
                ds.Tables(tableName).Rows.Remove(deviceTransactionRow)
            End If

        Next
        End SyncLock

        ' Set the maximum row version so that only changed rows will be included in subsequent refreshes
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(Q)

        ' Create a list of all rows changed since the maximum row version.
        Dim addedRows As List(Of DataRow) = New List(Of DataRow)(From r In tmp Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)

        'Create a new temporary table to store the data before merging with the ds
        Dim newData As DataTable = ds.Tables(tableName).Clone

        'Create a List to keep track of all ID's that already exist in the ds
        Dim currentRowIDs As New List(Of DataRow)

        ' Only incoming rows with no buffered match on Device_ID and TransactionType are reported
        ' as added. Changed rows that are already buffered are merged without an event.
        Dim currentIDs As New List(Of Guid)

        ' Add all recently modified rows to the new table
        For Each row As DataRow In addedRows.ToArray

            Dim selectedRow As New With {.deviceTransactionRow = row}

            Dim deviceTransactionDevice = (From r In Q
                                           Where Object.Equals(selectedRow.deviceTransactionRow("Device_ID"), r("Device_ID")) AndAlso
                                               CInt(selectedRow.deviceTransactionRow("TransactionType")) = CInt(r("TransactionType")) AndAlso
                                               Object.Equals(selectedRow.deviceTransactionRow("TransactionSettings_ID"), transactionSettingsID)).FirstOrDefault


            If deviceTransactionDevice Is Nothing Then
                currentIDs.Add(row("ID"))
            End If

            ' Every row newer than the buffered maximum is imported, including ones already
            ' buffered, so the merge updates those in place.
            newData.ImportRow(row)

        Next

        ' Merge all changes into the DB
        SyncLock ds.Tables(tableName)
            If newData.Rows.Count > 0 Then

                ' Rows are matched on the primary key. With preserveChanges False, the incoming
                ' database values overwrite matching local rows, unsaved edits included. Columns
                ' missing from the buffered schema are ignored.
                ds.Merge(newData, False, MissingSchemaAction.Ignore)
            End If

        End SyncLock

        If currentIDs.Count > 0 Then
            ' Rows are read back from the buffered table after the merge, so handlers receive the
            ' merged rows and not the temporary copies.
            Dim Q1 = From r As DataRow In ds.Tables(tableName).Rows Where r.RowState <> DataRowState.Deleted AndAlso currentIDs.Contains(CType(r("ID"), Guid))

            ' Raise RowAdded Events

            For Each deviceTransactionRow As DataRow In Q1
                RaiseEvent RowAddedEvent(deviceTransactionRow, EventArgs.Empty)
            Next
        End If

    End Sub

    Public Shared Function GetMaxRowVersion(transactionsettingsID As Guid) As Long

        Return Common.GetMaxRowVersion(tableName, "TransactionSettings_ID", transactionsettingsID)

    End Function

#End Region

#Region " Properties And Methods "

    ''' <summary>
    ''' The result is a deferred query. It reads the buffer when enumerated, not when returned, and
    ''' builds new DeviceTransaction objects on every enumeration.
    ''' </summary>
    Public Shared Function GetDeviceTransactions(transactionSettings As Valvivio.TransactionSettings) As IEnumerable(Of Valvivio.DeviceTransaction)

        ' When offline, an empty sequence is returned even if the buffer holds rows.
        If Not DatabaseState.CanConnect Then
            Return Enumerable.Empty(Of Valvivio.DeviceTransaction)
        End If

        ' Populate the buffered table
        Populate(transactionSettings.ID)

        ' If after the populate the table has no schema it could not have been filled, jsut return an empty list
        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.DeviceTransaction)
        End If

        ' Get the not deleted rows
        Dim Q As EnumerableRowCollection(Of DataRow) =
            From row As DataRow In
                ds.Tables(tableName)
            Where row.RowState <> DataRowState.Deleted

        ' Return the device transactions for the given transactionSettings
        Return From row As DataRow In Q
               Where Object.Equals(row("TransactionSettings_ID"), transactionSettings.ID)
               Select New Valvivio.DeviceTransaction(row, transactionSettings)

    End Function

    ''' <summary>
    ''' NewRow leaves the row Detached, and it joins the table only through Add. DeviceType and
    ''' Parent_ID keep their column defaults.
    ''' </summary>
    Public Shared Function Create(transactionSettingsID As Guid, deviceID As Guid, transaction As [Enum]) As DataRow

        Dim row As DataRow = ds.Tables(tableName).NewRow
        row("ID") = Guid.NewGuid
        row("TransactionSettings_ID") = transactionSettingsID
        row("Device_ID") = deviceID
        row("TransactionType") = transaction

        Return row

    End Function

    ''' <summary>
    ''' The copy is taken before DeleteRow because afterwards the row's current values may no longer
    ''' be readable.
    ''' </summary>
    Public Shared Sub Delete(row As DataRow)

        Dim deletedRow As DataRow = ds.Tables(tableName).NewRow
        For Each col In ds.Tables(tableName).Columns
            deletedRow(col) = row(col)
        Next
        deletedTransactionDevices.Add(deletedRow)
        Common.DeleteRow(row)

    End Sub

    ''' <summary>
    ''' Deletes every link of the settings ID directly in the database, inside the given transaction
    ''' and on its connection. The buffer and the pending-delete list are not touched. Returns the
    ''' number of rows deleted.
    ''' </summary>
    Public Shared Function Delete(transaction As System.Data.Common.DbTransaction, transactionSettingsID As Guid) As Integer

        Dim numberOfRows As Integer
        Using command As DbCommand = GetNewCommand(
                "DELETE FROM DeviceTransaction " &
                    "WHERE TransactionSettings_ID = @TransactionSettings_ID",
                    transaction.Connection, 90)

            command.Transaction = transaction
            command.Parameters.Add(CreateParameterWithValue("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, transactionSettingsID))
            numberOfRows = command.ExecuteNonQuery
        End Using

        Return numberOfRows

    End Function

    Public Shared Function Find(transactionSettingsID As Guid, deviceID As Guid) As DataRow

        ' The primary key also holds TransactionType, so the first row matching both IDs is returned.
        Return (From r As DataRow In ds.Tables(tableName).Rows
                Where r.RowState <> DataRowState.Deleted AndAlso
                      Object.Equals(r("TransactionSettings_ID"), transactionSettingsID) AndAlso
                      Object.Equals(r("Device_ID"), deviceID)).FirstOrDefault

    End Function

    ''' <summary>
    ''' Returns the settings ID that holds a link for this device and transaction type. Returns
    ''' Guid.Empty when offline, when the open fails, or when a matching pending delete exists.
    ''' </summary>
    Public Shared Function CheckIfDeviceTransactionExists(device As Device, transactionType As [Enum]) As Guid

        If Not DatabaseState.CanConnect Then
            Return Guid.Empty
        End If

        Dim deviceTransactionCreatedBeforeSaving As Guid = Guid.Empty
        Dim deviceTransactionQ As IEnumerable(Of DataRow) =
            From deleted In deletedTransactionDevices
            Where
                deleted.RowState <> DataRowState.Deleted AndAlso
                Object.Equals(device.ID, deleted("Device_ID")) AndAlso
                Convert.ToInt32(transactionType) = deleted("TransactionType")
            Select deleted

        ' A pending local delete counts as no link, and the database is not asked.
        If deviceTransactionQ.Count > 0 Then
            Return deviceTransactionCreatedBeforeSaving
        End If

        Dim recentlyAdded As IEnumerable(Of DataRow) =
            From transactionRow As DataRow In ds.Tables(tableName).Rows
            Where
                transactionRow.RowState <> DataRowState.Deleted AndAlso
                Object.Equals(transactionRow("Device_ID"), device.ID) AndAlso
                Convert.ToInt32(transactionType) = transactionRow("TransactionType")

        If recentlyAdded.Count > 0 Then
            ' The first buffered match, from any settings ID, is kept when the database returns no
            ' row.
            deviceTransactionCreatedBeforeSaving = recentlyAdded(0)("TransactionSettings_ID")
        End If

        ' Create our connection and Command objects
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand(90)

                command.CommandText = "SELECT * FROM DeviceTransaction WHERE Device_ID = @Device_ID and TransactionType = @TransactionType"

                ' Set our connection
                command.Connection = connection

                ' Set the parameter for the transaction
                command.Parameters.Add(CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, device.ID))
                command.Parameters.Add(CreateParameterWithValue("@TransactionType", DbDataType.Int, 4, transactionType))

                ' Open the connection
                Try
                    connection.Open()
                Catch ex As Exception
                    ' Log the error
                    Valvivio.ErrorManagement.LogError(ex.ToString)

                    ' Disable database operations
                    DatabaseState.CanConnect = False

                    ' Leave the routine if there is an issue with the DB
                    Return Guid.Empty
                End Try

                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            ' Check if the Transaction Setting ID is not empty and is not the same whitin the reader to add
                            ' Need to do this since there are two types of DeviceTransaction Rows 1. Call Transaction 2. Extra Transactions
                            If deviceTransactionCreatedBeforeSaving = Nothing OrElse
                               Not deviceTransactionCreatedBeforeSaving.Equals(reader("TransactionSettings_ID")) Then

                                ' Either branch leaves the value equal to this row's settings ID,
                                ' so the last row returned wins. The query has no ORDER BY, so
                                ' with several rows that result is not determined.
                                deviceTransactionCreatedBeforeSaving = reader("TransactionSettings_ID")

                            End If

                        End While
                    End If
                End Using
            End Using
        End Using

        Return deviceTransactionCreatedBeforeSaving

    End Function

    ''' <summary>
    ''' Returns True when the settings ID found differs from deviceTransaction.Parent.ID. It also
    ''' returns True when the ID equals Parent.ID, recentlyAdded is True, and the database has a row
    ''' for the device and type. Returns False when offline, when the open fails, when a matching
    ''' pending delete exists, when no settings ID is found, and in every other case.
    ''' </summary>
    Public Shared Function CheckIfDeviceTransactionExists(deviceTransaction As Valvivio.DeviceTransaction, transaction As [Enum], recentlyAdded As Boolean) As Boolean

        If Not DatabaseState.CanConnect Then
            Return False
        End If

        Dim transactionSettingGuidMatch As Boolean
        Dim deviceTransactionCreatedBeforeSaving As Guid = Guid.Empty
        Dim deviceTransactionQ As IEnumerable(Of DataRow) =
            From deleted As DataRow In deletedTransactionDevices
            Where deleted.RowState <> DataRowState.Deleted AndAlso
                  Object.Equals(deviceTransaction.Device.ID, deleted("Device_ID")) AndAlso
                  Convert.ToInt32(transaction) = deleted("TransactionType")
            Select deleted

        If deviceTransactionQ.Count > 0 Then
            Return False
        End If

        Dim dr As IEnumerable(Of DataRow) =
            From row As DataRow In ds.Tables(tableName).Rows
                Where row.RowState <> DataRowState.Deleted AndAlso
                      Object.Equals(row("Device_ID"), deviceTransaction.Device.ID) AndAlso
                      Convert.ToInt32(transaction) = row("TransactionType")

        If dr.Count > 0 Then
            deviceTransactionCreatedBeforeSaving = dr(0)("TransactionSettings_ID")
        End If

        ' This will double check that the old device transactions are still the same e.g database, 
        ' it screened off for only one deviceTransaction.Parent is nothing because it is a call button
        transactionSettingGuidMatch = False

        ' Create our connection and Command objects
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand(90)

                command.CommandText = "SELECT * FROM DeviceTransaction WHERE Device_ID = @Device_ID and TransactionType = @TransactionType"

                ' Set our connection
                command.Connection = connection

                ' Set the parameter for the transaction
                command.Parameters.Add(CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, deviceTransaction.Device.ID))
                command.Parameters.Add(CreateParameterWithValue("@TransactionType", DbDataType.Int, 4, transaction))

                ' Open the connection
                Try
                    connection.Open()
                Catch ex As Exception
                    ' Log the error
                    Valvivio.ErrorManagement.LogError(ex.ToString)

                    ' Disable database operations
                    DatabaseState.CanConnect = False

                    ' Leave the routine if there is an issue with the DB
                    Return False
                End Try

                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        If reader.HasRows Then
                            ' True once the database returns any row for the device and type,
                            ' whatever its settings ID.
                            transactionSettingGuidMatch = reader.HasRows
                        End If
                        While reader.Read
                            ' Check if the Transaction Setting ID is not empty and is not the same whitin the reader to add
                            ' Need to do this since there are two types of DeviceTransaction Rows 1. Call Transaction 2. Extra Transactions
                            If deviceTransactionCreatedBeforeSaving = Nothing OrElse
                               Not deviceTransactionCreatedBeforeSaving.Equals(reader("TransactionSettings_ID")) Then

                                deviceTransactionCreatedBeforeSaving = reader("TransactionSettings_ID")
                            End If
                        End While
                    End If
                End Using

            End Using
        End Using

        If deviceTransactionCreatedBeforeSaving.Equals(Guid.Empty) Then
            Return False
        End If

        ' Parent must not be Nothing once a settings ID has been found.
        If deviceTransactionCreatedBeforeSaving.Equals(deviceTransaction.Parent.ID) Then
            If recentlyAdded = True AndAlso transactionSettingGuidMatch Then
                ' Found one with deviceTransaction.Parent For a row that was recenty added
                Return True
            ElseIf recentlyAdded = True And Not transactionSettingGuidMatch Then
                ' Row lead an orphan life, Create a new transaction for this recently added deviceTransaction.Parent
                Return False
            ElseIf recentlyAdded = False And deviceTransactionCreatedBeforeSaving.Equals(deviceTransaction.Parent.ID) Then
                ' Device Transactions already exist in the database, or there is one row with the guids equal
                Return False
            ElseIf recentlyAdded = False And Not deviceTransactionCreatedBeforeSaving.Equals(deviceTransaction.Parent.ID) Then
                ' It was maybe deleted by another user, allow for a new record to be created
                Return True
            End If
        End If

        'New Record to detect in the transaction setting
        Return True

    End Function

    ''' <summary>
    ''' A detached row that still has original values is put back into the table before saving.
    ''' </summary>
    Public Shared Sub Save(row As DataRow, transaction As Data.Common.DbTransaction)

        If row.RowState = DataRowState.Detached AndAlso
            row.HasVersion(DataRowVersion.Original) Then

            ds.Tables(tableName).Rows.Add(row)

        End If
        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As System.Data.Common.DbTransaction)
        For Each r As DataRow In rows
            If r.RowState = DataRowState.Detached AndAlso
                r.HasVersion(DataRowVersion.Original) Then

                ds.Tables(tableName).Rows.Add(r)

            End If
        Next
        Common.Save(rows, theAdapter, transaction)

    End Sub

    ''' <summary>
    ''' If any pending-delete copy matches the device, type and settings ID, the whole list is
    ''' cleared, not just the matches.
    ''' </summary>
    Public Shared Sub AcceptChanges(row As DataRow, transactionSettingsID As Guid)

        Dim selectedRow As New With {.deviceTransactionRow = row, .transactionSettingsByID = transactionSettingsID}
        Dim deletedDeviceTransactions = From deleted As DataRow In deletedTransactionDevices
                    Where deleted.RowState <> DataRowState.Deleted AndAlso
                        deleted("Device_ID") = selectedRow.deviceTransactionRow("Device_ID") AndAlso
                        CInt(deleted("TransactionType")) = CInt(selectedRow.deviceTransactionRow("TransactionType")) AndAlso
                        selectedRow.transactionSettingsByID = CType(deleted("TransactionSettings_ID"), Guid)

        If deletedDeviceTransactions.Count > 0 Then
            ' ToArray lets the list be emptied while iterating over it.
            For Each deviceTransaction As DataRow In deletedTransactionDevices.ToArray
                deletedTransactionDevices.Remove(deviceTransaction)
            Next
        End If

        Common.AcceptChanges(selectedRow.deviceTransactionRow)

    End Sub

    Public Shared Sub AcceptChanges(rows() As DataRow, transactionSettingsID As Guid)

        If rows.Count > 0 Then
            Dim selectedRowstransactionSettingsByID = New With {
                .transactionSettingsByID = transactionSettingsID
            }

            Dim selectedDeviceTransactions = From deleted As DataRow In deletedTransactionDevices
                        Where deleted.RowState <> DataRowState.Deleted AndAlso
                        CType(deleted("TransactionSettings_ID"), Guid) = selectedRowstransactionSettingsByID.transactionSettingsByID

            ' Any pending-delete copy of this settings ID clears the entire list. An empty rows
            ' array leaves the list untouched.
            If selectedDeviceTransactions.Count > 0 Then
                For Each deviceTransaction As DataRow In deletedTransactionDevices.ToArray
                    deletedTransactionDevices.Remove(deviceTransaction)
                Next
            End If
        End If

        Common.AcceptChanges(rows)

    End Sub

    ''' <summary>
    ''' Re-adding a link withdraws its pending delete, so the existence checks stop treating the
    ''' link as deleted.
    ''' </summary>
    Public Shared Sub Add(row As DataRow)

        Dim selectedRow As New With {.deviceTransaction = row}
        ' ToList captures the matches before removal. Removing from the list while the deferred
        ' query enumerates it would throw.
        Dim deletedDeviceTransactions = (From deleted As DataRow In deletedTransactionDevices
                    Where deleted.RowState <> DataRowState.Deleted AndAlso
                        deleted("Device_ID") = selectedRow.deviceTransaction("Device_ID") AndAlso
                        selectedRow.deviceTransaction("TransactionType") = deleted("TransactionType") AndAlso
                        selectedRow.deviceTransaction("TransactionSettings_ID") = deleted("TransactionSettings_ID")
                    Select deleted).ToList

        For Each deviceTransaction As DataRow In deletedDeviceTransactions
            deletedTransactionDevices.Remove(deviceTransaction)
        Next

        Common.AddRow(selectedRow.deviceTransaction, tableName)

    End Sub

    Public Shared Sub RejectChanges(row As DataRow)

        Dim selectedRow As New With {.deviceTransaction = row}
        Dim deletedDeviceTransactions = From deletedDeviceTransaction As DataRow In deletedTransactionDevices
            Where deletedDeviceTransaction.RowState <> DataRowState.Deleted AndAlso
                  deletedDeviceTransaction.RowState = DataRowState.Detached AndAlso
                  deletedDeviceTransaction("Device_ID") = selectedRow.deviceTransaction("Device_ID") AndAlso
                  selectedRow.deviceTransaction("TransactionType") = deletedDeviceTransaction("TransactionType") AndAlso
                  selectedRow.deviceTransaction("TransactionSettings_ID") = deletedDeviceTransaction("TransactionSettings_ID")
            Select deletedDeviceTransaction

        If deletedDeviceTransactions.Count > 0 Then
            ' ToList captures the matches before removing from the list the query reads.
            For Each deletedDeviceTransaction As DataRow In deletedDeviceTransactions.ToList
                deletedTransactionDevices.Remove(deletedDeviceTransaction)
            Next
        End If
        Common.RejectChanges(selectedRow.deviceTransaction)

    End Sub

    ''' <summary>
    ''' Returns the first active settings ID linked to the device and transaction type. Returns
    ''' Guid.Empty when none is found, when offline, or when the open fails.
    ''' </summary>
    Public Shared Function GetTransactionSettings(Device_ID As Guid, TransType As Integer, Optional DeviceType As Integer = -1) As Guid

        If DatabaseState.CanConnect Then

            Using connection As DbConnection = GetNewConnection()

                Dim selectText = "SELECT DeviceTransaction.TransactionSettings_ID " &
                    "FROM DeviceTransaction " &
                    "INNER JOIN TransactionSettings ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " &
                    "WHERE DeviceTransaction.Device_ID = @Device_ID " &
                          "AND DeviceTransaction.TransactionType = @TransType " &
                          "AND TransactionSettings.Active = 1 "

                ' Account for the case where the device type is a reader and you want to find a transaction settings
                ' relating to that readers parent door.

                If DeviceType <> 18 Then
                    Select Case TransType
                        ' For these transaction types, unless DeviceType is 18, the link is looked
                        ' up on the door that the reader belongs to. The default of -1 takes this
                        ' path.
                        Case 1, 2, 24 To 30, 39, 61, 79, 80 To 83, 158
                            ' The subquery must yield at most one door. With none, the comparison
                            ' matches nothing and the result is empty. With several, the database
                            ' rejects the query.
                            selectText = "SELECT DeviceTransaction.TransactionSettings_ID " &
                            "FROM DeviceTransaction " &
                            "INNER JOIN TransactionSettings ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " &
                            "WHERE DeviceTransaction.Device_ID = (SELECT Door.ID FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID WHERE Reader.ID = @Device_ID) " &
                                  "AND DeviceTransaction.TransactionType = @TransType " &
                                  "AND TransactionSettings.Active = 1 "
                    End Select
                End If

                Using command As DbCommand = GetNewCommand(selectText, connection, 90)

                    ' Set the parameter for the transaction 
                    command.Parameters.Add(CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Device_ID))
                    command.Parameters.Add(CreateParameterWithValue("@TransType", DbDataType.Int, 4, TransType))

                    ' Open the connection
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ' Log the error
                        Valvivio.ErrorManagement.LogError(ex.ToString)

                        ' Disable database operations
                        DatabaseState.CanConnect = False

                        ' Leave the routine if there is an issue with the DB
                        Return Guid.Empty
                    End Try

                    ' return an empty guid if the device is not tied to a transaction
                    Using reader As DbDataReader = command.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read
                                Dim Id As Guid = reader("TransactionSettings_ID")
                                ' There is no ORDER BY, so with several active settings the one
                                ' returned is not determined.
                                Return Id
                            End While
                        End If
                    End Using
                End Using
            End Using
        End If
        'Return a empty guid if the door is not attached to a transaction it will then just use the default door (All readers calling the parent door)
        '    the WS500 will do this with TransactionTypeDoorGroupAddDoor/TransactionTypeDoorGroupRemoveDoor in a Door Group
        'Return a empty guid if the door does not have a transaction and does require transactions because there wont be any and we are not using transaction we will use the default transaction settings
        Return Nothing

    End Function

#End Region

End Class
End Namespace
