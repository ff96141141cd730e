Imports System.Linq
Imports System.ComponentModel 'for Property Changed Event Arguments
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.Specialized
Imports System.Runtime.Serialization
Imports System.Security


''' <summary>
''' Besides the base panel row, the ECU keeps its own row plus readers, KONE masks and time zone
''' statuses. All of them are saved, accepted and rejected together.
''' </summary>
<DataContract(Name:="ECU")> _
Public Class ECU

    Inherits Panel

#Region "Shared Members"
    ''' <summary>
    ''' These shared instances are reused for every change notification, instead of allocating
    ''' new args each time.
    ''' </summary>
    Protected Shared ReadOnly BankChangedEventArgs As New PropertyChangedEventArgs("Bank")
    Protected Shared ReadOnly FloorSelectionTimeEventArgs As New PropertyChangedEventArgs("FloorSelectionTime")
    Protected Shared ReadOnly TelephoneSelectionTimeEventArgs As New PropertyChangedEventArgs("TelephoneSelectionTime")
    Protected Shared ReadOnly SubTypeEventArgs As New PropertyChangedEventArgs("SubType")
    Protected Shared ReadOnly KioskEventArgs As New PropertyChangedEventArgs("Kiosk")
    Protected Shared ReadOnly FloorEventArgs As New PropertyChangedEventArgs("Floor")
#End Region

#Region "Events and Delegates"
    ' Event declaration for parent notification of changes

    Friend Event ItemChanged(ByVal sender As Object)
    ''' <summary>
    ''' Required to notify Form level if changes have been made.
    ''' </summary>
    Public Event ModifiedMaskDeleted()
#End Region

#Region "Private Members"
    Private _rowECU As DataRow
    Private _bank As Bank
    Private _readers As ReaderList
    Private _masks As KONEMaskList
    Private _timeZonesStatus As TimeZoneStatusList
    ''' <summary>
    ''' These are package rows queued by Save. They are kept until AcceptChanges or
    ''' RejectChanges settles them.
    ''' </summary>
    Private _CommsECURows As New List(Of DataRow)
    Friend _wasModified As Boolean
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _changedGuids As List(Of Guid)
    ''' <summary>
    ''' These stay -1 until RefreshChildren reads the row versions from the database.
    ''' </summary>
    Private ReaderMaxRowVersion As Long = -1
    Private MaskMaxRowVersion As Long = -1
    Private FloorSelectionTimeValidationContext As Object
    Private TelephoneSelectionTimeValidationContext As Object
#End Region

#Region "Internal Constructors"
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)

        ' pass the row to the base class
        MyBase.New(row, parent)

        'Create validation context
        Me.FloorSelectionTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FloorSelectionTime"}
        Me.TelephoneSelectionTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TelephoneSelectionTime"}

        ' set the ecu row object in this class to the row object from the passed in DataSet
        _rowECU = DAL.ECU.GetECURow(Me)

        ' Changes on the base panel and its communication settings are both routed to
        ' PropertyHasChanged.
        AddHandler MyBase.PropertyChanged, AddressOf PropertyHasChanged
        AddHandler Communication.PropertyChanged, AddressOf PropertyHasChanged

    End Sub 'New
#End Region 'Internal Constructors

#Region "Public Constructors"

    Protected Friend Sub New(ByVal parent As Site, ByVal bank As Bank, ByVal type As Enums.PanelType)

        ' pass the parent and type to the base class
        MyBase.New(parent, type)

        'Create validation context
        Me.FloorSelectionTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FloorSelectionTime"}
        Me.TelephoneSelectionTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TelephoneSelectionTime"}

        ' This is called only for its exception; the return value is ignored.
        CanAssignToBank(bank)

        ' Create a new datarow for this level's type
        _rowECU = DAL.ECU.Create(ID)

        _bank = bank

        ' set the foreign key of the bank ecu
        _rowECU("Bank_ID") = bank.ID

        ' create a new collection to hold the time zone statuses
        _timeZonesStatus = TimeZoneStatusList.Create(Me)

        ' With two panels already in the site, the name ends in "# 3".
        Name = String.Format("{0} # {1}", Utils.GetResource("ECU"), parent.Panels.Count + 1)

        'Set Default Values
        _rowECU("FloorSelectionTime") = 5
        _rowECU("TelephoneSelectionTime") = Enums.PhoneSelectionValues.FiveSeconds

        ' EC1000 gets one reader; every other type gets two.
        _readers = ReaderList.Create(Me, If(Me.PanelType <> Enums.PanelType.EC1000, 2, 1))
        AddHandler _readers.ItemChanged, AddressOf ItemWasChanged
        _rowECU("SubType") = Enums.ECUSubType.NotUsed
        ' These defaults are written straight to the row, which skips the setters' validation
        ' and history.
        If type = Enums.PanelType.CA150EVKX Then
            _rowECU("SubType") = Enums.ECUSubType.DOP
            _rowECU("Kiosk") = 1
            _rowECU("Floor_Number") = 1
        End If

        ' A new panel is marked modified so its first Save writes it.
        _wasModified = True

        AddHandler MyBase.PropertyChanged, AddressOf PropertyHasChanged
        AddHandler Communication.PropertyChanged, AddressOf PropertyHasChanged
    End Sub 'New

    Friend Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
        If Me.WasModified Then

            'Validate before we save, also make sure this is not a child of a disabled site, or bank being deleted
            If _validationErrors Is Nothing Then
                _validationErrors = New List(Of ValvivioValidationError)
            End If
            ' Deleted rows skip validation, so a panel in an invalid state can still be
            ' deleted.
            If _row.RowState <> DataRowState.Deleted AndAlso Not Validate(_validationErrors) Then
                Throw New ValvivioValidationException(_validationErrors)
            End If
            Dim sysTransType As Enums.SystemTransactionType = Nothing
            If _row.RowState = DataRowState.Detached Then
                sysTransType = Enums.SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                sysTransType = Enums.SystemTransactionType.Deleted
            Else
                sysTransType = Enums.SystemTransactionType.Updated
            End If

            Dim blnPanelNew = (_rowECU.RowState = DataRowState.Detached OrElse _rowECU.RowState = DataRowState.Added)

            ' A floor hold timer package is queued when the ECU row itself is new or modified.
            ' A change that touches only the base panel row queues none.
            Dim blnNeedToCreateSetFloorHoldTimerPackageRow = (_rowECU.RowState = DataRowState.Modified Or blnPanelNew)

            ' Rows queued by an earlier attempt that did not commit are dropped and built again.
            For Each comRow As DataRow In _CommsECURows
                DAL.ServerPackage.RejectChanges(comRow)
            Next
            _CommsECURows.Clear()

            ' need to validate here as well or the modules will fail with bad validated properties
            If Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) Then

                If blnPanelNew Then
                    ' This replaces the list instead of adding to it, so a new panel starts
                    ' with only its time zone floor packages. The hold timer row is added to
                    ' the same list just below.
                    _CommsECURows = Comms.CreateAssignTZFloorPackageRowsOnNewECU(Me)
                End If

                If blnNeedToCreateSetFloorHoldTimerPackageRow Then
                    _CommsECURows.Add(Comms.CreateSetFloorHoldTimerPackageRow(Me))
                End If

            End If

            ' Package rows are written in the same transaction as the panel, before the panel
            ' rows. They stay in _CommsECURows until AcceptChanges or RejectChanges commits or
            ' rolls them back with the rest.
            For Each comRow As DataRow In _CommsECURows
                DAL.ServerPackage.Add(comRow)
                DAL.ServerPackage.Save(comRow, transaction)
            Next

            ' The flag tells the base save whether the ECU row has pending changes, even when
            ' the base panel row has none.
            MyBase.Save((_rowECU.RowState <> DataRowState.Unchanged), transaction)

            ' A new ECU row stays Detached until this point. That is why blnPanelNew is read
            ' before any save call.
            If blnPanelNew Then
                DAL.ECU.Add(_rowECU)
            End If

            DAL.ECU.Save(_rowECU, transaction)

            If _readers IsNot Nothing Then
                _readers.Save(transaction)
            End If

            ' Masks and time zone statuses are skipped once the panel row is deleted. Readers
            ' are always saved, so their deletions from Delete are written.
            If (Me._row.RowState <> DataRowState.Deleted) AndAlso Me._masks IsNot Nothing Then
                _masks.Save(transaction)
            End If

            If (Me._row.RowState <> DataRowState.Deleted) AndAlso Me._timeZonesStatus IsNot Nothing Then
                _timeZonesStatus.Save(transaction)
            End If

            ManageLicenses(transaction)

            ' An audit transaction from an earlier save that was never accepted is rolled back
            ' first. A repeated Save before AcceptChanges then leaves only the new one.
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.RejectChanges()
            End If

            ' A pending delete audit takes the place of the property history audit. With no
            ' delete and an empty history, no audit row is written.
            If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(sysTransType, New List(Of Object)({Me}), _propertyHistory, CType(Parent, Site))
                _savedSystemTransaction.Save(transaction)
            Else
                If _deletedSystemTransaction IsNot Nothing Then
                    _deletedSystemTransaction.Save(transaction)
                End If
            End If

        End If

    End Sub 'Save
    ''' <summary>
    ''' Deletes column by Panel_ID passed in
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        ' Marking the panel modified makes the next Save run and write the delete.
        _wasModified = True
        ' The delete audit is created only once, so calling Delete again adds no second entry.
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, CType(Parent, Site), String.Empty, String.Empty)
        End If

        ' The ECU row is deleted before its children and before the base row.
        DAL.ECU.Delete(_rowECU)

        'need to delete all children
        If _readers IsNot Nothing Then
            _readers.DeleteAllItems()
        End If

        If _masks IsNot Nothing Then
            _masks.DeleteAllItems()
        End If

        If _timeZonesStatus IsNot Nothing Then
            _timeZonesStatus.DeleteAllItems()
        End If

        MyBase.Delete()

    End Sub 'Delete


    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        DAL.ECU.AcceptChanges(_rowECU)
        If _readers IsNot Nothing Then
            _readers.AcceptChanges()
        End If
        If _masks IsNot Nothing Then
            _masks.AcceptChanges()
        End If
        If _timeZonesStatus IsNot Nothing Then
            _timeZonesStatus.AcceptChanges()
        End If
        For Each comRow As DataRow In _CommsECURows
            DAL.ServerPackage.AcceptChanges(comRow)
        Next
        ' The list is cleared so accepted packages are not added again on the next save.
        _CommsECURows.Clear()
        _wasModified = False

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub 'AcceptChanges

#End Region 'Public Constructors

    Public Overrides Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim oldVersion = Me.OriginalRowVersion

        RefreshPanel(keepChanges, _wasModified)

        DAL.ECU.RefreshPanel(ID)

        RefreshChildren(keepChanges)

        CheckForChanges(oldVersion)

        ' After the refresh, the modified flag is cleared only when the row version taken
        ' before the refresh was negative.
        If oldVersion < 0 Then
            _wasModified = False
        End If

    End Sub

    Public Overrides Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        Dim savedWasModified As Boolean = _wasModified

        ' The reader IDs are collected only when changes are kept, the row is gone from the
        ' database, and no changed IDs exist yet. _readers.Refresh then receives every reader
        ' as changed.
        If keepChanges And RowWasDeletedInDatabase AndAlso (_readers IsNot Nothing And (_changedGuids Is Nothing OrElse _changedGuids.Count = 0)) Then
            If _changedGuids Is Nothing Then
                _changedGuids = New List(Of Guid)
            End If
            For Each reader As Reader In _readers
                _changedGuids.Add(reader.ID)
            Next
        End If

        If _readers IsNot Nothing Then
            ' The maximum reader row version is read before the refresh.
            ' CheckForChangesInChildren compares against it afterwards.
            ReaderMaxRowVersion = DAL.Reader.GetMaxRowVersion(ID)
            _readers.Refresh(keepChanges, _changedGuids)
        End If

        If _masks IsNot Nothing Then
            MaskMaxRowVersion = DAL.KONEMask.GetMaxRowVersion(ID)
            _masks.Refresh(keepChanges)
        End If

        CheckForChangesInChildren()
        ' The refresh restores the modified flag, so reloading children never marks the panel
        ' modified.
        _wasModified = savedWasModified
    End Sub

    Protected Friend Sub CheckForChangesInChildren()
        If _readers IsNot Nothing Then
            _readers.CheckForChanges(ReaderMaxRowVersion)
        End If
    End Sub

    Protected Friend Overloads Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)

        'If the dataobject has not been modified, but the record has been deleted in the database, then delete the Panel.  

        If (Not Me.WasModified And Me.RowWasDeletedInDatabase) Then
            ' The panel is removed from the site only if it is unmodified and its row is gone
            ' from the database. A panel with local edits is kept.
            Dim panelIndex As Integer = CType(Parent, Site).Panels.IndexOf(Me)
            If panelIndex >= 0 Then
                CType(Parent, Site).Panels.RemoveAt(panelIndex)
            End If
        Else
            'Cache WasModified flag and then clear the flag.
            'This ensures that after the CheckForChanges() call if WasModified returns
            'true then we know the object was modified.
            Dim WasModifiedSavedValue As Boolean = _wasModified
            CheckForChanges()

            ' Property change events are raised only when the row version is newer than the
            ' one passed in.
            If Me.OriginalRowVersion > maxRowVersion Then
                RaisePropertyChangedEvents()
            End If
            'Reset _wasModified flag to the previous value if the object was already modified.
            _wasModified = WasModifiedSavedValue
        End If

    End Sub


#Region "Overridden Properties"

    Public Overrides Sub RejectChanges()

        MyBase.RejectChanges()

        ' A panel never saved has no row to restore, so it is handed to PanelRejected. A
        ' loaded panel has its row reverted, and bindings are told when the base row still
        ' exists.
        If _rowECU.RowState = DataRowState.Detached Then
            PanelRejected()
        Else
            _rowECU.RejectChanges()
            If _row.RowState <> DataRowState.Detached Then
                RaisePropertyChangedEvents()
            End If
        End If

        For Each comRow As DataRow In _CommsECURows
            DAL.ServerPackage.RejectChanges(comRow)
        Next

        If _readers IsNot Nothing Then
            _readers.RejectChanges()
        End If
        If _masks IsNot Nothing Then
            _masks.RejectChanges()
        End If
        If _timeZonesStatus IsNot Nothing Then
            _timeZonesStatus.RejectChanges()
        End If
        _CommsECURows.Clear()

        _wasModified = False


        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub 'RejectChanges

#End Region 'Overridden Properties

#Region "Class Properties"

    ''' <summary>
    ''' Returns or changes the Bank datarow ID. the Parent doesnt have to be the Ecu.Parent.Branch becuase in the panel flyoutmenu
    ''' if we dont move the ecu to a new bank first, the parent will not get updated. maybe find a better way to do this
    ''' like not use a flyout menu for changing the ecu location (bacause it changes location and parent)
    ''' </summary>
    ''' <value>The Bank for the row ECU.</value>
    ''' <returns>The Bank for the ECU.</returns>

    <DataMember(Name:="Bank")> _
    Public Property Bank As Bank
        Get
            ' parent should be the branch
            ' if parent is not branch, 
            If _bank Is Nothing AndAlso
                        CType(Parent, Site).Banks IsNot Nothing Then
                ' The bank is looked up once by Bank_ID and cached. It stays Nothing if the
                ' site has no banks or none matches. ChangeBank updates the cache.
                _bank = CType(Parent, Site).Banks.FirstOrDefault(Function(x) Object.Equals(x.ID, _rowECU("Bank_ID")))
            End If
            Return _bank
        End Get
        Private Set(value As Bank)
        End Set
    End Property 'Bank
    ''' <summary>
    ''' Returns or changes the Time that we allow the user to select a floor.
    ''' </summary>
    ''' <value>Time which is expected to be between 2 to 60 seconds.</value>
    ''' <returns>Time that user can use to select the floor when using terminal.</returns>
    ''' <exception cref="ValidationException">Value contains a value outside of the 2 to 60 range.</exception>
    <Required(ErrorMessageResourceName:="RequiredFloorSelectionTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    <Range(2, 60, ErrorMessageResourceName:="RequiredFloorSelectionTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property FloorSelectionTime As Integer
        Get
            Return CType(_rowECU("FloorSelectionTime"), Integer)
        End Get
        Set(value As Integer)
            ' Validation runs before the history or row is touched. An out-of-range value such
            ' as 1 or 61 throws ValidationException and leaves the row unchanged. The valid
            ' range is 2 to 60.
            Validator.ValidateProperty(value, Me.FloorSelectionTimeValidationContext)
            ' The old value is recorded before the row is overwritten.
            _propertyHistory.Add("FloorSelectionTime", Me.FloorSelectionTime, Me)
            _rowECU("FloorSelectionTime") = value
            OnPropertyChanged(FloorSelectionTimeEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Time that the Telephone Selection is allowed to take.
    ''' </summary>
    ''' <value>Enums.PhoneSelectionValues</value>
    ''' <returns>Enums.PhoneSelectionValues</returns>
    <Required(ErrorMessageResourceName:="RequiredTelephoneSelectionTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property TelephoneSelectionTime As Enums.PhoneSelectionValues
        Get
            Return CType(_rowECU("TelephoneSelectionTime"), Enums.PhoneSelectionValues)
        End Get
        Set(value As Enums.PhoneSelectionValues)
            Validator.ValidateProperty(value, Me.TelephoneSelectionTimeValidationContext)
            _propertyHistory.Add("TelephoneSelectionTime", Me.TelephoneSelectionTime, Me)
            _rowECU("TelephoneSelectionTime") = value
            OnPropertyChanged(TelephoneSelectionTimeEventArgs)
        End Set
    End Property


    ''' <summary>
    ''' Returns the Time Zone Status Collection of the panel.
    ''' </summary>
    ''' <value>As the collection is read on access, setting values are not allowed. The collection is implicitly set when reading.</value>
    ''' <returns>The TimeZone status list of the panel.</returns>
    Public ReadOnly Property TimeZonesStatus As TimeZoneStatusList
        Get
            If _timeZonesStatus Is Nothing Then
                _timeZonesStatus = New TimeZoneStatusList(DirectCast(Me, Panel))
            End If
            Return _timeZonesStatus
        End Get
    End Property

    ''' <summary>
    ''' Returns the list of Readers associated with the panel.
    ''' </summary>
    ''' <value>Value is not applicable for this property as we collection value is implicitly set.</value>
    ''' <returns>Reader List</returns>
    Public ReadOnly Property Readers As ReaderList
        Get
            If Me._row.RowState <> DataRowState.Deleted AndAlso _readers Is Nothing Then
                _readers = New ReaderList(Me)
                AddHandler _readers.ItemChanged, AddressOf ItemWasChanged
            End If
            Return _readers
        End Get
    End Property

    ''' <summary>
    ''' Cumulative validation of all fields and returns any validation errors associated with the field.
    ''' </summary>
    ''' <value> Because this returns cumulative status, no setting values are allowed.</value>
    ''' <returns>Concatenated error message</returns>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim Result As String = String.Empty

            Select Case propertyName
                Case "FloorSelectionTime", "TelephoneSelectionTime"
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), context, results)
                        If results.Count > 0 Then
                            Dim messageBuilder As New Text.StringBuilder()
                            For Each validationResult As ValidationResult In results
                                messageBuilder.AppendLine(validationResult.ErrorMessage)
                            Next
                            Result = messageBuilder.ToString()
                        End If
                    Catch ex As ArgumentException
                        'if the property doesn exist
                    End Try
                Case "Bank"
                Case "SubType"
                    ' Only CA150EVKX panels need a sub type; other types never produce an
                    ' error here.
                    If Me.PanelType = Enums.PanelType.CA150EVKX AndAlso Me.SubType = Enums.ECUSubType.NotUsed Then
                        Result = Utils.GetResource("ProvideSubType")
                    End If
                Case Else
                    Result = MyBase.Item(propertyName)
            End Select

            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Returns if the object is modified or not.
    ''' </summary>
    ''' <value>As readonly property, no value can be set.</value>
    ''' <returns>True if the object is modified or false if it is not.</returns>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public Property Kiosk As Integer?
        Get
            Return If(Not IsDBNull(_rowECU("Kiosk")), CType(_rowECU("Kiosk"), Integer?), Nothing)
        End Get
        Set(value As Integer?)
            If PanelType <> Enums.PanelType.CA150EVKX Then Throw New ValidationException("KONE DOP or COP Only") 'This will never happen but no language translation needed
            ' Only CA150EVKX panels take a kiosk, and it must be from 1 to 9. A null or 0
            ' value throws.
            If PanelType = Enums.PanelType.CA150EVKX AndAlso (Not value.HasValue OrElse value > 9 OrElse value <= 0) Then Throw New ValidationException(Utils.GetDataValidationResource("RequiredPedestal"))
            _propertyHistory.Add("Kiosk", Me.Kiosk, Me)
            If Not value.HasValue Then
                _rowECU("Kiosk") = DBNull.Value
            Else
                _rowECU("Kiosk") = value
            End If
            OnPropertyChanged(KioskEventArgs)
        End Set
    End Property
    Public Property Floor As Floor
        Get
            If Not IsDBNull(_rowECU("Floor_Number")) Then
                ' This needs Bank to be set; a floor number with no matching floor in the bank
                ' returns Nothing.
                Return Me.Bank.Floors.FirstOrDefault(Function(f) f.Number = _rowECU("Floor_Number"))
            Else
                Return Nothing
            End If
        End Get
        Set(value As Floor)
            ' Only a DOP sub type takes a floor, and it must not be Nothing.
            If Not Me.SubType = Enums.ECUSubType.DOP Then Throw New ValidationException("KONE DOP Only")
            If Me.SubType = Enums.ECUSubType.DOP AndAlso value Is Nothing Then Throw New ValidationException(Utils.GetDataValidationResource("RequiredFloor"))
            _propertyHistory.Add("Floor", Me.Floor, Me)

            If value Is Nothing Then
                _rowECU("Floor_Number") = DBNull.Value
            Else
                _rowECU("Floor_Number") = value.Number
            End If
            OnPropertyChanged(FloorEventArgs)
        End Set
    End Property
    Public Property SubType As Enums.ECUSubType
        Get
            Return CType(_rowECU("SubType"), Enums.ECUSubType)
        End Get
        Set(value As Enums.ECUSubType)
            ' A CA150EVKX panel can never be set back to NotUsed. Item("SubType") reports the
            ' same rule.
            If Me.PanelType = Enums.PanelType.CA150EVKX AndAlso value = Enums.ECUSubType.NotUsed Then Throw New ArgumentException(Utils.GetResource("ProvideSubType"))
            _rowECU("SubType") = value
            OnPropertyChanged(SubTypeEventArgs)
        End Set
    End Property

    Public ReadOnly Property Masks As KONEMaskList
        Get
            ' The masks and their handlers are created once, on first access, and only while
            ' the panel row is not deleted.
            If Me._row.RowState <> DataRowState.Deleted AndAlso _masks Is Nothing Then
                _masks = New KONEMaskList(Me)
                AddHandler _masks.CollectionChanged, AddressOf MaskCollectionHasChanged
                AddHandler _masks.ChildPropertyChanged, AddressOf ItemWasChanged
                ' This DAL event is global; ModMaskDeleted filters it by panel ID.
                AddHandler DAL.KONEMask.ModifiedMaskDeleted, AddressOf ModMaskDeleted
            End If
            Return _masks
        End Get
    End Property
#End Region 'Class Properties

#Region "Overloaded Methods"
    ''' <summary>
    ''' Queues the upload packages for the panel; requires the Master or Administrator role.
    ''' </summary>
    Public Overrides Sub PanelUpload(ByVal type As Enums.UploadType)

        ' Uploads need the Master or Administrator role.
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal Is Nothing OrElse (Not currentPrincipal.IsInRole("Master") AndAlso Not currentPrincipal.IsInRole("Administrator")) Then
            Throw New SecurityException()
        End If

        ' Without a database connection, nothing is queued and no audit row is written.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            'Upload just Access Only or AccessAndSchedules
            If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.HardwareSettingsUpload Then
                Comms.CreateResetAntiPassbackTimePackage(Me)
                Comms.CreateSyncClock(Me)
                Comms.CreateFirmwareVersionPackage(Me)
                Comms.CreateNewPanelPasswordPackage(Me)
                Comms.CreateAssignTZFloorPackage(Me)
                Comms.CreateSetFloorHoldTimerPackage(Me)
                Comms.CreateGroupAccessLevelPanelPackage(Me)
                Comms.CreateAssignTZToReadersPackage(Me)
                Comms.CreateRNIPChangePackage(Me)
                ' Disconnected masks go with hardware settings and connected masks with
                ' schedules. Both are sent only for CA150EVKX panels. A full upload sends all
                ' three groups.
                If PanelType = Enums.PanelType.CA150EVKX Then Comms.CreateDisconnectedMaskPackage(Me)
            End If
            If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.SchedulesUpload Then
                Comms.CreateTimeZonePanelPackage(Me)
                Comms.CreateHolidayPackage(Me)
                If PanelType = Enums.PanelType.CA150EVKX Then Comms.CreateConnectedMaskPackage(Me)
            End If
            If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.AllCredentialsUpload Then
                Comms.CreatePeopleAllPanelPackage(CType(Me, Panel))
            End If

            ' The audit entry records the upload type after the packages are queued.
            Dim panelUploadTran As New SystemTransaction(Enums.SystemTransactionType.LevelUpload, Utils.GetEnumResource(type), New List(Of Object)({Me}), CType(Parent, Site))
            panelUploadTran.Save()
        End If

    End Sub 'PanelUpload

#End Region 'Overloaded Methods

#Region "Public Methods"
    ''' <summary>
    ''' Requests the floor status from the panel.
    ''' </summary>
    Public Sub GetFloorsStatus()
        ' The role is checked first, so even a CA150EVKX panel needs View-FloorStatus.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-FloorStatus") Then
            Throw New Security.SecurityException()
        ElseIf Me.PanelType = Enums.PanelType.CA150EVKX Then
            Return 'Disconnected mask takes care of the disable
        ElseIf Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) Then
            Comms.CreateFloorStatusPackage(Me)
        End If
    End Sub 'GetFloorsStatus

    ''' <summary>
    ''' Secures or disarms all floors of the panel.
    ''' </summary>
    ''' <param name="SecureAll">Action to perform true = Secure/False = Disarm</param>
    Public Sub SecureAll(ByVal SecureAll As Boolean)
        Dim CurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Without a ValvivioPrincipal, this returns without any action or exception.
        If CurrentPrincipal Is Nothing Then Return
        ' CA150EVKX panels return before any role check.
        If Me.PanelType = Enums.PanelType.CA150EVKX Then Return
        If Not CurrentPrincipal.IsInRole("View-FloorStatus") Then
            Throw New Security.SecurityException()
        ElseIf SecureAll AndAlso Not CurrentPrincipal.IsInRole("CanArm") Then
            Throw New Security.SecurityException(Utils.GetResource("CanArm"))
        ElseIf Not SecureAll AndAlso Not CurrentPrincipal.IsInRole("CanDisarm") Then
            Throw New Security.SecurityException(Utils.GetResource("CanDisarm"))
        End If
        If Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) Then Comms.CreateSecureAllFloorsPackage(Me, SecureAll)
    End Sub

    Public Overrides Sub SyncClock()

        Comms.CreateSyncClock(Me)
        Dim sysTransaction As New SystemTransaction(Enums.SystemTransactionType.LevelUpload, "Sync Clock", New List(Of Object)({Me}), CType(Parent, Site))
        sysTransaction.Save()

    End Sub

    Public Sub RefreshTimeZoneStatusList()
        If _timeZonesStatus IsNot Nothing Then _timeZonesStatus.RefreshStatus()
    End Sub

    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean


        ' The caller's list is cleared, so it only ever holds errors from this run.
        If validationErrors IsNot Nothing Then
            'Clear the passed in validationErrors.
            validationErrors.Clear()
        Else
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' An unmodified panel is not checked and always passes. When Nothing is passed in,
        ' errors go to a local list that the caller never sees; only the result tells.
        If WasModified Then
            'First Call the base validate
            MyBase.Validate(validationErrors)

            'Then Validate your class properties
            Dim errorMsg As String = Item("SubType")
            If Not String.IsNullOrEmpty(errorMsg) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"SubType"}, errorMsg))
            End If
        End If

        Return (validationErrors.Count = 0)

    End Function 'Validate

#End Region 'Public Methods

    Public Sub CreateDisconnectedMask()
        If PanelType = Enums.PanelType.CA150EVKX AndAlso Masks IsNot Nothing Then
            ' One mask is added for each floor number in the bank. Existing masks are not
            ' checked, so a second call adds a second set.
            For Each bankFloor As Floor In Bank.Floors
                Masks.Add(New KONEMask(Me, bankFloor.Number, Enums.State.Disconnected))
            Next
        End If
    End Sub
    Public Sub DeleteDisconnectedMask()
        If PanelType = Enums.PanelType.CA150EVKX AndAlso Masks IsNot Nothing Then
            ' ToList copies the masks, so Remove does not change the list being enumerated.
            For Each m As KONEMask In Masks.ToList
                Masks.Remove(m)
            Next
        End If
    End Sub

    Public Sub RaiseItemChangedEvent()
        RaiseEvent ItemChanged(Me)
    End Sub

#Region "Private Methods"
    Protected Friend Sub ChangeBank(ByVal newBank As Bank)
        ' CanAssignToBank returns True or throws, so this branch runs whenever it returns.
        If CanAssignToBank(newBank) Then

            _propertyHistory.Add("Bank", Me.Bank, Me)
            _rowECU("Bank_ID") = newBank.ID
            ' _bank is set before the masks are synced, so Bank below returns the new bank.
            _bank = newBank
            If PanelType = Enums.PanelType.CA150EVKX Then
                ' The masks are brought in line with the new bank. Masks for floors the bank
                ' lacks are removed, and a Disconnected mask is added for each floor without
                ' one. For example, moving from floors 1 to 10 to floors 1 to 8 plus 12
                ' removes masks 9 and 10 and adds 12. ToList copies each query, so Masks is
                ' not changed while it is being enumerated.
                For Each maskToRemove In Masks.Where(Function(x)
                                                          Return Bank.Floors.FirstOrDefault(Function(f)
                                                                                                Return f.Number = x.FloorNumber
                                                                                            End Function) Is Nothing
                                                      End Function).ToList
                    Masks.Remove(maskToRemove)
                Next
                For Each bankFloor In Bank.Floors.Where(Function(x)
                                                            Return Masks.FirstOrDefault(Function(m)
                                                                                            Return m.FloorNumber = x.Number
                                                                                        End Function) Is Nothing
                                                        End Function).ToList
                    Masks.Add(New KONEMask(Me, bankFloor.Number, Enums.State.Disconnected))
                Next
            End If
        End If


    End Sub 'ChangeBank

    Private Sub PropertyHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' These names are matched as substrings, not exact names, except LastRefreshed. For
        ' example, any name containing "Status" or "Master" is ignored. Changes to these
        ' properties never mark the panel modified and raise no ItemChanged.
        If Not e.PropertyName.Contains("Status") And
            Not e.PropertyName.Contains("ActiveCardCount") And
            Not e.PropertyName.Contains("InactiveCardCount") And
            Not e.PropertyName.Contains("LastPolled") And
            Not e.PropertyName.Contains("CommsErrorCount") And
            Not e.PropertyName.Contains("FirmwareVersion") And
            Not e.PropertyName.Contains("J18") And
            Not e.PropertyName.Contains("J16") And
            Not e.PropertyName.Contains("J3") And
            Not e.PropertyName.Contains("PanelTime") And
            Not e.PropertyName.Contains("JumpersLastUpdated") And
            Not e.PropertyName.Contains("PCBBoardID") And
            Not e.PropertyName.Contains("PCBBoardRevision") And
            Not e.PropertyName.Contains("FPGACodeRevision") And
            Not e.PropertyName = "LastRefreshed" And
            Not e.PropertyName.Contains("LockDownStatus") And
            Not e.PropertyName.Contains("Master") And
            Not e.PropertyName.Contains("DIPSwitch") And
            Not e.PropertyName.Contains("ModelType") AndAlso
            Not e.PropertyName.Contains("SignalStrength") AndAlso
            Not e.PropertyName.Contains("LockDownStatus") AndAlso
            Not e.PropertyName.Contains("NetworkStatus") AndAlso
            Not e.PropertyName.Contains("Dirty") Then

            ' While refreshing, the modified flag is left alone, but ItemChanged is still
            ' raised.
            If Not IsRefreshing Then
                _wasModified = True
            End If
            ' The type is compared exactly, so only a PanelCommunication sender is reported
            ' through its parent. A subclass of it is reported as itself.
            If sender.GetType = GetType(PanelCommunication) Then
                RaiseEvent ItemChanged(sender.parent)
            Else
                RaiseEvent ItemChanged(sender)
            End If
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(BankChangedEventArgs)
        OnPropertyChanged(FloorSelectionTimeEventArgs)
        OnPropertyChanged(TelephoneSelectionTimeEventArgs)
        OnPropertyChanged(SubTypeEventArgs)
        OnPropertyChanged(KioskEventArgs)
        OnPropertyChanged(FloorEventArgs)
    End Sub 'RaisePropertyChangedEvents

    Private Sub ItemWasChanged(sender As Object)
        If Not IsRefreshing Then
            _wasModified = True
            RaiseEvent ItemChanged(Me)
        End If
    End Sub 'ItemWasChanged

    Private Sub MaskCollectionHasChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If Not IsRefreshing Then
            _wasModified = True
            RaiseEvent ItemChanged(Me)
        End If
    End Sub 'MaskCollectionHasChanged
    ''' <summary>
    ''' event raised on the dataaccess layer in kone class module
    ''' when a modified mask is deleted
    ''' </summary>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Private Sub ModMaskDeleted(ByVal row As DataRow)
        'global event, we need to compare the Panelid in the row to see if it
        'applies to this ECU
        'otherwise this event will fire for every ECU in the system

        Dim ecuID As Guid = CType(row("Panel_ID", DataRowVersion.Original), Guid)
        ' The Original version can be read even when the row is Deleted, where reading the
        ' Current version throws. The handler is shared by every ECU, so only the ECU whose ID
        ' matches raises the event.
        If Object.Equals(Me.ID, ecuID) Then
            RaiseEvent ModifiedMaskDeleted()
        End If

    End Sub

#End Region 'Private Methods

#Region "Validations"
    ''' <summary>
    ''' Returns true for success, throws validation error message if validation failed
    ''' </summary>
    Public Overloads Function CanAssignToBank(ByVal b As Bank) As Object

        ' A bank holds either only CA150EVKX ECUs or only other types. Both the loaded ECUs
        ' and the database are checked. The result is never False; a conflict throws
        ' ValidationException.
        If PanelType = Enums.PanelType.CA150EVKX Then
            If b.ECUs.FirstOrDefault(Function(e) e.PanelType <> Enums.PanelType.CA150EVKX) IsNot Nothing OrElse DAL.Bank.BankHasValvivioPanel(b) Then
                Throw New ValidationException(Utils.GetDataValidationResource("ValvivioPanelOnlyBank"))
            End If
        Else
            If b.ECUs.FirstOrDefault(Function(e) e.PanelType = Enums.PanelType.CA150EVKX) IsNot Nothing OrElse DAL.Bank.BankHasKonePanel(b) Then
                Throw New ValidationException(Utils.GetDataValidationResource("KONEPanelOnlyBank"))
            End If
        End If
        Return True
    End Function

#End Region

End Class 'ECU
