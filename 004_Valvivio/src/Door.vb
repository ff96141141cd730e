' Models a door on an ACU panel: its settings live in a DataRow, and it sends lock, unlock, pulse
' and timed-unlock commands. Each setter validates through DataAnnotations, records the old value
' in _propertyHistory, writes the row and raises PropertyChanged. Linked auxiliary outputs are
' resolved lazily from the IDs stored in the row. Dual custody and the assigned readers are child
' objects created on first use; their changes mark the row modified or are passed on as property
' changes, and save, delete, accept and reject steps are passed down to them. Each command needs a
' database connection and a ValvivioPrincipal in a given role, then builds a package through Comms
' and saves a SystemTransaction recording the attempt.
Imports System.Collections.Specialized
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Drawing.Design
Imports System.Runtime.Serialization
Imports System.Threading
Imports GenericToolBox
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports PPCListsWin

<DataContract()> _
Public Class Door
  Inherits TogglableDevice
  Implements IDoor

#Region "Constants"

  ''' <summary>
  ''' Shared event-argument instances, one per notified property, reused by the setters and by
  ''' RaisePropertyChangedEvents instead of being created for each notification.
  ''' </summary>
  Protected Shared ReadOnly AccessibilityDoorHeldOpenTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AccessibilityDoorHeldOpenTime")
  Protected Shared ReadOnly AccessibilityRelayUnlockTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AccessibilityRelayUnlockTime")
  Protected Shared ReadOnly DoorHeldOpenOutputEventArgs As New System.ComponentModel.PropertyChangedEventArgs("DoorHeldOpenOutput")
  Protected Shared ReadOnly DoorHeldOpenTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("DoorHeldOpenTime")
  Protected Shared ReadOnly ForcedEntryOutputEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ForcedEntryOutput")
  Protected Shared ReadOnly OperationModeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("OperationMode")
  Protected Shared ReadOnly RelayUnlockTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("RelayUnlockTime")
  Protected Shared ReadOnly AssignedReadersEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AssignedReaders")
  Protected Shared ReadOnly DualCustodyEventArgs As New System.ComponentModel.PropertyChangedEventArgs("DualCustody")
  Protected Shared ReadOnly ShuntOnlyEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ShuntOnly")

#End Region 'Constants

#Region "Fields"

  ''' <summary>
  ''' Cached objects resolved from the row's DoorHeldOpenOutput_ID and ForcedEntryOutput_ID; Nothing
  ''' means not yet resolved or no output, and RejectChanges and RaisePropertyChangedEvents clear
  ''' them so the getters resolve them again.
  ''' </summary>
  Private _doorHeldOpenOutput As AuxiliaryOutput
  Private _forcedEntryOutput As AuxiliaryOutput
  ''' <summary>
  ''' Created on demand; while Nothing, the save, delete, refresh, accept and reject steps below
  ''' skip them.
  ''' </summary>
  Private _dualCustody As DualCustody
  Private _assignedReaders As ReaderList

  Private _savedSystemTransaction As SystemTransaction = Nothing

#Region "Validation Contexts"

  ''' <summary>
  ''' Per-instance contexts bound to this door, built once and reused by the setters; each names the
  ''' member whose attributes Validator.ValidateProperty checks.
  ''' </summary>
  Private AccessibilityDoorHeldOpenTimeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AccessibilityDoorHeldOpenTime"}
  Private AccessibilityRelayUnlockTimeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AccessibilityRelayUnlockTime"}
  Private DoorHeldOpenTimeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DoorHeldOpenTime"}
  Private OperationModeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OperationMode"}
  Private RelayUnlockTimeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RelayUnlockTime"}
  Private ShuntOnlyValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ShuntOnly"}

#End Region 'Validation Contexts

#End Region 'Fields

#Region "Constructors"

  ''' <summary>
  ''' Wraps an existing row; dual custody and the reader list are built later by their properties on
  ''' first access.
  ''' </summary>
  Protected Friend Sub New(row As DataRow, parent As ACU)
    MyBase.New(row, parent)
  End Sub

  ''' <summary>
  ''' Builds a new door on a fresh row from DAL.Door.Create and fills default values for its
  ''' settings, so the getters do not meet DBNull for them.
  ''' </summary>
  Protected Friend Sub New(parent As ACU, name As String, number As Integer)
    MyBase.New(DAL.Door.Create, parent, number)
    _row("Name") = name
    _row("Panel_ID") = parent.ID
    _row("OperationMode") = DoorOperationMode.UnlocksDoorAndShuntsDoorContact
    _row("RelayUnlockTime") = 5
    _row("DoorHeldOpenTime") = 25
    _row("AccessibilityDoorHeldOpenTime") = 25
    _row("AccessibilityRelayUnlockTime") = 10
    _row("ShuntOnly") = 0

    ' The dual custody object shares this row and the property history, and its change events are
    ' passed on as a DualCustody change.
    _dualCustody = New DualCustody(_row, Me, 5, TimeZone.NotApplicable, DualCustodyMode.NotAssigned, DualCustodyMode.NotAssigned)
    _dualCustody._propertyHistory = _propertyHistory
    AddHandler _dualCustody.PropertyChanged, AddressOf PropertyWasChanged
  End Sub

#End Region 'Constructors

#Region "Properties"

  <Required(ErrorMessageResourceName:="RequiredAccessDoorHeldOpenTime",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   Range(1, 255, ErrorMessageResourceName:="RequiredAccessDoorHeldOpenTime",
         ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property AccessibilityDoorHeldOpenTime() As Integer
    Get
      ' Reading current values of a deleted DataRow throws, so a deleted row or a DBNull column
      ' reads as 0 instead.
      Return CInt(If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AccessibilityDoorHeldOpenTime")), _
                _row("AccessibilityDoorHeldOpenTime"), _
                0))
    End Get
    Set(value As Integer)
      ' Validation runs first, so an out-of-range value throws before the history entry or the row
      ' is touched; the old value is recorded through the getter before it is overwritten.
      Validator.ValidateProperty(value, AccessibilityDoorHeldOpenTimeValidationContext)
      _propertyHistory.Add("AccessibilityDoorHeldOpenTime", Me.AccessibilityDoorHeldOpenTime, Me)
      _row("AccessibilityDoorHeldOpenTime") = value
      OnPropertyChanged(AccessibilityDoorHeldOpenTimeEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' Range is 2 to 99; for example both 1 and 100 throw in the setter's ValidateProperty call.
  ''' </summary>
  <Required(ErrorMessageResourceName:="RequiredAccessDoorHeldOpenTime",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   Range(2, 99, ErrorMessageResourceName:="RequiredAccessRelayUnlockTime",
         ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property AccessibilityRelayUnlockTime() As Integer
    Get
      Return CInt(If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AccessibilityRelayUnlockTime")), _
                _row("AccessibilityRelayUnlockTime"), _
                0))
    End Get
    Set(value As Integer)
      Validator.ValidateProperty(value, AccessibilityRelayUnlockTimeValidationContext)
      _propertyHistory.Add("AccessibilityRelayUnlockTime", Me.AccessibilityRelayUnlockTime, Me)
      _row("AccessibilityRelayUnlockTime") = value
      OnPropertyChanged(AccessibilityRelayUnlockTimeEventArgs)
    End Set
  End Property

  Public Property DoorHeldOpenOutput As AuxiliaryOutput
    Get
      ' Resolves the output lazily by matching the stored ID against the parent panel's outputs;
      ' if the parent has no list yet, the result stays Nothing and the lookup is tried again on
      ' the next read.
      If _doorHeldOpenOutput Is Nothing AndAlso Not IsDBNull(_row("DoorHeldOpenOutput_ID")) Then
        If Parent.AuxiliaryOutputs IsNot Nothing Then
          _doorHeldOpenOutput = Parent.AuxiliaryOutputs.First(Function(x As AuxiliaryOutput) Equals(x.ID, _row("DoorHeldOpenOutput_ID")))
        End If
      End If
      Return _doorHeldOpenOutput
    End Get
    Set(value As AuxiliaryOutput)
      ' Only an output from the same panel's list may be assigned; Nothing is accepted and clears
      ' the link.
      If value IsNot Nothing AndAlso Not Parent.AuxiliaryOutputs.Contains(value) Then
        Throw New ArgumentException(Utils.GetResource("SelectAOonSameACU"))
      End If
      _propertyHistory.Add("DoorHeldOpenOutput", Me.DoorHeldOpenOutput, Me)
      _doorHeldOpenOutput = value
      ' The cached object and the row's foreign key are kept in step: Nothing stores DBNull,
      ' otherwise the output's ID is stored.
      If _doorHeldOpenOutput Is Nothing Then
        _row("DoorHeldOpenOutput_ID") = DBNull.Value
      Else
        _row("DoorHeldOpenOutput_ID") = _doorHeldOpenOutput.ID
      End If
      OnPropertyChanged(DoorHeldOpenOutputEventArgs)
    End Set
  End Property

  <Required(ErrorMessageResourceName:="RequiredDoorHeldOpenTime",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   Range(1, 16383, ErrorMessageResourceName:="RequiredDoorHeldOpenTime",
         ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property DoorHeldOpenTime() As Integer
    Get
      Return CInt(If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("DoorHeldOpenTime")), _
                _row("DoorHeldOpenTime"), _
                0))
    End Get
    Set(value As Integer)
      Validator.ValidateProperty(value, DoorHeldOpenTimeValidationContext)
      _propertyHistory.Add("DoorHeldOpenTime", Me.DoorHeldOpenTime, Me)
      _row("DoorHeldOpenTime") = value
      OnPropertyChanged(DoorHeldOpenTimeEventArgs)
    End Set
  End Property

  Public ReadOnly Property DualCustody As DualCustody
    Get
      ' Doors loaded through the row constructor get their dual custody here on first access,
      ' wired the same way as in the new-door constructor.
      If _dualCustody Is Nothing Then
        _dualCustody = New DualCustody(_row, Me)
        _dualCustody._propertyHistory = _propertyHistory
        AddHandler _dualCustody.PropertyChanged, AddressOf PropertyWasChanged
      End If
      Return _dualCustody
    End Get
  End Property

  Public Property ForcedEntryOutput As AuxiliaryOutput
    Get
      ' Same lazy lookup as DoorHeldOpenOutput, keyed by ForcedEntryOutput_ID.
      If _forcedEntryOutput Is Nothing AndAlso Not IsDBNull(_row("ForcedEntryOutput_ID")) Then
        If Parent.AuxiliaryOutputs IsNot Nothing Then
          _forcedEntryOutput = Parent.AuxiliaryOutputs.First(Function(x As AuxiliaryOutput) Equals(x.ID, _row("ForcedEntryOutput_ID")))
        End If
      End If
      Return _forcedEntryOutput
    End Get
    Set(value As AuxiliaryOutput)
      ' Same same-panel rule and row/ID synchronisation as DoorHeldOpenOutput.
      If value IsNot Nothing AndAlso Not Parent.AuxiliaryOutputs.Contains(value) Then
        Throw New ArgumentException(Utils.GetResource("SelectAOonSameACU"))
      End If
      _propertyHistory.Add("ForcedEntryOutput", Me.ForcedEntryOutput, Me)
      _forcedEntryOutput = value
      If _forcedEntryOutput Is Nothing Then
        _row("ForcedEntryOutput_ID") = DBNull.Value
      Else
        _row("ForcedEntryOutput_ID") = _forcedEntryOutput.ID
      End If
      OnPropertyChanged(ForcedEntryOutputEventArgs)
    End Set
  End Property

  <EnumDataType(GetType(DoorOperationMode),
                ErrorMessageResourceName:="RequiredDoorOperationMode",
                ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   Required(ErrorMessageResourceName:="RequiredDoorOperationMode",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property OperationMode() As DoorOperationMode
    Get
      ' A deleted row or DBNull gives 0 cast to the enum; the EnumDataType attribute makes the
      ' setter reject values that are not defined members.
      Return CType(If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("OperationMode")), _
                _row("OperationMode"), _
                0), DoorOperationMode)
    End Get
    Set(value As DoorOperationMode)
      Validator.ValidateProperty(value, OperationModeValidationContext)
      _propertyHistory.Add("OperationMode", Me.OperationMode, Me)
      _row("OperationMode") = value
      OnPropertyChanged(OperationModeEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' Shadows the base Parent to give typed access to the owning ACU; the CType cast fails if the
  ''' base parent is of another type.
  ''' </summary>
  Public Shadows ReadOnly Property Parent As ACU
    Get
      Return CType(MyBase.Parent, ACU)
    End Get
  End Property

  <Required(ErrorMessageResourceName:="RequiredRelayUnlockTime",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   Range(0, 99, ErrorMessageResourceName:="RequiredRelayUnlockTime",
         ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property RelayUnlockTime() As Integer
    Get
      Return CInt(If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("RelayUnlockTime")), _
                _row("RelayUnlockTime"), _
                0))
    End Get
    Set(value As Integer)
      ' Accepted values are 0 and 2 to 99: the Range attribute admits 1, so it is refused
      ' separately; for example 1 passes ValidateProperty and then throws here, with nothing
      ' recorded.
      Validator.ValidateProperty(value, RelayUnlockTimeValidationContext)
      If value = 1 Then
        Throw New ArgumentException(Utils.GetResource("SelectRelayUnlockTime"))
      Else
        _propertyHistory.Add("RelayUnlockTime", Me.RelayUnlockTime, Me)
        _row("RelayUnlockTime") = value
        OnPropertyChanged(RelayUnlockTimeEventArgs)
      End If
    End Set
  End Property

  Public ReadOnly Property AssignedReaders As ReaderList
    Get
      ' The list is built once, with the parent's IsRefreshing flag raised during construction;
      ' the handler is attached afterwards, so only later collection changes reach
      ' ReaderAssignmentChanged.
      If _assignedReaders Is Nothing Then
        Me.Parent.IsRefreshing = True
        _assignedReaders = New ReaderList(Me)
        AddHandler _assignedReaders.CollectionChanged, AddressOf ReaderAssignmentChanged
        Me.Parent.IsRefreshing = False
      End If
      Return _assignedReaders
    End Get
  End Property

  Default Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      Dim result As String = String.Empty
      ' The first matching Case wins, so the output, parent and reader names return an empty
      ' string even though some of them also appear in the second Case; ShuntOnly and unlisted
      ' names fall through to the base indexer.
      Select Case propertyName
        Case "DoorHeldOpenOutput", "ForcedEntryOutput", "Parent", "AssignedReaders"
          'do nothing - not needed
        Case "AccessibilityDoorHeldOpenTime", "AccessibilityRelayUnlockTime", "DoorHeldOpenOutput", "DoorHeldOpenTime", "ForcedEntryOutput", "OperationMode", "RelayUnlockTime", "AssignedReaders"
          ' Reads the property by name and joins every attribute failure into one
          ' newline-separated string; an ArgumentException during this leaves the result empty.
          Try

            'Create a list to hold your errors
            Dim res As New List(Of ValidationResult)

            'Create a context to specify which property to validate
            Dim val As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}

            'Call Validator.TryValidateProperty instance method passing in your objects property , context and results to be populated.
            Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), val, res)

            'If the results list contains values loop through each entry in the results list and add the error message to your string result
            If res.Count > 0 Then
              Dim errors As New Text.StringBuilder

              'Loop through each entry in the results list and add the error message to your string result
              For Each vr As ValidationResult In res
                errors.AppendLine(vr.ErrorMessage)
              Next
              result = errors.ToString()
            End If
          Catch exArgument As ArgumentException
            'do nothing
          End Try
        Case Else
          result = MyBase.Item(propertyName)
      End Select


      'Return the string result

      Return result
    End Get
  End Property

  <Required(ErrorMessageResourceName:="RequiredShuntOnly",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property ShuntOnly() As Boolean
    Get
      ' Reads the column directly, without the deleted-row and DBNull fallback that the numeric
      ' getters use.
      Return CBool(_row("ShuntOnly"))
    End Get
    Set(value As Boolean)
      Validator.ValidateProperty(value, ShuntOnlyValidationContext)
      _propertyHistory.Add("ShuntOnly", Me.ShuntOnly, Me)
      _row("ShuntOnly") = value
      OnPropertyChanged(ShuntOnlyEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' Whether the signed-in user holds the role Pulse asks for.
  ''' </summary>
  Public ReadOnly Property CanPulse() As Boolean
    Get
      ' Uses the same principal type and role test as Pulse, so callers can check it before
      ' invoking; it does not look at DatabaseState.
      Return TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanPulse")
    End Get
  End Property

  ''' <summary>
  ''' Whether the signed-in user holds the role TimedUnlock asks for.
  ''' </summary>
  Public ReadOnly Property CanUnlock() As Boolean
    Get
      ' Uses the same test as both TimedUnlock overloads.
      Return TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanTimed")
    End Get
  End Property

#End Region 'Properties

#Region "Methods"

  Public Sub Lock() Implements IDoor.Lock
    ' When the database cannot be reached, the command is skipped before the role is checked, so
    ' the caller gets neither an action nor an exception; the other commands follow the same
    ' pattern.
    If DatabaseState.CanConnect Then
      ' The caller must be a ValvivioPrincipal in the CanArm role. Any other principal gets a
      ' SecurityException.
      If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso
          Thread.CurrentPrincipal.IsInRole("CanArm") Then
        ' Lock does not look at ArmedStatus, unlike Pulse and the dated TimedUnlock.
        Comms.CreateDoorLockUnlockPackage(Me, "a", 0)
        'Construct Transactions
        Dim transaction As New SystemTransaction(SystemTransactionType.DoorLock, "Lock Attempted", New List(Of Object)({Me}), CType(Parent.Parent, Site))
        ' The attempt is recorded against this door and Parent.Parent cast to Site, saved right
        ' after the package is built.
        transaction.Save()
      Else
        Throw New Security.SecurityException(Utils.GetResource("CanArm"))
      End If
    End If
  End Sub

  Public Sub Pulse() Implements IDoor.Pulse
    If DatabaseState.CanConnect Then
      If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso
          Thread.CurrentPrincipal.IsInRole("CanPulse") Then
        ' With ArmedStatus Unknown, nothing is sent or recorded, and no exception tells the
        ' caller.
        If Not Equals(ArmedStatus, Enums.ArmedStatus.Unknown) Then
          Comms.CreateDoorPulsePackage(Me, 2)
          'Construct Transactions
          Dim transaction As New SystemTransaction(SystemTransactionType.DoorPulse, "Pulse Attempted", New List(Of Object)({Me}), CType(Parent.Parent, Site))
          transaction.Save()
        End If
      Else
        Throw New Security.SecurityException(Utils.GetResource("CanPulse"))
      End If
    End If
  End Sub

  Public Sub TimedUnlock(minutes As Integer) Implements IDoor.TimedUnlock
    If DatabaseState.CanConnect Then
      If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso
          Thread.CurrentPrincipal.IsInRole("CanTimed") Then
        ' Accepts 2 to 10080 minutes inclusive (7 × 24 × 60); for example 1 or 10081 throws before
        ' anything is sent. This overload does not check ArmedStatus.
        If minutes < 2 Or minutes > 10080 Then
          Throw New InvalidOperationException(Utils.GetDataValidationResource("InvalidUnlockTime"))
        Else
          Comms.CreateDoorTimedUnlockPackage(Me, 1, minutes)
          'Construct Transactions
          Dim transaction As New SystemTransaction(SystemTransactionType.DoorUnlock, "Timed Unlock Attempted", New List(Of Object)({Me}), CType(Parent.Parent, Site))
          transaction.Save()
        End If
      Else
        Throw New Security.SecurityException(Utils.GetResource("CanTimed"))
      End If
    End If
  End Sub

  Public Sub TimedUnlock(untilTime As Date)
    If DatabaseState.CanConnect Then
      If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso
          Thread.CurrentPrincipal.IsInRole("CanTimed") Then
        If Not Equals(ArmedStatus, Enums.ArmedStatus.Unknown) Then
          ' Seconds and smaller units of the interval are dropped, and a time in the past gives a
          ' negative count that fails the range test.
          Dim interval As TimeSpan = untilTime.Subtract(Now) 'Returns the interval between now and the end of unlocking period
          Dim minutes As Integer = 0
          ' For example, an untilTime 1 day, 2 hours, 30 minutes and 40 seconds ahead gives 1440 +
          ' 120 + 30 = 1590 minutes, which is in range and is sent.
          minutes = interval.Days * 24 * 60
          minutes += interval.Hours * 60
          minutes += interval.Minutes

          ' Same 2 to 10080 window as the minute overload, but checked after ArmedStatus, so an
          ' Unknown status returns quietly even for an out-of-range time.
          If minutes >= 2 AndAlso minutes <= 10080 Then
            Comms.CreateDoorTimedUnlockPackage(Me, 1, minutes)
            'Construct Transactions
            Dim transaction As New SystemTransaction(SystemTransactionType.DoorUnlock, "Timed Unlock Attempted", New List(Of Object)({Me}), CType(Parent.Parent, Site))
            transaction.Save()
          Else
            Throw New InvalidOperationException(Utils.GetDataValidationResource("InvalidUnlockTime"))
          End If
        End If
      Else
        Throw New Security.SecurityException(Utils.GetResource("CanTimed"))
      End If
    End If
  End Sub

  Public Sub Unlock() Implements IDoor.Unlock
    If DatabaseState.CanConnect Then
      If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso
          Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
        ' Requires the CanDisarm role rather than CanTimed, and does not check ArmedStatus.
        Comms.CreateDoorLockUnlockPackage(Me, ChrW(129), 1)
        'Construct Transactions
        Dim transaction As New SystemTransaction(SystemTransactionType.DoorUnlock, "Unlock Attempted", New List(Of Object)({Me}), CType(Parent.Parent, Site))
        transaction.Save()
      Else
        Throw New Security.SecurityException(Utils.GetResource("CanDisarm"))
      End If
    End If
  End Sub

  Public Sub RevertToTimeZoneAssigned()
    If DatabaseState.CanConnect Then
      If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso
          Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
        ' Chooses the command from the schedule: with no assigned time zone the door is locked;
        ' otherwise the panel's status entry for that zone decides, where enabled unlocks and
        ' disabled locks.
        If Equals(AssignedTimeZone, TimeZone.NotApplicable) Then
          Comms.CreateDoorLockUnlockPackage(Me, "a", 0) ' lock if there is no time zone
          'Construct Transactions
          Dim lockTransaction As New SystemTransaction(SystemTransactionType.DoorLock, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), CType(Parent.Parent, Site))
          lockTransaction.Save()
        Else
          ' Entries without a TimeZoneSetting are skipped, and matching is by time zone ID.
          Dim tzStatus As TimeZoneStatus = Parent.TimeZonesStatus.ToList.Find(Function(tz As TimeZoneStatus) tz.TimeZoneSetting IsNot Nothing AndAlso tz.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)

          ' If the panel has no status entry for the assigned zone, nothing is sent or recorded.
          If tzStatus IsNot Nothing Then
            If tzStatus.Status Then 'Unlock if there is time zone Is enabled
              Comms.CreateDoorLockUnlockPackage(Me, ChrW(129), 1)
              Dim unlockTransaction As New SystemTransaction(SystemTransactionType.DoorUnlock, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), CType(Parent.Parent, Site))
              unlockTransaction.Save()
            ElseIf Not tzStatus.Status Then ' lock if there is time zone Is disabled
              Comms.CreateDoorLockUnlockPackage(Me, "a", 0)
              Dim disabledTransaction As New SystemTransaction(SystemTransactionType.DoorLock, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), CType(Parent.Parent, Site))
              disabledTransaction.Save()
            End If
          End If
        End If
      Else
        Throw New Security.SecurityException(Utils.GetResource("RevertToSchedule"))
      End If
    End If
  End Sub

  Protected Overrides Sub PreSave()
    ' A dual custody edit leaves the door row Unchanged, so the row is marked Modified first, so
    ' that it reaches MyBase.PreSave and DAL.Door.Add in that state.
    If _row.RowState = DataRowState.Unchanged AndAlso _dualCustody IsNot Nothing AndAlso _dualCustody.WasModified Then
      _row.SetModified()
    End If
    MyBase.PreSave()
    DAL.Door.Add(_row)
  End Sub

  ''' <summary>
  ''' Dual custody is saved separately inside the caller's transaction; if it was never created
  ''' there is nothing to save.
  ''' </summary>
  Protected Friend Sub SaveDualCustody(transaction As DbTransaction)
    If _dualCustody IsNot Nothing Then
      _dualCustody.Save(transaction)
    End If
  End Sub

  Protected Friend Overrides Sub Delete()
    ' Children are deleted before the door's own row, then the base cleanup runs; children that
    ' were never created are skipped.
    If _assignedReaders IsNot Nothing Then
      _assignedReaders.DeleteAllItems()
    End If
    If _dualCustody IsNot Nothing Then
      _dualCustody.Delete()
    End If
    DAL.Door.Delete(_row)
    MyBase.Delete()
  End Sub

  Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    ' Calls RaisePropertyChangedEvents only when OriginalRowVersion exceeds maxRowVersion; dual
    ' custody is checked against the same bound either way.
    If OriginalRowVersion > maxRowVersion Then
      RaisePropertyChangedEvents()
    End If
    If _dualCustody IsNot Nothing Then
      _dualCustody.CheckForChanges(maxRowVersion)
    End If
  End Sub

  ''' <summary>
  ''' Delegates only when the list exists, passing keepChanges through.
  ''' </summary>
  Friend Sub RefreshAssignedReaders(keepChanges As Boolean)
    If _assignedReaders IsNot Nothing Then
      _assignedReaders.Refresh(keepChanges)
    End If
  End Sub

  Friend Sub RefreshDualCustody(keepChanges As Boolean)
    If _dualCustody IsNot Nothing Then
      _dualCustody.Refresh(keepChanges)
    End If
  End Sub

  ''' <summary>
  ''' Order is the base first, then the children, then this row through DAL.Door unless it is
  ''' detached; the history is then cleared so later entries start from the accepted values.
  ''' </summary>
  Friend Overrides Sub AcceptChanges()
    MyBase.AcceptChanges()
    If _assignedReaders IsNot Nothing Then
      _assignedReaders.AcceptChanges()
    End If
    If _dualCustody IsNot Nothing Then
      _dualCustody.AcceptChanges()
    End If

    If _row.RowState <> DataRowState.Detached Then DAL.Door.AcceptChanges(_row)
    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub

  Public Overrides Sub RejectChanges()
    MyBase.RejectChanges()
    ' The cached outputs are dropped so the getters resolve them again from the restored IDs.
    _doorHeldOpenOutput = Nothing
    _forcedEntryOutput = Nothing
    If _assignedReaders IsNot Nothing Then
      _assignedReaders.RejectChanges()
    End If
    If _dualCustody IsNot Nothing Then
      _dualCustody.RejectChanges()
    End If

    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If

    ' Notifications are raised only for rows that have an original version, so a detached or newly
    ' added row raises none.
    If _row.RowState <> DataRowState.Detached AndAlso _row.HasVersion(DataRowVersion.Original) Then RaisePropertyChangedEvents()
  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()
    MyBase.RaisePropertyChangedEvents()
    OnPropertyChanged(AccessibilityDoorHeldOpenTimeEventArgs)
    OnPropertyChanged(AccessibilityRelayUnlockTimeEventArgs)
    ' The output notification fires only when the cache disagrees with the row: nothing cached but
    ' an ID present, an output cached but DBNull, or both present with different IDs. For example,
    ' a cached output with ID 7 and a row ID of 9 clears the cache and raises DoorHeldOpenOutput;
    ' matching IDs raise nothing.
    If (_doorHeldOpenOutput Is Nothing And Not IsDBNull(_row("DoorHeldOpenOutput_ID"))) OrElse
        (_doorHeldOpenOutput IsNot Nothing And IsDBNull(_row("DoorHeldOpenOutput_ID"))) OrElse
        (_doorHeldOpenOutput IsNot Nothing AndAlso Not IsDBNull(_row("DoorHeldOpenOutput_ID")) AndAlso Not Equals(_row("DoorHeldOpenOutput_ID"), _doorHeldOpenOutput.ID)) Then
      _doorHeldOpenOutput = Nothing
      OnPropertyChanged(DoorHeldOpenOutputEventArgs)
    End If
    OnPropertyChanged(DoorHeldOpenTimeEventArgs)
    ' Same three-way comparison for the forced-entry output.
    If (_forcedEntryOutput Is Nothing And Not IsDBNull(_row("ForcedEntryOutput_ID"))) OrElse
        (_forcedEntryOutput IsNot Nothing And IsDBNull(_row("ForcedEntryOutput_ID"))) OrElse
        (_forcedEntryOutput IsNot Nothing AndAlso Not IsDBNull(_row("ForcedEntryOutput_ID")) AndAlso Not Equals(_row("ForcedEntryOutput_ID"), _forcedEntryOutput.ID)) Then
      _forcedEntryOutput = Nothing
      OnPropertyChanged(ForcedEntryOutputEventArgs)
    End If
    OnPropertyChanged(OperationModeEventArgs)
    OnPropertyChanged(RelayUnlockTimeEventArgs)
    ' DualCustody and ShuntOnly are notified unconditionally, like the numeric settings.
    OnPropertyChanged(DualCustodyEventArgs)
    OnPropertyChanged(ShuntOnlyEventArgs)
  End Sub

  Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
    Dim result As Boolean = False
    ' An unmodified door passes without checks. A modified one runs both the base and dual custody
    ' checks, and And (not AndAlso) makes both add their errors even when the first fails; reading
    ' DualCustody here creates it if needed.
    If WasModified Then
      result = MyBase.Validate(validationErrors)
      result = result And Me.DualCustody.Validate(validationErrors)
    Else
      result = True
    End If
    Return result
  End Function

#End Region 'Methods

#Region "Events Handling"

  Private Sub ReaderAssignmentChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
    ' A reader assignment change writes no column, so an Unchanged row is marked Modified to be
    ' saved; Added or already Modified rows keep their state.
    If _row IsNot Nothing AndAlso _row.RowState = DataRowState.Unchanged Then
      _row.SetModified()
    End If
    OnPropertyChanged(AssignedReadersEventArgs)
  End Sub

  Private Sub PropertyWasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    ' Every dual custody change except LastRefreshed is passed on as a single DualCustody
    ' notification.
    If e.PropertyName <> "LastRefreshed" Then
      OnPropertyChanged(DualCustodyEventArgs)
    End If
  End Sub

#End Region 'Events Handling

End Class 'Door
