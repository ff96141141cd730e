' Abstract base for devices that carry an armed status, a status reason, a timed-unlock time and
' an assigned time zone. The status getters read StatusRow on each call and cache the raw values
' in private fields. RefreshStatus compares the fresh row with those cached values and raises
' change notifications only for values that differ. ToggleArmedStatus and
' RevertToTimeZoneAssignedStatus switch on the exact runtime type and call the operation each
' subclass defines. The indexer returns DataAnnotations validation messages for the status and
' time-zone properties.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports System.Text
Imports Valvivio.DAL

<DataContract>
Public MustInherit Class TogglableDevice
Inherits Device

    ''' <summary>
    ''' Cache of the resolved time zone; Nothing means it is not resolved yet.
    ''' RaisePropertyChangedEvents clears it so the next read looks it up again from TimeZone_ID.
    ''' </summary>
    Private _assignedTimeZone As TimeZone
    Private _armedStatusLastUpdateBy As ValvivioPrincipal
    ''' <summary>
    ''' Raw values last read by the status getters. RefreshStatus compares StatusRow against them,
    ''' so until a getter has run they still hold their defaults (0 or Nothing).
    ''' </summary>
    Private _armedStatus As Integer
    Private _armedStatusReason As Integer
    Private _timedUnlock As Date

    Private ArmedStatusValidationContext As Object
    Private ArmedStatusReasonValidationContext As Object

    ''' <summary>
    ''' Shared instances, so one object serves every notification for each property name.
    ''' </summary>
    Protected Shared ReadOnly AssignedTimeZoneEventArgs As New PropertyChangedEventArgs("AssignedTimeZone")
    Protected Shared ReadOnly ArmedStatusEventArgs As New PropertyChangedEventArgs("ArmedStatus")
    Protected Shared ReadOnly ArmedStatusReasonEventArgs As New PropertyChangedEventArgs("ArmedStatusReason")
    Protected Shared ReadOnly TimedUnlockUntilEventArgs As New PropertyChangedEventArgs("TimedUnlockUntil")

    Public Overridable ReadOnly Property ArmedStatus As [Enum]
        Get
            ' A deleted DataRow throws when its current values are read, so a missing or deleted
            ' status row yields Unknown without touching the row.
            If StatusRow Is Nothing OrElse StatusRow.RowState = DataRowState.Deleted Then Return Enums.ArmedStatus.Unknown
            _armedStatus = CInt(StatusRow("ArmedStatus"))
            ' The match is on the exact type, so a subclass of IntrusionPartition would fall to
            ' Case Else. The same stored integer becomes a different enum per type; for a Gateway,
            ' for example, it is read as a JoinMode. Callers therefore compare the result by name.
            Select Case Me.GetType
                Case GetType(IntrusionPartition) : Return CType(CInt(StatusRow("ArmedStatus")), Enums.IntrusionPartitionStatus)
                Case GetType(IntrusionZone) : Return CType(CInt(StatusRow("ArmedStatus")), Enums.IntrusionZoneStatus)
                Case GetType(Gateway) : Return CType(CInt(StatusRow("ArmedStatus")), Enums.JoinMode)
                Case Else : Return CType(CInt(StatusRow("ArmedStatus")), Enums.ArmedStatus)
            End Select
        End Get
    End Property

    Public ReadOnly Property ArmedStatusReason As Enums.ArmedStatusReason
        Get
            If StatusRow Is Nothing OrElse StatusRow.RowState = DataRowState.Deleted Then Return Enums.ArmedStatusReason.Unknown
            _armedStatusReason = CInt(StatusRow("ArmedStatusReason"))
            Return CType(CInt(StatusRow("ArmedStatusReason")), Enums.ArmedStatusReason)
        End Get
    End Property

    Public Property AssignedTimeZone As TimeZone
        Get
            If _assignedTimeZone Is Nothing Then
                If Not IsDBNull(_row("TimeZone_ID")) Then
                    ' If the ID is not in the application-wide list, the list is refreshed once
                    ' and searched again. A second miss, or a DBNull ID, resolves to
                    ' NotApplicable.
                    _assignedTimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
                    If _assignedTimeZone Is Nothing Then
                        ApplicationSettings.TimeZones.Refresh(True)
                        _assignedTimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
                        If _assignedTimeZone Is Nothing Then _assignedTimeZone = TimeZone.NotApplicable
                    End If
                Else
                    _assignedTimeZone = TimeZone.NotApplicable
                End If
            End If
            Return _assignedTimeZone
        End Get
        Set(ByVal value As TimeZone)
            ' The value must be one of the time zones of the grandparent Site, otherwise
            ' ArgumentOutOfRangeException is thrown before anything changes.
            If Not CType(Parent.Parent, Site).TimeZones.Contains(value) Then Throw New ArgumentOutOfRangeException(Nothing, GetResource("NoTimeZonesInSite"))
            ' The previous value is read through the getter, which resolves it first if needed,
            ' and is recorded in history before the field is overwritten.
            _propertyHistory.Add("AssignedTimeZone", AssignedTimeZone, Me, False, "", True, Nothing)
            _assignedTimeZone = value
            If _assignedTimeZone Is Nothing Then
                _row("TimeZone_ID") = DAL.TimeZone.NATimeZoneID
            Else
                _row("TimeZone_ID") = AssignedTimeZone.ID
            End If
            ' TypeOf also matches subclasses of Reader. Clearing the time zone forces both reader
            ' modes back to CardOrKeypad.
            If Object.Equals(AssignedTimeZone, TimeZone.NotApplicable) AndAlso TypeOf Me Is Reader Then
                CType(Me, Reader).TimeZoneOffMode = Enums.TimeZoneMode.CardOrKeypad
                CType(Me, Reader).TimeZoneOnMode = Enums.TimeZoneMode.CardOrKeypad
            End If
            OnPropertyChanged(AssignedTimeZoneEventArgs)
        End Set
    End Property

    Public ReadOnly Property TimedUnlockUntil As Date
        Get
            ' Returning Nothing from a Date property gives Date.MinValue, not a null.
            If StatusRow Is Nothing OrElse StatusRow.RowState = DataRowState.Deleted Then Return Nothing
            ' The raw UTC value is cached for RefreshStatus, while the caller receives the value
            ' converted from UTC.
            _timedUnlock = If(IsDBNull(StatusRow("TimedUnlock")), Nothing, StatusRow("TimedUnlock"))
            If Not IsDBNull(StatusRow("TimedUnlock")) Then Return ConvertDateFromUTCDate(DirectCast(StatusRow("TimedUnlock"), Date))
            Return Nothing
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                ' Only these five names are validated here; all others go to the base indexer. If
                ' the named property does not exist on the type, Nothing is validated. Messages
                ' are joined one per line. An empty string means valid, and a swallowed
                ' ArgumentException also leaves it empty.
                Case "ArmedStatusLastUpdateBy", "ArmedStatusLastUpdate", "AssignedTimeZone", "ArmedStatusReason", "ArmedStatus"
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim context = New ValidationContext(Me, Nothing, Nothing)
                        context.MemberName = propertyName
                        Dim prop = Me.GetType().GetProperty(propertyName)
                        Validator.TryValidateProperty(If(prop Is Nothing, Nothing, prop.GetValue(Me, Nothing)), context, results)
                        If results.Count > 0 Then
                            Dim sb As New StringBuilder
                            For Each validationError As ValidationResult In results
                                sb.AppendLine(validationError.ErrorMessage)
                            Next
                            result = sb.ToString
                        End If
                    Catch ex As System.ArgumentException

                    End Try
                Case Else
                    result = MyBase.Item(propertyName)
            End Select
            Return result
        End Get
    End Property

    Protected Friend Sub New(row As DataRow, parent As Object)
        MyBase.new(row, parent)
        ArmedStatusValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ArmedStatus"}
        ArmedStatusReasonValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ArmedStatusReason"}
    End Sub

    ''' <summary>
    ''' Unlike the other constructor, this one stores the not-applicable TimeZone_ID for every type
    ''' except the intrusion types and Gateway. TypeOf also excludes their subclasses.
    ''' </summary>
    Protected Sub New(row As DataRow, parent As Object, number As Integer)
        MyBase.new(row, parent, number)
        ArmedStatusValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ArmedStatus"}
        ArmedStatusReasonValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ArmedStatusReason"}
        If Not TypeOf Me Is IntrusionPartition AndAlso
           Not TypeOf Me Is IntrusionZone AndAlso
           Not TypeOf Me Is IntrusionArea AndAlso
           Not TypeOf Me Is Gateway Then _row("TimeZone_ID") = DAL.TimeZone.NATimeZoneID
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' The events fire only when the row version is known and newer. For example, original 12
        ' with max 10 raises them; original 0 never does.
        If OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Toggles the status of this device
    ''' </summary>
    Public Sub ToggleArmedStatus()
        ' The match is on the exact type, so subclasses take Case Else.
        Select Case Me.GetType()
            Case GetType(IntrusionZone)
                ' Only zones on a DSC Maxsys panel toggle; zones on other panels do nothing. A
                ' bypassed zone is unbypassed, and any other status bypasses it.
                If TryCast(Me, IntrusionZone).Parent.PanelType = Enums.PanelType.DSCMaxsys Then

                    Select Case Status.ToString
                        Case Enums.IntrusionZoneStatus.ZoneBypass.ToString : TryCast(Me, IntrusionZone).Unbypass()
                        Case Else : TryCast(Me, IntrusionZone).Bypass()
                    End Select
                End If
            Case Else
                ' Comparison is by enum name because ArmedStatus returns a different enum type per
                ' device. Any value named "Armed" or "Disarmed" matches here whatever its enum
                ' type.
                Select Case ArmedStatus.ToString
                    Case Enums.ArmedStatus.Armed.ToString
                        Select Case Me.GetType()
                            Case GetType(Door), GetType(EPlexDoor)
                                CType(Me, IDoor).Unlock()
                            ' Input is shunted in both the Armed and the Disarmed branches, and
                            ' AuxiliaryOutput and IOCB likewise call the same method in both.
                            Case GetType(Input)
                                TryCast(Me, Input).Shunt()
                            Case GetType(AuxiliaryOutput)
                                TryCast(Me, AuxiliaryOutput).FlipRelay()
                            Case GetType(IOCB)
                                TryCast(Me, IOCB).Toggle()
                            Case GetType(Floor)
                                TryCast(Me, Floor).Unsecure()
                            Case GetType(IntrusionArea)
                                TryCast(Me, IntrusionArea).Disarm()
                        End Select
                    Case Enums.ArmedStatus.Disarmed.ToString
                        Select Case Me.GetType()
                            Case GetType(Door), GetType(EPlexDoor)
                                CType(Me, IDoor).Lock()
                            Case GetType(Input)
                                TryCast(Me, Input).Shunt()
                            Case GetType(AuxiliaryOutput)
                                TryCast(Me, AuxiliaryOutput).FlipRelay()
                            Case GetType(IOCB)
                                TryCast(Me, IOCB).Toggle()
                            Case GetType(Floor)
                                TryCast(Me, Floor).Secure()
                            Case GetType(IntrusionPartition)
                                ' Partitions numbered above 8 are left unchanged.
                                If TryCast(Me, IntrusionPartition).Number <= 8 Then
                                    TryCast(Me, IntrusionPartition).Arm(False)
                                End If
                            Case GetType(IntrusionArea)
                                TryCast(Me, IntrusionArea).Arm()
                        End Select
                    ' Only partitions use the SystemArmed name; it disarms them, again only up to
                    ' number 8.
                    Case Enums.IntrusionPartitionStatus.SystemArmed.ToString
                        Select Case Me.GetType()
                            Case GetType(IntrusionPartition)
                                If TryCast(Me, IntrusionPartition).Number <= 8 Then
                                    TryCast(Me, IntrusionPartition).Disarm()
                                End If
                        End Select
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Except for EPlexDoor, the controller's time-zone status is refreshed before the device
    ''' reverts. A Floor refreshes the first ECU of its Bank and skips the refresh when the bank has
    ''' none. Any other type does nothing.
    ''' </summary>
    Public Sub RevertToTimeZoneAssignedStatus()
        Select Case Me.GetType()
            Case GetType(Door)
                Parent.TimeZonesStatus.RefreshStatus()
                TryCast(Me, Door).RevertToTimeZoneAssigned()
            Case GetType(Input)
                Parent.TimeZonesStatus.RefreshStatus()
                TryCast(Me, Input).RevertToTimeZoneAssigned()
            Case GetType(AuxiliaryOutput)
                Parent.TimeZonesStatus.RefreshStatus()
                TryCast(Me, AuxiliaryOutput).RevertToTimeZoneAssigned()
            Case GetType(IOCB)
                Parent.TimeZonesStatus.RefreshStatus()
                TryCast(Me, IOCB).RevertToTimeZoneAssigned()
            Case GetType(Floor)
                If CType(Parent, Bank).ECUs.Count > 0 Then CType(Parent, Bank).ECUs(0).TimeZonesStatus.RefreshStatus()
                TryCast(Me, Floor).RevertToTimeZoneAssigned()
            Case GetType(Reader)
                Parent.TimeZonesStatus.RefreshStatus()
                TryCast(Me, Reader).RevertToTimeZoneAssigned()
            Case GetType(EPlexDoor)
                TryCast(Me, EPlexDoor).RevertToTimeZoneAssigned()
        End Select
    End Sub

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
    End Sub

    ''' <summary>
    ''' The base refresh runs first. Each value then raises its event only if it differs from the
    ''' value its getter last cached. For TimedUnlock, a row now DBNull counts as changed when the
    ''' cached time was set (for example, a cached 10:00 UTC). Otherwise the raw UTC values are
    ''' compared.
    ''' </summary>
    Public Overrides Sub RefreshStatus()
        MyBase.RefreshStatus()
        If StatusRow IsNot Nothing AndAlso StatusRow("ArmedStatus") <> _armedStatus Then OnPropertyChanged(ArmedStatusEventArgs)
        If StatusRow IsNot Nothing AndAlso StatusRow("ArmedStatusReason") <> _armedStatusReason Then OnPropertyChanged(ArmedStatusReasonEventArgs)
        If StatusRow IsNot Nothing AndAlso (If(IsDBNull(StatusRow("TimedUnlock")), _timedUnlock <> Nothing, StatusRow("TimedUnlock") <> _timedUnlock)) Then OnPropertyChanged(TimedUnlockUntilEventArgs)
    End Sub

    ''' <summary>
    ''' The cached time zone is dropped before notifying, so listeners that read AssignedTimeZone
    ''' get a fresh lookup.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        _assignedTimeZone = Nothing
        OnPropertyChanged(AssignedTimeZoneEventArgs)
    End Sub

End Class
