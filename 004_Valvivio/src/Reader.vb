' Wraps one reader's data row as a bindable, validated device object, exposing settings such as
' direction, anti-passback, request-to-exit and the two time-zone modes. Each setter validates the
' value, records the old value in the shared property history, writes the row, then raises
' PropertyChanged and ItemChanged. A reader on an ACU takes its display name from its assigned
' door and tracks that door's renames and reassignments, while other readers are named by number.
' Save writes the optional Present3 record, the reader row and the status row, then logs a system
' transaction that stays pending until AcceptChanges or RejectChanges.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports System.ComponentModel.DataAnnotations


<DataContract()> Public Class Reader : Inherits TogglableDevice
    ''' <summary>
    ''' Shared argument instances are built once and reused by every reader for each PropertyChanged
    ''' notification, instead of allocating new ones per change.
    ''' </summary>
    Protected Shared ReadOnly AntiPassbackEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AntiPassback")
    Protected Shared ReadOnly RTEEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("RTE")
    Protected Shared ReadOnly DirectionEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Direction")
    Protected Shared ReadOnly TimeZoneOffModeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TimeZoneOffMode")
    Protected Shared ReadOnly TimeZoneOnModeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TimeZoneOnMode")
    Protected Shared ReadOnly ReaderNameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly Present3EventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Present3")
    Protected Shared ReadOnly AssignedDoorEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AssignedDoor")
    ''' <summary>
    ''' Raised by every setter and forwarded from the Present3 record, so an owner can learn that
    ''' something on this reader changed.
    ''' </summary>
    Friend Event ItemChanged(sender As Object)

    'private stuff
    Private _present3 As Present3
    Private _name As String
    Private _parentDoor As Door
    ''' <summary>
    ''' System transaction written by the last Save and held until AcceptChanges or RejectChanges
    ''' settles it; a second Save rejects it before writing a new one.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Contexts are built once in each constructor so setters can validate without creating a new
    ''' context on every assignment.
    ''' </summary>
    Private DirectionValidationContext As Object
    Private TimeZoneOffModeValidationContext As Object
    Private TimeZoneOnModeValidationContext As Object

    <DataMember(Name:="Name", Order:=0)>
    <StringLength(60, [ErrorMessageResourceName]:="LengthName", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    Public Overrides Property Name As String
        Get
            ' The display name is derived: for example, _name "Front Door" with Direction.In gives
            ' "Front Door (In)".
            Return String.Format("{0} ({1})", _name, Direction.ToString)
        End Get
        Set(value As String)
            ' The stored name comes from the door or the reader number, so outside assignment is
            ' refused.
            Throw New NotImplementedException("You cannot set the name of a reader")
        End Set
    End Property


    <Required([ErrorMessageResourceName]:="RequiredAntiPassback", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    Public Property AntiPassback() As Boolean
        Get
            ' Reading a value from a Deleted DataRow throws, so the row state is checked first and
            ' False is returned for deleted or null rows.
            If Not _row.RowState = DataRowState.Deleted AndAlso Not IsDBNull(_row("AntiPassback")) Then
                Return _row("AntiPassback")
            End If
            Return False
        End Get
        Set(value As Boolean)
            ' The old value is read through the getter before the row is overwritten, so the
            ' history holds the previous value, not the new one.
            _propertyHistory.Add("AntiPassback", AntiPassback, Me)
            _row("AntiPassback") = value
            OnPropertyChanged(AntiPassbackEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    <Required([ErrorMessageResourceName]:="RequiredDirection", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(Enums.Direction), [ErrorMessageResourceName]:="EnumDirection", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    Public Property Direction() As Direction
        Get
            ' Deleted or null rows fall back to the enum's zero value instead of throwing.
            If (Not _row.RowState = DataRowState.Deleted) AndAlso Not IsDBNull(_row("Direction")) Then
                Return _row("Direction")
            Else
                Return CType(0, Enums.Direction)
            End If
        End Get
        Set(value As Direction)
            ' ValidateProperty throws ValidationException for a value outside the enum, before
            ' history or row are touched, so a rejected value leaves the reader unchanged.
            System.ComponentModel.DataAnnotations.Validator.ValidateProperty(value, DirectionValidationContext)
            _propertyHistory.Add("Direction", CType(_row("Direction"), Direction), Me)
            _row("Direction") = value
            OnPropertyChanged(DirectionEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    Public Shadows ReadOnly Property Parent() As Panel
        Get
            ' Re-exposes the base parent typed as Panel; Save and the mode-change methods reach
            ' further ancestors through Parent.Parent.
            Return MyBase.Parent
        End Get
    End Property

    Public ReadOnly Property Present3() As Present3
        Get
            ' Loaded lazily and cached, so the handler below is attached only once; when the row
            ' has no Present3_ID the property stays Nothing.
            If _present3 Is Nothing AndAlso Not IsDBNull(_row("Present3_ID")) Then
                _present3 = DAL.Present3.GetPresent3(_row("Present3_ID"), Me)
                AddHandler _present3.ItemChanged, AddressOf ItemWasChanged 'so we can be notified if p3 changes, and set our datarowstate to modified.
            End If
            Return _present3
        End Get
    End Property

    Public Property AssignedDoor() As Door
        Get
            Return _parentDoor
        End Get
        Set(value As Door)
            ' Unlike ParentDoor, this setter never writes _parentDoor itself; when a different
            ' door replaces an existing one, it hands the move to the old door's AssignedReaders
            ' collection.
            _propertyHistory.Add("AssignedDoor", AssignedDoor, Me)
            Dim reader = Me
            Dim newDoor = value

            Dim oldDoor = _parentDoor
            If oldDoor IsNot Nothing AndAlso Not oldDoor = newDoor Then
                oldDoor.AssignedReaders.ReassignReader(reader, newDoor)
            End If
            OnPropertyChanged(AssignedDoorEventArgs)
            ' The reader's name comes from its door, so a door change also signals a Name change.
            OnPropertyChanged(Device.NameEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    Friend Property ParentDoor() As Door
        Get
            Return _parentDoor
        End Get
        Set(value As Door)
            ' Assigns the field directly, without going through the door's reader collection, but
            ' logs history under the same "AssignedDoor" key as the public setter.
            _propertyHistory.Add("AssignedDoor", AssignedDoor, Me)
            _parentDoor = value
            OnPropertyChanged(AssignedDoorEventArgs)
            OnPropertyChanged(Device.NameEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    <Required([ErrorMessageResourceName]:="RequiredTimeZoneMode", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(Enums.TimeZoneMode), [ErrorMessageResourceName]:="RequiredTimeZoneMode", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    Public Property TimeZoneOffMode() As TimeZoneMode
        Get
            If Not _row.RowState = DataRowState.Deleted AndAlso Not IsDBNull(_row("TimeZoneOffMode")) Then
                Return _row("TimeZoneOffMode")
            Else
                Return Enums.TimeZoneMode.CardOrKeypad
            End If
        End Get
        Set(value As TimeZoneMode)
            System.ComponentModel.DataAnnotations.Validator.ValidateProperty(value, TimeZoneOffModeValidationContext)
            ' Time-zone history stores the old mode as its string form, while Direction stores the
            ' enum value itself.
            _propertyHistory.Add("TimeZoneOffMode", CType(_row("TimeZoneOffMode"), TimeZoneMode).ToString, Me)
            _row("TimeZoneOffMode") = value
            OnPropertyChanged(TimeZoneOffModeEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    <Required([ErrorMessageResourceName]:="RequiredTimeZoneMode", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(Enums.TimeZoneMode), [ErrorMessageResourceName]:="RequiredTimeZoneMode", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    Public Property TimeZoneOnMode() As TimeZoneMode
        Get
            If Not _row.RowState = DataRowState.Deleted AndAlso Not IsDBNull(_row("TimeZoneOnMode")) Then
                Return _row("TimeZoneOnMode")
            Else
                Return Enums.TimeZoneMode.CardOrKeypad
            End If
        End Get
        Set(value As TimeZoneMode)
            System.ComponentModel.DataAnnotations.Validator.ValidateProperty(value, TimeZoneOnModeValidationContext)
            _propertyHistory.Add("TimeZoneOnMode", CType(_row("TimeZoneOnMode"), TimeZoneMode).ToString, Me)
            _row("TimeZoneOnMode") = value
            OnPropertyChanged(TimeZoneOnModeEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    <Required([ErrorMessageResourceName]:="RequiredRTE", [ErrorMessageResourceType]:=GetType(My.Resources.DataValidation))>
    Public Property RTE() As Boolean
        Get
            If Not _row.RowState = DataRowState.Deleted AndAlso Not IsDBNull(_row("RTE")) Then
                Return _row("RTE")
            End If
            Return False
        End Get
        Set(value As Boolean)
            _propertyHistory.Add("RTE", RTE, Me)
            _row("RTE") = value
            OnPropertyChanged(RTEEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' Returns the error text for one property, for data-binding error display; an empty string
    ''' means no error.
    ''' </summary>
    Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim errorMessage As String = String.Empty

            Select Case propertyName
                ' Present3 and Parent get no error text here.
                Case "Present3", "Parent"

                Case "TimeZoneOnMode", "TimeZoneOffMode", "Direction", "AntiPassback", "RTE"
                    Try
                        Dim validationResults As List(Of ValidationResult) = New List(Of ValidationResult)()
                        Dim vc = New ValidationContext(Me, Nothing, Nothing)
                        vc.MemberName = propertyName

                        ' CallByName reads the current value through the named property, and the
                        ' context's MemberName ties it to that property's attributes; each message
                        ' is written on its own line.
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), vc, validationResults)

                        If validationResults.Count > 0 Then
                            Dim sb = New Text.StringBuilder
                            For Each result As ValidationResult In validationResults
                                sb.AppendLine(result.ErrorMessage)
                            Next
                            errorMessage = sb.ToString
                        End If
                    Catch ex As ArgumentException
                        'do nothing
                    End Try
                Case Else
                    errorMessage = MyBase.Item(propertyName)
            End Select
            Return errorMessage
        End Get
    End Property

    'normal device/reader
    Protected Friend Sub New(row As DataRow, parent As Panel)
        ' Loads an existing reader from its row; the validation contexts must exist before any
        ' setter runs.
        MyBase.New(row, CType(parent, Object))
        DirectionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "Direction"}
        TimeZoneOffModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "TimeZoneOffMode"}
        TimeZoneOnModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "TimeZoneOnMode"}
        If TypeOf parent Is ACU Then
            ' For ACU readers, the door link comes from the join table, not from this row, so it
            ' is loaded and looked up by reader ID first.
            JoinDoorReaders.PopulateBasedOnReader(row("ID"), False, False)
            Dim doorID As Guid = JoinDoorReaders.FindDoorID(row("ID"))
            _parentDoor = DirectCast(parent, ACU).Doors.FirstOrDefault(Function(x) x.ID.Equals(doorID))
            _name = _parentDoor.Name

            'add a handler to watch for door Name changes.
            AddHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged
            'add handler to watch for door assignment changes
            AddHandler JoinDoorReaders.ReaderAssignmentAdded, AddressOf ReaderAssignmentAdded
        Else
            ' Readers on other panels have no door, so they are named by number: 1 uses the CabA
            ' resource ("<CabA> #1"), 2 uses CabB, and 3 uses the Reader resource ("<Reader> #3").
            Select Case Number
                Case 1
                    _name = String.Format("{0} #{1}", Utils.GetResource("CabA"), Number)
                Case 2
                    _name = String.Format("{0} #{1}", Utils.GetResource("CabB"), Number)
                Case Else
                    _name = String.Format("{0} #{1}", Utils.GetResource("Reader"), Number)
            End Select
        End If
    End Sub

    'not used by ecu- do not make this protected - that goes against the generic new constraint
    Protected Friend Sub New(parent As ACU, parentDoor As Door, number As Integer)
        ' Creates a new reader row for an ACU door and fills every required column with defaults,
        ' so the getters never see null values on a fresh reader.
        MyBase.New(DAL.Reader.Create, parent, number)
        DirectionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "Direction"}
        TimeZoneOffModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "TimeZoneOffMode"}
        TimeZoneOnModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "TimeZoneOnMode"}
        _parentDoor = parentDoor
        _row("Panel_ID") = parent.ID
        _row("Direction") = Enums.Direction.In
        _row("AntiPassback") = False
        _row("TimeZoneOnMode") = Enums.TimeZoneMode.CardOrKeypad
        _row("TimeZoneOffMode") = Enums.TimeZoneMode.CardOrKeypad
        _row("RTE") = False
        _name = _parentDoor.Name
        ' A new Present3 record is made with the reader's own property history, so its changes are
        ' logged with the reader's, and its ID is stored in the reader row.
        _present3 = New Present3(Me, "Present3 for Reader # (" & CStr(Number) & ")", _propertyHistory)
        _row("Present3_ID") = _present3.ID
        AddHandler _present3.ItemChanged, AddressOf ItemWasChanged 'so we can be notified if p3 changes, and set our datarowstate to modified.
    End Sub

    'used by ecu
    Protected Friend Sub New(parent As ECU, number As Integer)
        ' ECU readers get the same defaults but no door and no Present3 record, so Present3 stays
        ' Nothing unless a Present3_ID is set later.
        MyBase.New(DAL.Reader.Create, parent, number)
        DirectionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "Direction"}
        TimeZoneOffModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "TimeZoneOffMode"}
        TimeZoneOnModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
    .MemberName = "TimeZoneOnMode"}
        _row("Panel_ID") = parent.ID
        _row("Direction") = Enums.Direction.In
        _row("AntiPassback") = False
        _row("TimeZoneOnMode") = Enums.TimeZoneMode.CardOrKeypad
        _row("TimeZoneOffMode") = Enums.TimeZoneMode.CardOrKeypad
        _row("RTE") = False
        _name = String.Format("{0} #{1}", Utils.GetResource("Reader"), number)
    End Sub

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        ' Hands the row to DAL.Reader.Add; Save calls this only for rows that are not deleted.
        DAL.Reader.Add(_row)
    End Sub


    Protected Friend Overrides Sub Delete()
        ' The DAL delete runs before the base cleanup.
        DAL.Reader.Delete(_row)
        MyBase.Delete()
    End Sub

    Protected Friend Overloads Sub Save(transaction As DbTransaction)
        ' Unmodified readers skip the whole save, including the Present3 record and the system
        ' transaction.
        If WasModified Then

            'if we have saved once before but have not selected accept or reject.  We will always reject changes here
            If Not _savedSystemTransaction Is Nothing Then
                _savedSystemTransaction.RejectChanges()
            End If

            Dim transactionType As SystemTransactionType = Nothing

            ' The transaction type is fixed before PreSave, because once the row is added to a
            ' table it is no longer Detached and would be reported as an update.
            If _row.RowState = DataRowState.Detached Then
                transactionType = SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                transactionType = SystemTransactionType.Deleted
            Else
                transactionType = SystemTransactionType.Updated
            End If

            If _row.RowState <> DataRowState.Deleted Then
                PreSave()
            End If


            ' Present3 is saved before the reader row, in the same database transaction.
            If _present3 IsNot Nothing Then
                _present3.Save(transaction)
            End If


            DAL.Reader.Save(_row, transaction)
            SaveStatusRow(transaction)

            'handle the system transaction
            If _propertyHistory.Count > 0 Then
                ' When none of the reader's own properties have history, the changes recorded must
                ' come from Present3, so the transaction gets a Present3-specific description
                ' using the reader's display name.
                If Not (_propertyHistory.HasPropertyHistory("Name") Or _propertyHistory.HasPropertyHistory("AntiPassback") Or
                        _propertyHistory.HasPropertyHistory("Direction") Or _propertyHistory.HasPropertyHistory("AssignedDoor") Or
                        _propertyHistory.HasPropertyHistory("TimeZoneOffMode") Or _propertyHistory.HasPropertyHistory("RTE") Or
                        _propertyHistory.HasPropertyHistory("TimeZoneOnMode")) Then
                    _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Parent.Parent, String.Format("Present 3 Settings Updated {0}", Name.ToString()))
                Else
                    _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Parent.Parent)
                End If
                ' The transaction is kept in _savedSystemTransaction so a later accept or reject,
                ' or the next Save, can settle it.
                _savedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        MyBase.CheckForChanges(maxRowVersion)
        ' A row version newer than the caller's maximum means the data changed elsewhere, so all
        ' bound properties are refreshed.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
        If _present3 IsNot Nothing Then
            _present3.CheckForChanges()
        End If
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' A Detached row has never been added to a table, so only attached rows are accepted
        ' through the DAL.
        If _row.RowState <> DataRowState.Detached Then DAL.Reader.AcceptChanges(_row)
        _propertyHistory.Clear()
        ' Clearing the field keeps the next Save from rejecting a transaction that is already
        ' accepted.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _present3 IsNot Nothing Then _present3.RejectChanges()
        ' Raised after the base and Present3 rollbacks, so bound views read the restored values.
        RaisePropertyChangedEvents()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Signals every reader-specific property at once, in addition to the base device properties.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(AntiPassbackEventArgs)
        OnPropertyChanged(RTEEventArgs)
        OnPropertyChanged(DirectionEventArgs)
        OnPropertyChanged(TimeZoneOffModeEventArgs)
        OnPropertyChanged(TimeZoneOnModeEventArgs)
        OnPropertyChanged(ReaderNameEventArgs)
        OnPropertyChanged(Present3EventArgs)
        OnPropertyChanged(AssignedDoorEventArgs)
    End Sub

    'called by acu to clean up solicited change immediately
    Friend Sub AcceptP3Changes()
        If _present3 IsNot Nothing Then _present3.AcceptChanges()
    End Sub

    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        If WasModified Then
            ' And, not AndAlso, makes Present3 validate even when the base check fails, so both
            ' add their errors to the same list; unmodified readers pass without any checks.
            Return MyBase.Validate(validationErrors) And (If(_present3 IsNot Nothing, _present3.Validate(validationErrors), True))
        End If
        Return True
    End Function

    Public Sub ChangeMode(Mode As TimeZoneMode)
        ' Mode commands are sent only when the database can be reached, and each attempt is logged
        ' as a system transaction against the panel's grandparent.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Comms.CreateChangeReaderMode(Me, Mode)
            Dim sysTrans As New SystemTransaction(SystemTransactionType.ChangeReaderModeAttempted, String.Format("Change Reader Mode Attempted - ({0})", Utils.GetEnumResource(Mode)), New Generic.List(Of Object)({Me}), Parent.Parent.Parent)
            sysTrans.Save()
        End If
    End Sub

    Public Sub RevertToTimeZoneAssigned()
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            ' With no applicable time zone assigned, the reader is sent mode 0 directly.
            If Object.Equals(AssignedTimeZone, TimeZone.NotApplicable) Then
                Comms.CreateChangeReaderMode(Me, 0)
                Dim sysTrans As New SystemTransaction(SystemTransactionType.ChangeScheduleTempAttempted, "Revert To Assigned Schedule Attempted", New Generic.List(Of Object)({Me}), Parent.Parent.Parent)
                sysTrans.Save()
            Else
                Dim tzs As TimeZoneStatus = Nothing
                ' Only ACU and ECU parents carry time-zone status; any other parent leaves tzs
                ' Nothing, and nothing is sent.
                Select Case Parent.GetType()
                    Case GetType(Valvivio.ACU)
                        tzs = CType(Parent, ACU).TimeZonesStatus.ToList().Find(Function(tz) tz.TimeZoneSetting IsNot Nothing AndAlso tz.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)
                    Case GetType(Valvivio.ECU)
                        tzs = CType(Parent, ECU).TimeZonesStatus.ToList().Find(Function(tz) tz.TimeZoneSetting IsNot Nothing AndAlso tz.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)
                End Select

                If tzs IsNot Nothing Then
                    ' Active time zone: send the on mode unless Status already equals it.
                    ' Inactive: send the off mode unless Status already equals it. A reader
                    ' already in the right mode gets no command or log entry.
                    If tzs.Status And Not Convert.ToInt32(Status) = TimeZoneOnMode Then
                        Comms.CreateChangeReaderMode(Me, TimeZoneOnMode)
                        Dim sysTrans As New SystemTransaction(SystemTransactionType.ChangeScheduleAttempted, "Revert To Assigned Schedule Attempted", New Generic.List(Of Object)({Me}), Parent.Parent.Parent)
                        sysTrans.Save()
                    ElseIf Not tzs.Status And Not Convert.ToInt32(Status) = TimeZoneOffMode Then
                        Comms.CreateChangeReaderMode(Me, TimeZoneOffMode)
                        Dim sysTrans As New SystemTransaction(SystemTransactionType.ChangeScheduleTempAttempted, "Revert To Assigned Schedule Attempted", New Generic.List(Of Object)({Me}), Parent.Parent.Parent)
                        sysTrans.Save()
                    End If
                End If
            End If
        End If
    End Sub

    Friend Sub RefreshPresent3(keepChanges As Boolean)
        ' Does nothing for readers without a loaded Present3 record.
        If _present3 IsNot Nothing Then _present3.Refresh(keepChanges)
    End Sub

    Private Sub ParentDoorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim door As Door = sender
        ' Only door renames matter here; the reader's display name follows the door's name.
        If String.Equals(e.PropertyName, "Name") Then
            _name = door.Name
            OnPropertyChanged(ReaderNameEventArgs)
        End If
    End Sub

    Private Sub ReaderAssignmentAdded(ByVal doorID As Guid, ByVal readerID As Guid)
        ' The join-table event is shared by all readers, so each one ignores assignments for other
        ' readers.
        If Object.Equals(readerID, Me.ID) Then
            'remove the current door handler
            RemoveHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged

            ' The cast to ACU matches the constructor, which subscribes to this event only for ACU
            ' parents.
            _parentDoor = DirectCast(Parent, ACU).Doors.FirstOrDefault(Function(x) x.ID.Equals(doorID))

            'add a handler to watch for door Name changes.
            AddHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged
            _name = _parentDoor.Name
            OnPropertyChanged(ReaderNameEventArgs)
        End If

    End Sub

    Friend Sub ReaderAssignmentChanged(newDoor As Door)
        ' A reader may have had no door before, so removing the old handler is skipped when there
        ' is none.
        If _parentDoor IsNot Nothing Then
            'remove the current door handler
            RemoveHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged
        End If

        _parentDoor = newDoor
        'add a handler to watch for door Name changes.
        AddHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged
        _name = _parentDoor.Name
        ' The door link lives outside this row, so the row is marked modified so that Save still
        ' runs; SetModified is valid only on an Unchanged row, so Added, Modified or Deleted rows
        ' are left as they are.
        If _row.RowState = DataRowState.Unchanged Then
            _row.SetModified()
        End If
        OnPropertyChanged(ReaderNameEventArgs)
    End Sub

    Private Sub ItemWasChanged(sender As Object)
        ' A Present3 change leaves the reader row untouched, so it is marked modified here to pull
        ' the reader into the next Save; the event is then passed on with the original sender.
        If _row.RowState = DataRowState.Unchanged Then
            _row.SetModified()
        End If
        RaiseEvent ItemChanged(sender)
    End Sub

End Class
