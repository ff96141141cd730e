' Represents one lock door backed by a DataRow. Editable settings pass through attribute
' validation, property history and change notification before reaching their row columns, while
' read-only properties expose versions and status values reported into the row and its status row.
' A new door gets default settings and a random unused ZAC, and its group access levels are
' created through the door group's parent. Saving, deleting, accepting and rejecting follow the
' base device lifecycle and cascade to the lazily created P3 range, the group access level rows
' and the property history. Command methods check the current thread principal's role, send a
' command through EPlexIntegration and usually save a SystemTransaction.
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports EVVETIA.Wireless.BLayer.WirelessTools
Imports System.Security.Principal

''' <summary>
''' Lock, Unlock, Pulse and TimedUnlock satisfy IDoor; the other command methods are public members
''' of this class only.
''' </summary>
Public Class EPlexDoor
    Inherits TogglableDevice
    Implements IDoor


#Region "Fields"
    Public Event ItemChanged(ByVal sender As Object)
    ''' <summary>
    ''' Raised only from MyGatewayChanged, with this door as the argument.
    ''' </summary>
    Public Event GatewayChanged(ByVal epd As EPlexDoor)
    ''' <summary>
    ''' When set, AcceptChanges commits it and RejectChanges rolls it back, and both then clear it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Set by the new-door constructor and by OnPropertyChanged for configuration changes;
    ''' AcceptChanges and RejectChanges clear it.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Rows returned when Delete removes this door's group access levels, kept so AcceptChanges can
    ''' commit those same rows later.
    ''' </summary>
    Private _egalRows As List(Of DataRow)
    Public Const MaxCredentialsPerLock As Integer = 2998
    Public Const MaxCredntialsPer7900Lock As Integer = 9998
    ''' <summary>
    ''' The ZAC column stores this as an integer, but comparisons against the ZAC property go
    ''' through FormatZAC because that property returns the spaced text form.
    ''' </summary>
    Private Const Default7900ZAC As Integer = 10801080
    ''' <summary>
    ''' Created on first read of P3Range and only reached through that property, except in Delete,
    ''' AcceptChanges and RejectChanges, which skip it while it is still Nothing.
    ''' </summary>
    Private _p3Range As GroupRange
    ''' <summary>
    ''' These three caches hold the raw values last read by the status getters; RefreshStatus
    ''' compares the status row against them to decide which change events to raise.
    ''' </summary>
    Private _lockDownStatus As Integer
    Private _batteryStatus As Integer
    Private _signalStrength As Integer
#End Region

#Region "Properties"
#Region "Item Properties"
    ''' <summary>
    ''' The getter returns 0 when the row is deleted or the column is null. The setter validates
    ''' first, then records history, writes the row and raises the change, so a rejected value
    ''' leaves row and history untouched.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredLockModel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(EPlexLocks), ErrorMessageResourceName:="RequiredLockModel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property LockModel() As EPlexLocks
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("LockModel")), _row("LockModel"), 0)
        End Get
        Set(ByVal value As EPlexLocks)
            ' ValidateProperty throws ValidationException when the Required or EnumDataType rule
            ' fails, before anything else runs.
            Validator.ValidateProperty(value, LockModelValidationContext)
            ' The getter runs before the write below, so the history entry receives the previous
            ' value.
            _propertyHistory.Add("LockModel", LockModel, Me)
            _row("LockModel") = value
            OnPropertyChanged(LockModelEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' One context per instance, built once with MemberName set so Validator picks up the
    ''' attributes declared on LockModel.
    ''' </summary>
    Private LockModelValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LockModel"}
    ''' <summary>
    ''' Shared and reused for every raise instead of allocating new event args each time.
    ''' </summary>
    Protected Shared ReadOnly LockModelEventArgs As New System.ComponentModel.PropertyChangedEventArgs("LockModel")

    <Required(ErrorMessageResourceName:="RequiredWireless", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IsWireless() As Boolean
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("IsWireless")), _row("IsWireless"), False)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, IsWirelessValidationContext)
            _propertyHistory.Add("IsWireless", IsWireless, Me)
            _row("IsWireless") = value

            ' Only when the door is switched to not wireless while still holding the 7900 default
            ' does a fresh random ZAC replace it. The column is written first, and GenerateZAC
            ' then raises its own ZAC change before IsWireless raises its change.
            If Not value AndAlso ZAC = FormatZAC(Default7900ZAC) Then
                GenerateZAC()
            End If

            OnPropertyChanged(IsWirelessEventArgs)
        End Set
    End Property
    Private IsWirelessValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsWireless"}
    Protected Shared ReadOnly IsWirelessEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsWireless")

    ''' <summary>
    ''' Values outside 2 to 20 fail; for example, setting 25 throws ValidationException and leaves
    ''' the row unchanged.
    ''' </summary>
    <Range(2, 20, ErrorMessageResourceName:="RequiredUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Required(ErrorMessageResourceName:="RequiredUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property UnlockTime() As Integer
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("UnlockTime")), _row("UnlockTime"), 0)
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, UnlockTimeValidationContext)
            _propertyHistory.Add("UnlockTime", UnlockTime, Me)
            _row("UnlockTime") = value
            OnPropertyChanged(UnlockTimeEventArgs)
        End Set
    End Property
    Private UnlockTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UnlockTime"}
    Protected Shared ReadOnly UnlockTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("UnlockTime")

    ''' <summary>
    ''' The lower bound is 10 and the upper bound is UShort.MaxValue, 65535; the new-door default of
    ''' 10 sits exactly on the minimum.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredEPlexDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(10, UShort.MaxValue, ErrorMessageResourceName:="RequiredEPlexDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property DoorHeldOpenTime() As Integer
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("DoorHeldOpenTime")), _row("DoorHeldOpenTime"), 0)
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, DoorHeldOpenTimeValidationContext)
            _propertyHistory.Add("DoorHeldOpenTime", DoorHeldOpenTime, Me)
            _row("DoorHeldOpenTime") = value
            OnPropertyChanged(DoorHeldOpenTimeEventArgs)
        End Set
    End Property
    Private DoorHeldOpenTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DoorHeldOpenTime"}
    Protected Shared ReadOnly DoorHeldOpenTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("DoorHeldOpenTime")

    ''' <summary>
    ''' Accepts 0 to 3; the new-door default is 1.
    ''' </summary>
    <Range(0, 3, ErrorMessageResourceName:="RequiredBuzzerVolume", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Required(ErrorMessageResourceName:="RequiredBuzzerVolume", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property BuzzerVolume() As Integer
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("BuzzerVolume")), _row("BuzzerVolume"), 0)
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, BuzzerVolumeValidationContext)
            _propertyHistory.Add("BuzzerVolume", BuzzerVolume, Me)
            _row("BuzzerVolume") = value
            OnPropertyChanged(BuzzerVolumeEventArgs)
        End Set
    End Property
    Private BuzzerVolumeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BuzzerVolume"}
    Protected Shared ReadOnly BuzzerVolumeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("BuzzerVolume")

    ''' <summary>
    ''' Accepts 3 to 9; the new-door default is 4.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredTamperCount", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(3, 9, ErrorMessageResourceName:="RequiredTamperCount", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TamperCount() As Integer
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("TamperCount")), _row("TamperCount"), 0)
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, TamperCountValidationContext)
            _propertyHistory.Add("TamperCount", TamperCount, Me)
            _row("TamperCount") = value
            OnPropertyChanged(TamperCountEventArgs)
        End Set
    End Property
    Private TamperCountValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TamperCount"}
    Protected Shared ReadOnly TamperCountEventArgs As New System.ComponentModel.PropertyChangedEventArgs("TamperCount")

    ''' <summary>
    ''' Accepts 0 to 90; the new-door default is 30.
    ''' </summary>
    <Range(0, 90, ErrorMessageResourceName:="RequiredShuntTimer", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Required(ErrorMessageResourceName:="RequiredShuntTimer", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property ShuntTimer() As Integer
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("ShuntTimer")), _row("ShuntTimer"), 0)
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, ShuntTimerValidationContext)
            _propertyHistory.Add("ShuntTimer", ShuntTimer, Me)
            _row("ShuntTimer") = value
            OnPropertyChanged(ShuntTimerEventArgs)
        End Set
    End Property
    Private ShuntTimerValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ShuntTimer"}
    Protected Shared ReadOnly ShuntTimerEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ShuntTimer")

    ''' <summary>
    ''' Accepts 0 to 24; the new-door default is 4.
    ''' </summary>
    <Range(0, 24, ErrorMessageResourceName:="RequiredManualPassageDuration", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Required(ErrorMessageResourceName:="RequiredManualPassageDuration", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property ManualPassageDuration() As Integer
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("ManualPassageDuration")), _row("ManualPassageDuration"), 0)
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, ManualPassageDurationValidationContext)
            _propertyHistory.Add("ManualPassageDuration", ManualPassageDuration, Me)
            _row("ManualPassageDuration") = value
            OnPropertyChanged(ManualPassageDurationEventArgs)
        End Set
    End Property
    Private ManualPassageDurationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ManualPassageDuration"}
    Protected Shared ReadOnly ManualPassageDurationEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ManualPassageDuration")

    ''' <summary>
    ''' EnumDataType rejects integers that are not defined FunctionType members; a null or deleted
    ''' row reads as 0.
    ''' </summary>
    <EnumDataType(GetType(FunctionType), ErrorMessageResourceName:="RequiredFunctionType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Required(ErrorMessageResourceName:="RequiredFunctionType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property FunctionType() As FunctionType
        Get
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("FunctionType")), _row("FunctionType"), 0)
        End Get
        Set(ByVal value As FunctionType)
            Validator.ValidateProperty(value, FunctionTypeValidationContext)
            _propertyHistory.Add("FunctionType", FunctionType, Me)
            _row("FunctionType") = value
            OnPropertyChanged(FunctionTypeEventArgs)
        End Set
    End Property
    Private FunctionTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FunctionType"}
    Protected Shared ReadOnly FunctionTypeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("FunctionType")

    Public ReadOnly Property ZAC As String
        Get
            ' The stored integer is padded to eight digits and split into pairs, for example
            ' 1234567 reads as "01 23 45 67".
            Return FormatZAC(CInt(_row("ZAC")))
        End Get
    End Property
    Protected Shared ReadOnly ZACEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ZAC")


    Public ReadOnly Property AVRBootVersion As String
        Get
            ' Each version property reads an empty string when the column is null. None has a
            ' setter, so its change is raised only by RaisePropertyChangedEvents.
            Return If(IsDBNull(_row("AVRBootVersion")), String.Empty, _row("AVRBootVersion"))
        End Get
    End Property
    Protected Shared ReadOnly AVRBootVersionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AVRBootVersion")

    Public ReadOnly Property AVRVersion As String
        Get
            Return If(IsDBNull(_row("AVRVersion")), String.Empty, _row("AVRVersion"))
        End Get
    End Property
    Protected Shared ReadOnly AVRVersionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AVRVersion")

    Public ReadOnly Property EmberVersion As String
        Get
            Return If(IsDBNull(_row("EmberVersion")), String.Empty, _row("EmberVersion"))
        End Get
    End Property
    Protected Shared ReadOnly EmberVersionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("EmberVersion")

    Public ReadOnly Property FirmwareVersion As String
        Get
            Return If(IsDBNull(_row("FirmwareVersion")), String.Empty, _row("FirmwareVersion"))
        End Get
    End Property
    Protected Shared ReadOnly FirmwareVersionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("FirmwareVersion")

    Public ReadOnly Property BootVersion As String
        Get
            Return If(IsDBNull(_row("BootVersion")), String.Empty, _row("BootVersion"))
        End Get
    End Property
    Protected Shared ReadOnly BootVersionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("BootVersion")

    ''' <summary>
    ''' Hides the base Parent with a typed view; DirectCast throws InvalidCastException if the base
    ''' parent is not a DoorGroup.
    ''' </summary>
    Public ReadOnly Shadows Property Parent As DoorGroup
        Get
            Return DirectCast(MyBase.Parent, DoorGroup)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property


    ''' <summary>
    ''' Returns the error text for one property, or an empty string when it is valid, so bindings
    ''' can show messages per field.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim isError As String = String.Empty

            'Do Not change the text of any of this properties belonging to the interface
            ' INotifyDataErrorInfo
            'No change their functionalities as well, only add one if needed
            Select Case propertyName
                ' Only these configuration names are validated here; every other name, including
                ' Present3Mode, falls through to the base indexer.
                Case "LockModel", "UnlockTime", "DoorHeldOpenTime", "BuzzerVolume", "TamperCount", "ShuntTimer", "ManualPassageDuration", "FunctionType"
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim propertyValidationContext As New ValidationContext(Me, Nothing, Nothing) 'setup the validation context
                        propertyValidationContext.MemberName = propertyName
                        ' CallByName reads the named property late-bound, and TryValidateProperty
                        ' collects failures into results instead of throwing.
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), propertyValidationContext, results)
                        'check if there is an error
                        If results.Count > 0 Then
                            'construct the error message (with each error on a separate line)
                            Dim errMsgBuilder As New System.Text.StringBuilder
                            For Each vr As ValidationResult In results
                                ' Each message ends with a line break, so two failures give two
                                ' lines with a trailing newline after the last.
                                errMsgBuilder.AppendLine(vr.ErrorMessage)
                            Next
                            isError = errMsgBuilder.ToString()
                        End If

                    Catch ex As ArgumentException
                        'ignore for now
                    End Try
                Case Else
                    isError = MyBase.Item(propertyName)
            End Select


            Return isError
        End Get
    End Property

    Public ReadOnly Property Gateway As Gateway
        Get
            ' Looks the gateway up by ID in ApplicationSettings.Gateways; First throws
            ' InvalidOperationException if no gateway there matches. Object.Equals compares the
            ' boxed values, so the ID types must match for a hit.
            Return If(Not IsDBNull(_row("Gateway_ID")), ApplicationSettings.Gateways.First(Function(x) Object.Equals(x.ID, _row("Gateway_ID"))), Nothing)
        End Get
    End Property
    Protected Shared ReadOnly GatewayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Gateway")

    Public ReadOnly Property HasGateway As Boolean
        Get
            ' Checks only that the column is not null; it does not look the gateway up.
            Return Not IsDBNull(_row("Gateway_ID"))
        End Get
    End Property

    Friend ReadOnly Property DeviceID As Integer
        Get
            ' Nothing converts to 0 for an Integer, so a null column reads as 0.
            Return If(IsDBNull(_row("Device_ID")), Nothing, CInt(_row("Device_ID")))
        End Get
    End Property

    Friend ReadOnly Property DHSPDevID As Integer
        Get
            Return If(IsDBNull(_row("DHSPDevID")), Nothing, CInt(_row("DHSPDevID")))
        End Get
    End Property

    Public ReadOnly Property MACAddress As String
        Get
            ' An empty string is returned when the row is deleted or the column is null.
            Return If(_row.RowState = DataRowState.Deleted OrElse _row("MACAddress") Is DBNull.Value, String.Empty, _row("MACAddress"))
        End Get
    End Property
    Protected Shared ReadOnly MACAddressEventArgs As New System.ComponentModel.PropertyChangedEventArgs("MACAddress")


    <Required(ErrorMessageResourceName:="RequiredPresent3Mode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(EPlexPresent3Modes), ErrorMessageResourceName:="RequiredPresent3Mode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Present3Mode As EPlexPresent3Modes
        Get
            ' Unlike the other getters, a detached row also reads as NotUsed, as do a deleted row
            ' and a null column.
            Return If(_row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached AndAlso Not IsDBNull(_row("P3Capability")), _row("P3Capability"), EPlexPresent3Modes.NotUsed)
        End Get
        Set(ByVal value As EPlexPresent3Modes)
            Validator.ValidateProperty(value, Present3ModeValidationContext)
            ' Switching to NotUsed makes the range optional, empties it and raises its change
            ' events. Any other mode makes the range required so Validate checks it. Reading
            ' P3Range here may create the range.
            If value = EPlexPresent3Modes.NotUsed Then
                Me.P3Range.IsRequired = False
                Me.P3Range.Clear()
                Me.P3Range.RaisePropertyChangedEvents()
            Else
                Me.P3Range.IsRequired = True
            End If
            _row("P3Capability") = value
            OnPropertyChanged(Present3ModeEventArgs)
        End Set
    End Property
    Private Present3ModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Present3Mode"}
    Protected Shared ReadOnly Present3ModeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Present3Mode")

    Public ReadOnly Property P3Range As GroupRange
        Get
            ' A deleted row yields Nothing, so callers that dereference P3Range need the row not
            ' to be deleted.
            If _row.RowState <> DataRowState.Deleted Then
                If _p3Range Is Nothing Then 'Lazy initialization
                    _p3Range = New GroupRange(Me)

                    ' A newly created range copies the required flag from the current mode,
                    ' matching what the Present3Mode setter would have set.
                    If Me.Present3Mode <> EPlexPresent3Modes.NotUsed Then
                        _p3Range.IsRequired = True
                    End If
                    ' Changes inside the range, other than LastRefreshed, are re-raised as a
                    ' P3Range change on this door.
                    AddHandler _p3Range.PropertyChanged, AddressOf P3GroupRangePropertyWasChanged
                End If
                Return _p3Range
            End If
            Return Nothing
        End Get
    End Property
    Protected Shared ReadOnly P3RangeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("P3Range")

    Public ReadOnly Property LockDownStatus As LockdownStatus
        Get
            ' Reports Unknown when this row or the status row is deleted or the status row is
            ' missing. Otherwise the raw value is cached before it is converted, so RefreshStatus
            ' can compare against it later.
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _lockDownStatus = StatusRow("LockDownStatus")
                Return CType(StatusRow("LockDownStatus"), LockdownStatus)
            Else
                Return Enums.LockdownStatus.Unknown
            End If
        End Get
    End Property
    Protected Shared ReadOnly LockDownStatusEventArgs As New System.ComponentModel.PropertyChangedEventArgs("LockDownStatus") 'cached property change event args

    ''' <summary>
    ''' The lock's battery as its status row last reported it.
    ''' </summary>
    Public ReadOnly Property BatteryStatus As Enums.BatteryStatus
        Get
            ' Also falls back to Unknown when the column is null, and the cache is left unchanged
            ' in that case.
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(StatusRow("BatteryStatus")) Then
                _batteryStatus = CInt(StatusRow("BatteryStatus"))
                Return CType(_batteryStatus, Enums.BatteryStatus)
            End If
            Return Enums.BatteryStatus.Unknown
        End Get
    End Property
    Protected Shared ReadOnly BatteryStatusEventArgs As New System.ComponentModel.PropertyChangedEventArgs("BatteryStatus")

    ''' <summary>
    ''' The lock's radio signal as its status row last reported it.
    ''' </summary>
    Public ReadOnly Property SignalStrength As Enums.SignalStrength
        Get
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(StatusRow("SignalStrength")) Then
                _signalStrength = CInt(StatusRow("SignalStrength"))
                Return CType(_signalStrength, Enums.SignalStrength)
            End If
            Return Enums.SignalStrength.Unknown
        End Get
    End Property
    Protected Shared ReadOnly SignalStrengthEventArgs As New System.ComponentModel.PropertyChangedEventArgs("SignalStrength")

    ''' <summary>
    ''' The status tile's pictures of the armed state, the signal and the battery.
    ''' </summary>
    Public ReadOnly Property ArmedStatusImageSource As System.Windows.Media.ImageSource
        Get
            ' Armed gives the armed picture; every other value, including unknown, gives the
            ' disarmed picture.
            If Equals(ArmedStatus, Enums.ArmedStatus.Armed) Then Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.DoorArmed, "DoorArmedImage")
            Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.DoorDisarmed, "DoorDisarmedImage")
        End Get
    End Property
    Protected Shared ReadOnly ArmedStatusImageSourceEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ArmedStatusImageSource")

    Public ReadOnly Property SignalStrengthImageSource As System.Windows.Media.ImageSource
        Get
            ' Weak and NoSignal share the weak picture; Unknown and any unlisted value return
            ' Nothing, so the tile shows no signal image.
            Select Case SignalStrength
                Case Enums.SignalStrength.Excellent : Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.SignalExcellent, "SignalExcellentImage")
                Case Enums.SignalStrength.VeryGood : Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.SignalVeryGood, "SignalVeryGoodImage")
                Case Enums.SignalStrength.Good : Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.SignalGood, "SignalGoodImage")
                Case Enums.SignalStrength.Fair : Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.SignalFair, "SignalFairImage")
                Case Enums.SignalStrength.Weak, Enums.SignalStrength.NoSignal : Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.SignalWeak, "SignalWeakImage")
            End Select
            Return Nothing
        End Get
    End Property
    Protected Shared ReadOnly SignalStrengthImageSourceEventArgs As New System.ComponentModel.PropertyChangedEventArgs("SignalStrengthImageSource")

    Public ReadOnly Property BatteryStatusImageSource As System.Windows.Media.ImageSource
        Get
            ' Unknown and any other unlisted value return Nothing.
            Select Case BatteryStatus
                Case Enums.BatteryStatus.Normal : Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.BatteryNormal, "BatteryNormalImage")
                Case Enums.BatteryStatus.Low : Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.BatteryLow, "BatteryLowImage")
                Case Enums.BatteryStatus.Dead : Return DeviceStatusImage.ImageSourceOf(DeviceStatusImages.BatteryDead, "BatteryDeadImage")
            End Select
            Return Nothing
        End Get
    End Property
    Protected Shared ReadOnly BatteryStatusImageSourceEventArgs As New System.ComponentModel.PropertyChangedEventArgs("BatteryStatusImageSource")

    ''' <summary>
    ''' Whether the signed-in user holds a role that Lock or Unlock asks for.
    ''' </summary>
    Public ReadOnly Property CanToggle As Boolean
        Get
            ' True with either role, so a true result does not mean both Lock, which needs CanArm,
            ' and Unlock, which needs CanDisarm, will succeed.
            Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            Return principal IsNot Nothing AndAlso (principal.IsInRole("CanArm") OrElse principal.IsInRole("CanDisarm"))
        End Get
    End Property

    ''' <summary>
    ''' Whether the signed-in user holds the role Pulse asks for.
    ''' </summary>
    Public ReadOnly Property CanPulse As Boolean
        Get
            Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            Return principal IsNot Nothing AndAlso principal.IsInRole("CanPulse")
        End Get
    End Property

    Public Overrides Sub RefreshStatus()
        ' The base refresh runs first, then each status value is compared with the cache its
        ' getter last filled.
        MyBase.RefreshStatus()
        ' LockDownStatus change is raised only when the status row differs from the value last
        ' read through the getter; the battery and the signal likewise.
        If StatusRow("LockDownStatus") <> _lockDownStatus Then
            OnPropertyChanged(LockDownStatusEventArgs)
        End If
        If Not IsDBNull(StatusRow("BatteryStatus")) AndAlso CInt(StatusRow("BatteryStatus")) <> _batteryStatus Then
            ' The image property depends on the status value, so both changes are raised together.
            OnPropertyChanged(BatteryStatusEventArgs)
            OnPropertyChanged(BatteryStatusImageSourceEventArgs)
        End If
        If Not IsDBNull(StatusRow("SignalStrength")) AndAlso CInt(StatusRow("SignalStrength")) <> _signalStrength Then
            OnPropertyChanged(SignalStrengthEventArgs)
            OnPropertyChanged(SignalStrengthImageSourceEventArgs)
        End If
    End Sub

#End Region

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Wraps an existing row without changing it, so WasModified starts False.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As DoorGroup)
        MyBase.New(row, parent)
    End Sub

    Protected Friend Sub New(ByVal parent As DoorGroup, ByVal type As EPlexLocks)
        ' Builds a fresh row for a new door. The columns are written directly instead of through
        ' the setters, so no validation, history entries or change events occur for them.
        MyBase.New(DAL.EPlexDoor.Create(), parent, 0)

        'Create a new row
        _row("Name") = String.Format("{0} # {1}", Utils.GetResource("EPlexDoor"), parent.AssignedDoors.Count + 1)
        _row("DoorGroup_ID") = parent.ID
        _row("LockModel") = type
        _row("IsWireless") = True
        ' Each default lies inside its property's validation range, so the door passes validation
        ' without any edits.
        _row("UnlockTime") = 5
        _row("DoorHeldOpenTime") = 10
        _row("BuzzerVolume") = 1
        _row("TamperCount") = 4
        _row("ShuntTimer") = 30
        _row("ManualPassageDuration") = 4
        _row("FunctionType") = FunctionType.EntryLock
        _row("P3Capability") = EPlexPresent3Modes.NotUsed
        ' The ZAC is generated only after the row columns are filled, because GenerateZAC passes
        ' this door to the availability check.
        GenerateZAC()


        ' Creates the group access levels for this door through the door group's parent, so the
        ' door must already carry its group ID.
        parent.Parent.EPlexGroupAccessLevels.CreateGroupAccessLevels(Me)

        ' Set explicitly because the direct row writes above raised no configuration changes.
        _wasModified = True
    End Sub
#End Region

#Region "functions"
    Protected Overrides Sub PreSave()
        ' Marks an Unchanged row as Modified before the base PreSave and DAL.EPlexDoor.Add run, so
        ' the row does not reach them as Unchanged.
        If _row.RowState = DataRowState.Unchanged Then
            _row.SetModified()
        End If
        MyBase.PreSave()
        DAL.EPlexDoor.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        ' The removed access level rows are kept so AcceptChanges can commit exactly those rows;
        ' the P3 range is deleted only if it was ever created.
        _egalRows = Parent.Parent.DeleteEPlexGroupAccessLevels(Me)
        If _p3Range IsNot Nothing Then
            _p3Range.Delete()
        End If
        DAL.EPlexDoor.Delete(_row)
        MyBase.Delete()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' Raises every change event when the original row version is newer than the given maximum,
        ' prompting bindings to re-read all properties.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Friend Overrides Sub AcceptChanges()
        ' The base accept runs first; a detached row is skipped because
        ' DAL.EPlexDoor.AcceptChanges needs a row that is still attached to its table.
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then
            DAL.EPlexDoor.AcceptChanges(_row)
        End If
        If _p3Range IsNot Nothing Then
            _p3Range.AcceptChanges()
        End If
        ' Set only by Delete, so access level rows are committed only after this door was deleted.
        If _egalRows IsNot Nothing Then
            Parent.Parent.AcceptChangesEPlexGroupAccessLevels(_egalRows)
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        ' Cleared last, after everything the door owns has been committed.
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        ' Restores the row values first, so Present3Mode below reads the restored mode.
        MyBase.RejectChanges()
        If _p3Range IsNot Nothing Then
            _p3Range.RejectChanges()
        End If
        ' Recomputes the required flag from the restored mode. Reading P3Range here may create the
        ' range if it did not yet exist.
        If Present3Mode = EPlexPresent3Modes.NotUsed Then
            Me.P3Range.IsRequired = False
        Else
            Me.P3Range.IsRequired = True
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        ' Undoes access level changes for this door through the door group's parent.
        Parent.Parent.RejectChangesEPlexGroupAccessLevels(Me)
        ' Listeners re-read the restored values. These events would normally mark the door
        ' modified again, which is why the flag is cleared only after them.
        RaisePropertyChangedEvents()
        _wasModified = False
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Lists every property this class adds, so a new property needs its event args added here
        ' for refreshes and rejects to reach bindings.
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(LockModelEventArgs)
        OnPropertyChanged(IsWirelessEventArgs)
        OnPropertyChanged(UnlockTimeEventArgs)
        OnPropertyChanged(DoorHeldOpenTimeEventArgs)
        OnPropertyChanged(BuzzerVolumeEventArgs)
        OnPropertyChanged(TamperCountEventArgs)
        OnPropertyChanged(ShuntTimerEventArgs)
        OnPropertyChanged(ManualPassageDurationEventArgs)
        OnPropertyChanged(FunctionTypeEventArgs)
        OnPropertyChanged(AVRBootVersionEventArgs)
        OnPropertyChanged(AVRVersionEventArgs)
        OnPropertyChanged(EmberVersionEventArgs)
        OnPropertyChanged(FirmwareVersionEventArgs)
        OnPropertyChanged(BootVersionEventArgs)
        OnPropertyChanged(ZACEventArgs)
        OnPropertyChanged(MACAddressEventArgs)
        OnPropertyChanged(GatewayEventArgs)
        OnPropertyChanged(Present3ModeEventArgs)
        OnPropertyChanged(P3RangeEventArgs)
    End Sub

    Public Sub GenerateZAC()
        'Generate a new ZAC
        Dim available As Boolean = False
        Dim newZAC As Integer
        ' Four bytes hold one UInt32 drawn from the cryptographic generator.
        Dim randomBytes(3) As Byte
        Using rand As New System.Security.Cryptography.RNGCryptoServiceProvider()
            While Not available
                rand.GetBytes(randomBytes)
                ' The remainder ranges from 0 to 99999997, so adding one gives 1 to 99999998,
                ' which always fits the eight-digit format. For example, a draw of 100000000 gives
                ' remainder 2, stored as 3 and shown as "00 00 00 03".
                newZAC = CInt(BitConverter.ToUInt32(randomBytes, 0) Mod 99999998UI) + 1
                ' Draws repeat until the data layer reports the number free for this door; there
                ' is no retry limit.
                available = DAL.EPlexDoor.ZACAvailable(newZAC, Me)
            End While
        End Using
        ' Written straight to the row without history; the ZAC change marks the door modified
        ' unless it is refreshing.
        _row("ZAC") = newZAC
        OnPropertyChanged(ZACEventArgs)
    End Sub

    Public Sub Set7900DefaultZAC()
        ' Only the 7900 model may take the default ZAC; every other model throws
        ' InvalidOperationException.
        If LockModel <> EPlexLocks.EPlex7900 Then
            Throw New InvalidOperationException("Default ZAC can only be set for the 7900")
        End If

        'Check if it's alreayd the default value
        If _row("ZAC") = Default7900ZAC Then
            Exit Sub
        End If

        'Make sure that the default value isn't in use by another 7900 lock
        'first make sure it's available
        If Not DAL.EPlexDoor.ZACAvailable(Default7900ZAC, Me) Then
            Throw New ValidationException(Utils.GetResource("ZACInUse"))
        End If
        ' Searches every door group of the parent for another wireless door with no gateway that
        ' already shows the default ZAC; a match throws ValidationException.
        If (From dg In Parent.Parent.DoorGroups
                        From lk In dg.AssignedDoors
                        Where lk.IsWireless AndAlso
                              lk.Gateway Is Nothing AndAlso
                              Not Object.Equals(lk.ID, Me.ID) AndAlso
                              lk.ZAC = FormatZAC(Default7900ZAC)
                        Select dg, lk).FirstOrDefault() IsNot Nothing Then
            Throw New ValidationException(Utils.GetResource("ZACInUse"))
        End If
        ' Both checks passed, so the default is written and announced.
        _row("ZAC") = Default7900ZAC
        OnPropertyChanged(ZACEventArgs)
    End Sub


    Public Sub MyGatewayChanged()
        ' Notifies GatewayChanged subscribers; this door does not read or change its gateway here.
        RaiseEvent GatewayChanged(Me)
    End Sub

    Public Sub Lock() Implements IDoor.Lock
        'Make sure that the currentPrincipal can arm
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' The role is checked before anything is sent, so a missing CanArm role throws
        ' SecurityException and no command or transaction results.
        If KScurrentPrincipal Is Nothing OrElse Not KScurrentPrincipal.IsInRole("CanArm") Then
            Throw New Security.SecurityException(Utils.GetResource("CanArm"))
        End If
        ' The transaction is saved after the send call returns, so an exception from sending
        ' leaves no record.
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_NO_KEY_LOCK_DOWN, Me)
        ' The record names this door as its subject and is created under the door group's parent.
        Dim st As New SystemTransaction(SystemTransactionType.LockDown, "Lock Attempted", New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    Public Sub Unlock() Implements IDoor.Unlock
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If KScurrentPrincipal Is Nothing OrElse Not KScurrentPrincipal.IsInRole("CanDisarm") Then
            Throw New Security.SecurityException(Utils.GetResource("CanDisarm"))
        End If
        ' Requires CanDisarm and records an UnlockDown transaction.
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_NO_KEY_UNLOCK, Me)
        Dim st As New SystemTransaction(SystemTransactionType.UnlockDown, "Unlock Attempted", New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    Public Sub Pulse() Implements IDoor.Pulse
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If KScurrentPrincipal Is Nothing OrElse Not KScurrentPrincipal.IsInRole("CanPulse") Then
            Throw New Security.SecurityException(Utils.GetResource("CanPulse"))
        End If
        ' Pulse sends the relock command with default arguments and records a Pulse transaction.
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_NO_KEY_RELOCK_DOWN, Me)
        Dim st As New SystemTransaction(SystemTransactionType.Pulse, "Pulse Attempted", New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    ''' <summary>
    ''' CUShort on minutes throws OverflowException for values below 0 or above 65535 before any
    ''' command is sent; the call also passes 10 and False.
    ''' </summary>
    Public Sub TimedUnlock(minutes As Integer) Implements IDoor.TimedUnlock
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If KScurrentPrincipal Is Nothing OrElse Not KScurrentPrincipal.IsInRole("CanTimed") Then
            Throw New Security.SecurityException(Utils.GetResource("CanTimed"))
        End If
        'reloc down is always unlock
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_NO_KEY_RELOCK_DOWN, Me, CUShort(minutes), 10, False)
        ' Recorded as UnlockDown, the same type as Unlock, but with its own text.
        Dim st As New SystemTransaction(SystemTransactionType.UnlockDown, "Timed Unlock Attempted", New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    Public Sub RefreshDoorStatus()
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Needs the View-DoorStatus role; only requests status, so no transaction is saved.
        If KScurrentPrincipal Is Nothing OrElse Not KScurrentPrincipal.IsInRole("View-DoorStatus") Then
            Throw New Security.SecurityException()
        End If
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_GET_LOCK_DOOR_STATUS, Me)
    End Sub

    Public Sub Page()
        ' No role check here; the page request is still saved as a PageDevice transaction.
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_PAGE, Me)
        Dim st As New SystemTransaction(SystemTransactionType.PageDevice, "Page", New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    Public Sub Sync(Optional FullProgramming As Boolean = False)
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Either Master or Administrator is enough; FullProgramming is passed through to the send
        ' call.
        If KScurrentPrincipal Is Nothing OrElse (Not KScurrentPrincipal.IsInRole("Master") AndAlso Not KScurrentPrincipal.IsInRole("Administrator")) Then
            Throw New Security.SecurityException()
        End If
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_FULLPROGRAMMING, Me, CUShort(1), 10, FullProgramming)
        ' The transaction text comes from the FullUpload enum resource, whatever FullProgramming
        ' is.
        Dim st As New SystemTransaction(SystemTransactionType.PageDevice, Utils.GetEnumResource(UploadType.FullUpload), New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    Public Sub SyncClock()
        ' No role check here; it is recorded as a PageDevice transaction.
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_CLOCKSYNC, Me)
        Dim st As New SystemTransaction(SystemTransactionType.PageDevice, "Sync Clock", New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    Public Sub PutOutOfService()
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If KScurrentPrincipal Is Nothing OrElse (Not KScurrentPrincipal.IsInRole("Master") AndAlso Not KScurrentPrincipal.IsInRole("Administrator")) Then
            Throw New Security.SecurityException()
        End If
        ' Same Master or Administrator rule as Sync.
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_OUT_OF_SERVICE, Me)
        Dim st As New SystemTransaction(SystemTransactionType.PageDevice, "Put Out Of Service", New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    Public Sub Audit(Optional NumberOfAudits As Integer = 10)
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If KScurrentPrincipal Is Nothing OrElse (Not KScurrentPrincipal.IsInRole("Master") AndAlso Not KScurrentPrincipal.IsInRole("Administrator")) Then
            Throw New Security.SecurityException()
        End If
        ' NumberOfAudits, 10 by default, goes to the send call along with a count of 1.
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_ICON_POLL, Me, CUShort(1), NumberOfAudits, False)
        Dim st As New SystemTransaction(SystemTransactionType.PageDevice, "?Audit?", New Generic.List(Of Object) From {Me}, Parent.Parent)
        st.Save()
    End Sub

    Public Sub Identify()
        ' Sends only; no role check and no transaction.
        EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_IDENTIFY, Me)
    End Sub

    ''' <summary>
    ''' The role is checked on the current thread principal, while the emergency command is sent
    ''' with the principal argument.
    ''' </summary>
    Public Shared Sub ChangeLockDownState(ByVal principal As IPrincipal, ByVal doors As EPlexDoor(), ByVal state As LockdownStatus)
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If KScurrentPrincipal Is Nothing OrElse Not KScurrentPrincipal.IsInRole("CanLockdown") Then
            Throw New Security.SecurityException()
        End If

        ' Only LockedDown and NotLockedDown map to emergency commands; any other value, such as
        ' Unknown, throws InvalidEnumArgumentException after the role check.
        Select Case state
            Case Enums.LockdownStatus.LockedDown
                EPlexIntegration.SendEmergencyCommand(principal, eWirelessCommandType.eWirelessCommandTypeEmergency_LockDown, doors)
            Case Enums.LockdownStatus.NotLockedDown
                EPlexIntegration.SendEmergencyCommand(principal, eWirelessCommandType.eWirelessCommandType_CancelLockDown, doors)
            Case Else
                'We only support door in this method
                Throw New System.ComponentModel.InvalidEnumArgumentException("state", state, GetType(LockdownStatus))
        End Select
    End Sub

    Public Sub RevertToTimeZoneAssigned()
        ' With no database connection the method returns quietly before the role check, so nothing
        ' is sent or recorded.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            Exit Sub
        End If
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If KScurrentPrincipal Is Nothing OrElse Not KScurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            Throw New Security.SecurityException(Utils.GetResource("RevertToSchedule"))
        End If
        ' A holiday counts only if it is flagged for inclusion here and falls on today's date;
        ' such a day always locks the door.
        Dim sh As SiteHoliday = (From occ As SiteHoliday In Parent.Parent.Holidays
                                    Where occ.IncludeInEPlex AndAlso occ.Holiday.CalculatedDate = Now.Date).FirstOrDefault()

        If sh IsNot Nothing Then
            EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_NO_KEY_LOCK_DOWN, Me)
            Dim st1 As New SystemTransaction(SystemTransactionType.LockDown, "Revert To Assigned Schedule Attempted", New Generic.List(Of Object) From {Me}, Parent.Parent)
            st1.Save()
        Else
            Dim shouldBeUnlocked As Boolean = False
            ' Always time zones are skipped, so a group whose only schedule is Always ends up with
            ' a lock command.
            For Each dgs As DoorGroupSchedule In (From tzl As DoorGroupSchedule In Parent.Schedules
                                                     Where tzl.TimeZone <> TimeZone.Always)
                ' The first schedule active in regular hours decides unlock; the rest are not
                ' checked.
                If dgs.TimeZone.ShouldBeOnInRegularHours() Then
                    shouldBeUnlocked = True
                    Exit For
                End If
            Next
            If shouldBeUnlocked Then 'send an unlock command
                EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_NO_KEY_UNLOCK, Me)
                Dim st1 As New SystemTransaction(SystemTransactionType.UnlockDown, "Revert To Assigned Schedule Attempted", New Generic.List(Of Object) From {Me}, Parent.Parent)
                st1.Save()
            Else 'send a lock command
                EPlexIntegration.SendLockCommand(Threading.Thread.CurrentPrincipal, eWirelessCommandType.eWirelessCommandType_NO_KEY_LOCK_DOWN, Me)
                Dim st1 As New SystemTransaction(SystemTransactionType.LockDown, "Revert To Assigned Schedule Attempted", New Generic.List(Of Object) From {Me}, Parent.Parent)
                st1.Save()
            End If
        End If
    End Sub

    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' The base adds its errors to the list, and the P3 range is checked only while
        ' Present3Mode is in use.
        MyBase.Validate(validationErrors)
        If Present3Mode <> EPlexPresent3Modes.NotUsed Then
            Me.P3Range.Validate(validationErrors)
        End If
        ' The result covers the whole list, so errors already in it before the call also make this
        ' return False.
        Return validationErrors.Count = 0
    End Function

    Public Overrides Function ToString() As String
        ' Bindings and lists that call ToString show the door's name.
        Return Name
    End Function


    Public Sub CreateMUnitFiles(folder As String)
        ' Hands this door and the target folder to EPlexIntegration; nothing else happens here.
        EPlexIntegration.CreateMUnitFiles(Me, folder)
    End Sub


    Public Sub DeleteOperations()
        Dim KScurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Only the Master role passes; Administrator alone throws SecurityException.
        If KScurrentPrincipal Is Nothing OrElse Not KScurrentPrincipal.IsInRole("Master") Then
            Throw New Security.SecurityException()
        End If

        ' Failures in the delete or in saving the transaction are logged and swallowed, so the
        ' caller sees no exception.
        Try
            DAL.EPlexOperation.Delete(Me)
            Dim st As New SystemTransaction(SystemTransactionType.PageDevice, "Delete E-Plex Operations", New List(Of Object) From {Me}, Parent.Parent)
            st.Save()
        Catch ex As Exception
            ' The message is the exception text, a line break, the stack trace and a final line
            ' break.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
        End Try
    End Sub
#End Region

#Region "Methods"
    Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName <> "LastRefreshed" Then
        End If
    End Sub

    Private Function FormatZAC(ZAC As Integer) As String
        ' Pads to eight digits, adds a space after every pair and trims the trailing space; for
        ' example, 1234567 becomes "01234567", then "01 23 45 67". A nine-digit value such as
        ' 123456789 would come out as "12 34 56 78 9".
        Return System.Text.RegularExpressions.Regex.Replace(ZAC.ToString().PadLeft(8, "0"c), "(.{2})", "$1 ").TrimEnd(" "c)
    End Function

    Private Sub P3GroupRangePropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' LastRefreshed is filtered out so routine refreshes of the range do not raise P3Range
        ' changes.
        If e.PropertyName <> "LastRefreshed" Then
            OnPropertyChanged(P3RangeEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Any property name that contains one of the listed words, including Status, leaves the
    ''' modified flag alone. So do BatteryStatusImageSource and SignalStrengthImageSource, as do all
    ''' changes while the door is refreshing. Names such as ZAC, Present3Mode or UnlockTime set the
    ''' flag.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        'Configuration properties are mirrored from the eplex_device table
        If Not e.PropertyName.Contains("AVRBootVersion") And
   Not e.PropertyName.Contains("AVRVersion") And
   Not e.PropertyName.Contains("EmberVersion") And
   Not e.PropertyName.Contains("FirmwareVersion") And
   Not e.PropertyName.Contains("BootVersion") And
   Not e.PropertyName.Contains("LastPolled") And
   Not e.PropertyName.Contains("NetworkStatus") And
   Not e.PropertyName.Contains("SignalStrength") And
   Not e.PropertyName.Contains("LockDownStatus") And
   Not e.PropertyName.Contains("LastRefreshed") And
   Not e.PropertyName.Contains("Status") And
   Not e.PropertyName.Contains("ArmedStatus") AndAlso Not e.PropertyName.Contains("Dirty") AndAlso Not e.PropertyName.Contains("InService") AndAlso Not IsRefreshing Then
            _wasModified = True
        End If
        MyBase.OnPropertyChanged(e)
        ' Changes to ArmedStatus also raise the armed picture's change, because that picture is
        ' derived from the armed state.
        If e.PropertyName = "ArmedStatus" Then MyBase.OnPropertyChanged(ArmedStatusImageSourceEventArgs)
    End Sub

#End Region
End Class
