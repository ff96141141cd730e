''' <summary>
''' Holds one setting that ties a device to a transaction type inside a TransactionSettings group,
''' backed by a DataRow. The device is found lazily from the row's Parent_ID and Device_ID within
''' the parent site, and the stored transaction number is given an enum type that matches the device
''' type. Validation asks the data layer whether the same device and transaction are already
''' assigned elsewhere. Saving and deleting add the row to lists that the caller supplies. System
''' log entries are built at delete or save time and written by SystemLoggingSave inside the
''' caller's database transaction. After that, SystemLoggingAccept or SystemLoggingReject must run
''' so that the next save starts with no pending entries.
''' </summary>
Public Class DeviceTransaction
    Inherits Base

#Region "Fields"

    ''' <summary>
    ''' Cached device. It is set by the creating constructor or resolved on first access through
    ''' InitializeDevice. It stays Nothing if the IDs in the row match no object in the site.
    ''' </summary>
    Private _device As Device
    ''' <summary>
    ''' Site taken from the owning TransactionSettings. Every device lookup and every log entry is
    ''' scoped to it.
    ''' </summary>
    Private parentSite As Site
    ''' <summary>
    ''' Pending "Created" log entry. It is built by SystemLoggingSave and cleared by
    ''' SystemLoggingAccept or SystemLoggingReject.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Pending "Deleted" log entry. It is built once by Delete(rowsToDelete), and its presence
    ''' makes SystemLoggingSave write it in place of a creation entry.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing


#End Region

#Region "Events"

    Friend Delegate Sub DeviceTransactionRejectedEventEventHandler(ByVal sender As DeviceTransaction)

    ''' <summary>
    ''' Raised by RejectChanges when rejecting leaves the row Detached, meaning this transaction no
    ''' longer exists.
    ''' </summary>
    Friend Event DeviceTransactionRejectedEvent As DeviceTransactionRejectedEventEventHandler

#End Region

#Region "Properties"

    ''' <summary>
    ''' Lazy accessor. While the device cannot be resolved, each read runs the lookup again instead
    ''' of caching a failure.
    ''' </summary>
    Public Property Device() As Device
        Get
            If _device Is Nothing Then
                InitializeDevice()
            End If
            Return _device
        End Get
        Set(value As Device)
            _device = value
        End Set
    End Property

    ''' <summary>
    ''' The device type this transaction is meant for.
    ''' </summary>
    Public ReadOnly Property DeviceType() As Enums.DeviceType
        Get
            Return _row("DeviceType")
        End Get
    End Property

    ''' <summary>
    ''' Converts the stored integer into the enum family for the device type. For example, a Door
    ''' row returns a DoorTransactions value. ACU and ECU share PanelTransactions.
    ''' </summary>
    Public ReadOnly Property TransactionType() As [Enum]
        Get
            Select Case (DeviceType)
                Case Enums.DeviceType.Door
                    Return CType(_row("TransactionType"), Enums.DoorTransactions)
                Case Enums.DeviceType.Reader
                    Return CType(_row("TransactionType"), Enums.ReaderAndKeypadTransactions)
                Case Enums.DeviceType.AuxiliaryOutput
                    Return CType(_row("TransactionType"), Enums.OutputTransactions)
                Case Enums.DeviceType.Input
                    Return CType(_row("TransactionType"), Enums.InputTransactions)
                Case Enums.DeviceType.IOCB
                    ' IOCB devices need the resolved device, because the enum family depends on
                    ' whether the board is an input or an output.
                    Select Case (TryCast(Device, IOCB).Type)
                        Case Enums.IOCBType.Input
                            Return CType(_row("TransactionType"), Enums.IOCBInputTransactions)
                        Case Enums.IOCBType.Output
                            Return CType(_row("TransactionType"), Enums.IOCBOutputTransactions)
                    End Select
                Case Enums.DeviceType.ACU
                    Return CType(_row("TransactionType"), Enums.PanelTransactions)
                Case Enums.DeviceType.ECU
                    Return CType(_row("TransactionType"), Enums.PanelTransactions)
                Case Enums.DeviceType.Floor
                    Return CType(_row("TransactionType"), Enums.FloorTransactions)
                Case Enums.DeviceType.ICU
                    Return CType(_row("TransactionType"), Enums.IntrusionPanelTransactions)
                Case Enums.DeviceType.IntrusionPartition
                    Return CType(_row("TransactionType"), Enums.IntrusionPartitionTransactions)
                Case Enums.DeviceType.IntrusionZone
                    Return CType(_row("TransactionType"), Enums.IntrusionZoneTransactions)
                Case Enums.DeviceType.IntrusionArea
                    Return CType(_row("TransactionType"), Enums.IntrusionAreaTransactions)
                Case Enums.DeviceType.EPlexDoor
                    Return CType(_row("TransactionType"), Enums.EPlexTransactions)
            End Select
            ' Fallback for device types not listed above, and for an IOCB whose Type is neither
            ' Input nor Output.
            Return CType(_row("TransactionType"), [Enum])
        End Get
    End Property


#End Region

#Region "Property Overrides"
    ''' <summary>
    ''' Returns the validation message for a property. A deleted row always yields an empty string.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim valueToReturn As String = ""
            If Not _row.RowState = DataRowState.Deleted Then
                valueToReturn = MyBase.Item(propertyName)
                ' The duplicate check runs only when the base class reports no error for the
                ' property, so the base message takes precedence.
                If String.IsNullOrEmpty(valueToReturn) Then
                    Select Case propertyName
                        Case "Device"
                            If CheckIfDeviceTransactionExists(Me, Me.TransactionType) Then
                                ' Produces a message in the form "<device name> <HasEventSetting
                                ' resource> <transaction type>".
                                valueToReturn = String.Format("{0} {1} {2}", Device.Name, GetResource("HasEventSettingFor"), TransactionType)
                            End If
                    End Select
                End If
            End If
            Return valueToReturn
        End Get
    End Property

#End Region

#Region "Constructors"


    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
        parentSite = parentTransactionSettings.Parent
    End Sub

    ''' <summary>
    ''' Creates a new row through the data layer and fills in its identifying columns. _device must
    ''' be assigned before Parent_ID is read from it.
    ''' </summary>
    Protected Friend Sub New(ByVal device As Device, ByVal transactionType As [Enum], ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(Valvivio.DAL.DeviceTransaction.Create(parentTransactionSettings.ID, device.ID, transactionType), parentTransactionSettings)
        _device = device
        parentSite = parentTransactionSettings.Parent
        _row("Parent_ID") = _device.Parent.ID
        ' The device's class name is parsed as a DeviceType name, ignoring case. A Door instance
        ' gives Enums.DeviceType.Door. A class whose name matches no member makes Enum.Parse
        ' throw.
        Dim typeEnum As Integer = CType([Enum].Parse(GetType(Enums.DeviceType), device.GetType().Name, True), Enums.DeviceType)
        _row("DeviceType") = typeEnum
        _row("TransactionType") = transactionType
    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Extends the base validation with the duplicate-assignment check that the Item indexer
    ''' exposes under the "Device" key.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim isValid As Boolean = MyBase.Validate(validationErrors)
        Dim deviceError As String = Item("Device")
        If Not String.IsNullOrEmpty(deviceError) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Device"}, deviceError))
            isValid = False
        End If
        Return isValid
    End Function

#End Region

#Region "Friend Functions"
    ''' <summary>
    ''' Registers the row with the data layer. It then queues the row for saving only if the row has
    ''' changes and is not already in the list, so repeated calls add it once.
    ''' </summary>
    Friend Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        DAL.DeviceTransaction.Add(_row)
        If _row.RowState <> DataRowState.Unchanged Then
            If Not rowsToSave.Contains(_row) Then
                rowsToSave.Add(_row)
            End If
        End If

    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.DeviceTransaction.Delete(_row)
    End Sub

    ''' <summary>
    ''' Builds the deletion log entry only on the first call, so repeated deletes do not create
    ''' several entries. The memo captures names now, while the device is still reachable.
    ''' </summary>
    Friend Overloads Sub Delete(ByVal rowsToDelete As List(Of DataRow))
        If _deletedSystemTransaction Is Nothing Then
            Dim memo As New Text.StringBuilder("")
            memo.Append("Device: " & Device.Name & Environment.NewLine)
            memo.AppendLine("Device Type: " & GetEnumResource(DeviceType))
            memo.AppendLine("Transaction: " & GetEnumResource(TransactionType))
            memo.AppendLine("Device Is Component Of: " & Device.Parent.Name & Environment.NewLine)
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, parentSite, memo.ToString, Parent.Name)
        End If
        Me.Delete()
        ' A row that stays attached after deletion must be removed from the store, so it is
        ' queued.
        If Not rowsToDelete.Contains(_row) Then
            If _row.RowState <> DataRowState.Detached Then
                rowsToDelete.Add(_row)
            End If
        End If
        ' A row that ends up Detached has nothing to remove from the store. This happens in
        ' ADO.NET when a row that was only Added is deleted. Such a row is taken out of the list
        ' if an earlier call queued it.
        If rowsToDelete.Contains(_row) Then
            If _row.RowState = DataRowState.Detached Then
                rowsToDelete.Remove(_row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns one of three results. An empty string means no assignment exists. The owning
    ''' settings' name is returned when that name can be found. The "Assigned" resource is returned
    ''' when the owning settings have an ID but no stored name, for example settings that have not
    ''' been saved yet.
    ''' </summary>
    Public Shared Function CheckIfDeviceTransactionExists(ByVal device As Device, ByVal transactionType As [Enum]) As String
        'returns name of parent transaction if device transaction is assigned to a parent, or empty string if it doesn't exist as a device transaction
        'and "Assigned" if it is assigned to a transaction that hasn't been saved yet
        Dim returnValue As String = String.Empty
        Dim transactionSettingsID = DAL.DeviceTransaction.CheckIfDeviceTransactionExists(device, transactionType)
        If Not transactionSettingsID = Guid.Empty Then
            returnValue = DAL.TransactionSettings.GetTransactionSettingsName(transactionSettingsID)
            If returnValue = String.Empty Then
                returnValue = GetResource("Assigned")
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Unchanged rows are left alone. A Detached row skips the base and data-layer rollback and
    ''' only raises the event. Otherwise the rollback runs, and the event fires only if it leaves
    ''' the row Detached, as happens to a row that was newly added.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            If Not _row.RowState = DataRowState.Detached Then
                MyBase.RejectChanges()
                DAL.DeviceTransaction.RejectChanges(_row)
                If _row.RowState = DataRowState.Detached Then
                    RaiseEvent DeviceTransactionRejectedEvent(Me)
                End If
            Else
                RaiseEvent DeviceTransactionRejectedEvent(Me)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes at most one log entry inside the given database transaction. Must run before the row
    ''' changes are accepted, because the chosen action depends on the current RowState.
    ''' </summary>
    Friend Sub SystemLoggingSave(ByVal transaction As System.Data.Common.DbTransaction)
        Dim crudState As Enums.SystemTransactionType
        crudState = Nothing
        ' Detached or Added rows count as Created, Deleted rows as Deleted, and every other state
        ' as Updated.
        If _row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Added Then
            crudState = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            crudState = Enums.SystemTransactionType.Deleted
        Else
            crudState = Enums.SystemTransactionType.Updated
        End If

        ' Rolls back an entry left from an earlier save attempt before a new one is built, so a
        ' retried save does not keep a stale entry.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If
        ' With no deletion entry pending, only newly created settings are logged. An Updated row
        ' writes nothing here.
        If _deletedSystemTransaction Is Nothing Then
            If crudState = Enums.SystemTransactionType.Created Then
                Dim memo As New Text.StringBuilder
                memo.Append("Device: " & Device.Name & Environment.NewLine)
                memo.AppendLine("Device Type: " & GetEnumResource(DeviceType))
                memo.AppendLine("Transaction: " & GetEnumResource(TransactionType))
                memo.AppendLine("Device Is Component Of: " & Device.Parent.Name & Environment.NewLine)
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(crudState, New List(Of Object)({Me}), Nothing, parentSite, memo.ToString, Parent.Name)
                _savedSystemTransaction.Save(transaction)
            End If
        Else
            _deletedSystemTransaction.Save(transaction)
        End If

    End Sub


    ''' <summary>
    ''' Called after the database transaction commits. Clears the recorded property history and
    ''' accepts the pending entries. Dropping them lets the next save build new ones.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Called after a rollback. Rejects the pending entries and forgets them, so a later Delete
    ''' builds a fresh deletion entry.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub



#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Resolves the device in two steps. First the owner is found by Parent_ID: a panel, a bank, or
    ''' a door group. Then the device is found in the owner's matching collection by Device_ID.
    ''' Panels are matched directly by Device_ID. If nothing matches, _device is left as it is.
    ''' </summary>
    Private Sub InitializeDevice()
        Select Case DeviceType
            Case Enums.DeviceType.Door,
                 Enums.DeviceType.Reader,
                 Enums.DeviceType.AuxiliaryOutput,
                 Enums.DeviceType.Input,
                 Enums.DeviceType.IOCB
                ' Parent_ID must name an ACU for these device types. DirectCast throws
                ' InvalidCastException if the matching panel is of another type.
                Dim parentAcu = DirectCast(parentSite.Panels.FirstOrDefault(Function(x As Panel) Object.Equals(_row("Parent_ID"), x.ID)), ACU)
                If parentAcu IsNot Nothing Then
                    Select Case DeviceType
                        Case Enums.DeviceType.Door
                            _device = parentAcu.Doors.FirstOrDefault(Function(x As Door) Object.Equals(_row("Device_ID"), x.ID))
                        Case Enums.DeviceType.Reader
                            _device = parentAcu.Readers.FirstOrDefault(Function(x As Reader) Object.Equals(_row("Device_ID"), x.ID))
                        Case Enums.DeviceType.AuxiliaryOutput
                            _device = parentAcu.AuxiliaryOutputs.FirstOrDefault(Function(x As AuxiliaryOutput) Object.Equals(_row("Device_ID"), x.ID))
                        Case Enums.DeviceType.Input
                            _device = parentAcu.Inputs.FirstOrDefault(Function(x As Input) Object.Equals(_row("Device_ID"), x.ID))
                        Case Enums.DeviceType.IOCB
                            ' IOCB devices are searched among the inputs first and then among the
                            ' outputs, because the row does not record which list holds them.
                            _device = parentAcu.IOCBInputs.FirstOrDefault(Function(x As IOCB) Object.Equals(_row("Device_ID"), x.ID))
                            If _device Is Nothing Then
                                _device = parentAcu.IOCBOutputs.FirstOrDefault(Function(x As IOCB) Object.Equals(_row("Device_ID"), x.ID))
                            End If
                    End Select
                End If
            Case Enums.DeviceType.Floor
                Dim parentBank = parentSite.Banks.FirstOrDefault(Function(x As Bank) Object.Equals(_row("Parent_ID"), x.ID))
                If parentBank IsNot Nothing Then
                    _device = parentBank.Floors.FirstOrDefault(Function(x As Floor) Object.Equals(_row("Device_ID"), x.ID))
                End If
            Case Enums.DeviceType.IntrusionPartition
                ' The Parent_ID of an intrusion partition, zone or area must name an ICU. A panel
                ' of another type makes DirectCast throw.
                Dim parentIcu = DirectCast(parentSite.Panels.FirstOrDefault(Function(x As Panel) Object.Equals(_row("Parent_ID"), x.ID)), ICU)
                If parentIcu IsNot Nothing Then
                    _device = parentIcu.Partitions.FirstOrDefault(Function(x As IntrusionPartition) Object.Equals(_row("Device_ID"), x.ID))
                End If
            Case Enums.DeviceType.IntrusionZone
                Dim parentIcu = DirectCast(parentSite.Panels.FirstOrDefault(Function(x As Panel) Object.Equals(_row("Parent_ID"), x.ID)), ICU)
                If parentIcu IsNot Nothing Then
                    _device = parentIcu.Zones.FirstOrDefault(Function(x As IntrusionZone) Object.Equals(_row("Device_ID"), x.ID))
                End If
            Case Enums.DeviceType.IntrusionArea
                Dim parentIcu = DirectCast(parentSite.Panels.FirstOrDefault(Function(x As Panel) Object.Equals(_row("Parent_ID"), x.ID)), ICU)
                If parentIcu IsNot Nothing Then
                    _device = parentIcu.Areas.FirstOrDefault(Function(x As IntrusionArea) Object.Equals(_row("Device_ID"), x.ID))
                End If
            Case Enums.DeviceType.ACU, Enums.DeviceType.ECU, Enums.DeviceType.ICU
                _device = parentSite.Panels.FirstOrDefault(Function(x As Panel) Object.Equals(_row("Device_ID"), x.ID))
            Case Enums.DeviceType.EPlexDoor
                Dim group = parentSite.DoorGroups.FirstOrDefault(Function(x As DoorGroup) Object.Equals(_row("Parent_ID"), x.ID))
                If group IsNot Nothing Then
                    _device = group.AssignedDoors.FirstOrDefault(Function(x As EPlexDoor) Object.Equals(_row("Device_ID"), x.ID))
                End If
        End Select
    End Sub

#End Region

#Region "Protected Functions"
    ''' <summary>
    ''' Passes the data layer a flag that says whether this row is still Added, meaning it has not
    ''' yet been saved.
    ''' </summary>
    Protected Shared Function CheckIfDeviceTransactionExists(ByVal deviceTransaction As DeviceTransaction, ByVal transactionType As [Enum]) As Boolean
        Return DAL.DeviceTransaction.CheckIfDeviceTransactionExists(deviceTransaction, transactionType, deviceTransaction._row.RowState = DataRowState.Added)
    End Function


#End Region

End Class
