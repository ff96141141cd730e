Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Security
Imports Valvivio.DAL.Common
Imports Valvivio.DAL.DbExtensions

''' <summary>Methods, properties and events that implement the functional requirements of the ACU panel type.</summary>
<DataContract(Name:="ACU")>
Public Class ACU
  Inherits Panel

#Region "Declarations"

  Private _rowACU As DataRow
  Private _antiPassback As AntiPassback
  Private _invalidCredentialOutput As AuxiliaryOutput
  Private _keypadDuressOutput As AuxiliaryOutput
  Private _powerFailureOutput As AuxiliaryOutput
  Private _tamperOutput As AuxiliaryOutput
  Private _auxiliaryOutputs As AuxiliaryOutputList
  Private _doors As DoorList
  Private _inputs As InputList
  Private _iocbInputs As IOCBList
  Private _iocbOutputs As IOCBList
  Private _iocbRules As IOCBRuleList
  Private _ioRules As IORuleList
  Private _readers As ReaderList
  Private _timeZonesStatus As TimeZoneStatusList
  Friend _wasModified As Boolean
  ''' <summary>Dictionary of <see cref="Guid"/> primary keys of child objects that were modified before the most recent call to <see cref="ACU.Refresh()"/>, 
  ''' but are deleted in the database and need to be deleted or do not exist in the database and need to be inserted. (For fault-tolerant saving.)</summary>
  Private _changedGuids As Dictionary(Of String, List(Of Guid))
  ''' <summary>Dictionary of the maximum RowVersions of child objects, updated by calls to <see cref="ACU.RefreshChildren"/>.</summary>
  Private _maxRowVersions As Dictionary(Of String, Long)
  Private _dgalRows As List(Of DataRow)
  Private _CommsACURows As New List(Of DataRow)
  Private _deletedSystemTransaction As SystemTransaction = Nothing
  Private _savedSystemTransaction As SystemTransaction = Nothing
  'Shared objects needed to validate data.
  Private GlobalIODoorAlarmTrippedValidationContext As Object
  Private GlobalIODoorHeldOpenValidationContext As Object
  Private PowerFailureDelayValidationContext As Object

#End Region

#Region "Properties"

  Protected Shared ReadOnly AntiPassbackSettingsEventArgs As _
    New System.ComponentModel.PropertyChangedEventArgs("AntiPassbackSettings")
  Protected Shared ReadOnly GlobalIODoorAlarmTrippedEventArgs As _
    New System.ComponentModel.PropertyChangedEventArgs("GlobalIODoorAlarmTripped")
  Protected Shared ReadOnly GlobalIODoorHeldOpenEventArgs As _
    New System.ComponentModel.PropertyChangedEventArgs("GlobalIODoorHeldOpen")
  Protected Shared ReadOnly InvalidCredentialOutputEventArgs As _
    New System.ComponentModel.PropertyChangedEventArgs("InvalidCredentialOutput")
  Protected Shared ReadOnly KeypadDuressOutputEventArgs As _
    New System.ComponentModel.PropertyChangedEventArgs("KeypadDuressOutput")
  Protected Shared ReadOnly PowerFailureDelayEventArgs As _
    New System.ComponentModel.PropertyChangedEventArgs("PowerFailureDelay")
  Protected Shared ReadOnly PowerFailureOutputEventArgs As _
    New System.ComponentModel.PropertyChangedEventArgs("PowerFailureOutput")
  Protected Shared ReadOnly TamperOutputEventArgs As _
    New System.ComponentModel.PropertyChangedEventArgs("TamperOutput")

  ''' <summary><see cref="AntiPassback"/> object containing the anti-passback settings for this <see cref="ACU"/> panel.</summary>
  Public Property AntiPassbackSettings() As AntiPassback
    Get
      ' Loaded from the database on first read and cached. Its PropertyChanged is routed to
      ' PropertyWasChanged, so edits to the settings mark the panel as modified.
      If _row.RowState <> DataRowState.Deleted AndAlso _antiPassback Is Nothing Then
        _antiPassback = DAL.AntiPassback.GetAntiPassback(CType(_rowACU("AntiPassback_ID"), Guid), Me)
        If _antiPassback IsNot Nothing Then
          AddHandler _antiPassback.PropertyChanged, AddressOf PropertyWasChanged
        End If
      End If
      Return _antiPassback
    End Get
    Set(ByVal value As AntiPassback)
      _antiPassback = value
      OnPropertyChanged(AntiPassbackSettingsEventArgs)
    End Set
  End Property

  ''' <summary>Flag that shows whether or not all doors are disarmed.</summary>
  <Required(ErrorMessageResourceName:="RequiredGlobalIODoorAlarmTripped",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property GlobalIODoorAlarmTripped() As Boolean
    Get
      ' A deleted row or a DBNull column reads as False.
      Return If(_rowACU.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_rowACU("GlobalIODoorAlarmTripped")),
                CBool(_rowACU("GlobalIODoorAlarmTripped")), False)
    End Get

    Set(ByVal value As Boolean)
      ' An invalid value throws a ValidationException before the history entry and the row
      ' write, leaving the row unchanged.
      Validator.ValidateProperty(value, GlobalIODoorAlarmTrippedValidationContext)
      'Store the previous value of the property.
      _propertyHistory.Add("GlobalIODoorAlarmTripped", GlobalIODoorAlarmTripped, Me)
      ' The history entry reads the old value through the getter, so it must be added before
      ' this write.
      _rowACU("GlobalIODoorAlarmTripped") = value
      OnPropertyChanged(GlobalIODoorAlarmTrippedEventArgs)
    End Set
  End Property

  ''' <summary>Flag that shows whether or not all doors are secured.</summary>
  <Required(ErrorMessageResourceName:="RequiredGlobalIODoorHeldOpen",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property GlobalIODoorHeldOpen() As Boolean
    Get
      Return If(_rowACU.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_rowACU("GlobalIODoorHeldOpen")),
                CBool(_rowACU("GlobalIODoorHeldOpen")), False)
    End Get

    Set(ByVal value As Boolean)
      Validator.ValidateProperty(value, GlobalIODoorHeldOpenValidationContext)
      'Store the previous value of the property.
      _propertyHistory.Add("GlobalIODoorHeldOpen", GlobalIODoorHeldOpen, Me)
      _rowACU("GlobalIODoorHeldOpen") = value
      OnPropertyChanged(GlobalIODoorHeldOpenEventArgs)
    End Set
  End Property

  ''' <summary><see cref="AuxiliaryOutput"/> object used for <see cref="ACU"/> Invalid Credential Output.</summary>
  Public Property InvalidCredentialOutput() As AuxiliaryOutput
    Get
      ' Resolved from the auxiliary outputs on first read and cached. First throws
      ' InvalidOperationException when no output has the stored ID. For CA8WLS and CA150WLN
      ' panels AuxiliaryOutputs is Nothing, so this stays Nothing.
      If _rowACU.RowState <> DataRowState.Deleted AndAlso _invalidCredentialOutput Is Nothing AndAlso
         Not IsDBNull(_rowACU("InvalidCredentialOutput_ID")) AndAlso AuxiliaryOutputs IsNot Nothing Then
        _invalidCredentialOutput = AuxiliaryOutputs.First(Function(x) x.ID = CType(_rowACU("InvalidCredentialOutput_ID"), Guid))
      End If
      Return _invalidCredentialOutput
    End Get
    Set(ByVal value As AuxiliaryOutput)
      'Store the previous value of the property.
      _propertyHistory.Add("InvalidCredentialOutput", InvalidCredentialOutput, Me)
      _invalidCredentialOutput = value
      If _invalidCredentialOutput Is Nothing Then
        _rowACU("InvalidCredentialOutput_ID") = DBNull.Value
      Else
        _rowACU("InvalidCredentialOutput_ID") = _invalidCredentialOutput.ID
      End If
      OnPropertyChanged(InvalidCredentialOutputEventArgs)
    End Set
  End Property

  ''' <summary><see cref="AuxiliaryOutput"/> object used for <see cref="ACU"/> Access Keypad Duress Output.</summary>
  Public Property KeypadDuressOutput() As AuxiliaryOutput
    Get
      If _rowACU.RowState <> DataRowState.Deleted AndAlso _keypadDuressOutput Is Nothing AndAlso
         Not IsDBNull(_rowACU("KeypadDuressOutput_ID")) AndAlso AuxiliaryOutputs IsNot Nothing Then
        _keypadDuressOutput = AuxiliaryOutputs.First(Function(x) x.ID = CType(_rowACU("KeypadDuressOutput_ID"), Guid))
      End If
      Return _keypadDuressOutput
    End Get
    Set(ByVal value As AuxiliaryOutput)
      'Store the previous value of the property.
      _propertyHistory.Add("KeypadDuressOutput", KeypadDuressOutput, Me)
      _keypadDuressOutput = value
      If _keypadDuressOutput Is Nothing Then
        _rowACU("KeypadDuressOutput_ID") = DBNull.Value
      Else
        _rowACU("KeypadDuressOutput_ID") = _keypadDuressOutput.ID
      End If
      OnPropertyChanged(KeypadDuressOutputEventArgs)
    End Set
  End Property

  ''' <summary>Power Failure Delay (in minutes) (1-99).</summary>
  <Range(1, 99, ErrorMessageResourceName:="RangePowerFailureDelay",
                ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property PowerFailureDelay() As Integer?
    Get
      ' A deleted row or a DBNull column reads as Nothing.
      Dim retVal? = If(_rowACU.RowState = DataRowState.Deleted OrElse IsDBNull(_rowACU("PowerFailureDelay")),
                       Nothing, CType(_rowACU("PowerFailureDelay"), Integer?))
      Return retVal
    End Get
    Set(ByVal value As Integer?)
      ' The Range of 1 to 99 is checked here and Nothing passes it. The rule that an assigned
      ' Power Failure Output needs a delay is checked only in the Item indexer.
      Validator.ValidateProperty(value, PowerFailureDelayValidationContext)
      'Store the previous value of the property.
      _propertyHistory.Add("PowerFailureDelay", PowerFailureDelay, Me)
      If value Is Nothing Then
        _rowACU("PowerFailureDelay") = System.DBNull.Value
      Else
        _rowACU("PowerFailureDelay") = value
      End If
      OnPropertyChanged(PowerFailureDelayEventArgs)
    End Set
  End Property

  ''' <summary><see cref="AuxiliaryOutput"/> object assigned to <see cref="ACU"/> panel Power Failure Output.</summary>
  Public Property PowerFailureOutput() As AuxiliaryOutput
    Get
      If _rowACU.RowState <> DataRowState.Deleted AndAlso _powerFailureOutput Is Nothing AndAlso
         Not IsDBNull(_rowACU("PowerFailureOutput_ID")) AndAlso AuxiliaryOutputs IsNot Nothing Then
        _powerFailureOutput = AuxiliaryOutputs.First(Function(x) x.ID = CType(_rowACU("PowerFailureOutput_ID"), Guid))
      End If
      Return _powerFailureOutput
    End Get
    Set(ByVal value As AuxiliaryOutput)
      'Store the previous value of the property.
      _propertyHistory.Add("PowerFailureOutput", PowerFailureOutput, Me)
      _powerFailureOutput = value
      If _powerFailureOutput Is Nothing Then
        ' The delay is cleared through its property, so the change is validated and recorded in
        ' the history as well. Nothing passes the Range check.
        PowerFailureDelay = Nothing
        _rowACU("PowerFailureOutput_ID") = DBNull.Value
      Else
        ' An output assigned where none was set before gets a delay of 1, the lowest value the
        ' Range allows. Replacing one output with another keeps the existing delay. The test
        ' reads the old ID, so it must run before the row is overwritten below.
        If IsDBNull(_rowACU("PowerFailureOutput_ID")) Then
          PowerFailureDelay = 1
        End If
        _rowACU("PowerFailureOutput_ID") = _powerFailureOutput.ID
      End If
      OnPropertyChanged(PowerFailureOutputEventArgs)
    End Set
  End Property

  ''' <summary><see cref="AuxiliaryOutput"/> object assigned to <see cref="ACU"/> panel Tamper Output.</summary>
  Public Property TamperOutput() As AuxiliaryOutput
    Get
      If _rowACU.RowState <> DataRowState.Deleted AndAlso _tamperOutput Is Nothing AndAlso
         Not IsDBNull(_rowACU("TamperOutput_ID")) AndAlso AuxiliaryOutputs IsNot Nothing Then
        _tamperOutput = AuxiliaryOutputs.First(Function(x) x.ID = CType(_rowACU("TamperOutput_ID"), Guid))
      End If
      Return _tamperOutput
    End Get
    Set(ByVal value As AuxiliaryOutput)
      'Store the previous value of the property.
      _propertyHistory.Add("TamperOutput", TamperOutput, Me)
      _tamperOutput = value
      If _tamperOutput Is Nothing Then
        _rowACU("TamperOutput_ID") = DBNull.Value
      Else
        _rowACU("TamperOutput_ID") = _tamperOutput.ID
      End If
      OnPropertyChanged(TamperOutputEventArgs)
    End Set
  End Property

  ''' <summary>Gets the error message for the property with the given name.</summary>
  Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
    Get
      Dim result As String = String.Empty
      Select Case propertyName
        ' These three properties are checked against their attributes by name. A property that
        ' cannot be validated throws ArgumentException, which is caught and leaves no message.
        Case "GlobalIODoorAlarmTripped", "GlobalIODoorHeldOpen", "PowerFailureDelay"
          Try
            Dim results As New List(Of ValidationResult)
            Dim context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
            Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), context, results)
            If results.Count > 0 Then
              Dim messages As New System.Text.StringBuilder
              For Each res As ValidationResult In results
                messages.AppendLine(res.ErrorMessage)
              Next
              result = messages.ToString
            End If
          Catch ex As ArgumentException
            'The property cannot be validated.
          End Try
          ' The delay rule runs only when the attributes gave no message. With a Power Failure
          ' Output assigned and no delay, the ProvidePowerFailureDelay message is returned.
          If String.IsNullOrEmpty(result) Then
            Select Case propertyName
              Case "PowerFailureDelay"
                If PowerFailureOutput IsNot Nothing AndAlso (Not PowerFailureDelay.HasValue OrElse PowerFailureDelay < 1) Then
                  result = Utils.GetResource("ProvidePowerFailureDelay")
                End If
            End Select
          End If
        ' Names listed here return an empty string; any other name is passed to the base panel.
        Case "AntiPassbackSettings", "GlobalIODoorAlarmTripped", "GlobalIODoorHeldOpen", "InvalidCredentialOutput",
             "KeypadDuressOutput", "PowerFailureDelay", "PowerFailureOutput", "TamperOutput"
          'These properties have no further validation.
        Case Else
          result = MyBase.Item(propertyName)
      End Select
      Return result
    End Get
  End Property

  ''' <summary>Flag to indicate that there are any new, modified or deleted objects belonging to this <see cref="ACU"/> object that need to be saved or reloaded.</summary>
  Public Overrides ReadOnly Property WasModified As Boolean
    Get
      Return _wasModified
    End Get
  End Property

  ''' <summary><see cref="AuxiliaryOutput"/> objects that belong to this <see cref="ACU"/> object. 
  ''' This property can be empty but cannot be Nothing.</summary>
  Public ReadOnly Property AuxiliaryOutputs() As AuxiliaryOutputList
    Get
      ' Returns Nothing for CA8WLS and CA150WLN panels, and when the panel row is deleted before
      ' the list was loaded.
      If _row.RowState <> DataRowState.Deleted AndAlso _auxiliaryOutputs Is Nothing AndAlso
         PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
        _auxiliaryOutputs = New AuxiliaryOutputList(Me)
        AddHandler _auxiliaryOutputs.ItemChanged, AddressOf ItemWasChanged
      End If
      Return _auxiliaryOutputs
    End Get
  End Property

  ''' <summary><see cref="Door"/> objects that belong to this <see cref="ACU"/> object. 
  ''' This property can be empty but cannot be Nothing.</summary>
  Public ReadOnly Property Doors() As DoorList
    Get
      ' Loaded on first read, and its ItemChanged marks the panel as modified. After the panel
      ' row is deleted, only an already loaded list is returned.
      If _row.RowState <> DataRowState.Deleted AndAlso _doors Is Nothing Then
        _doors = New DoorList(Me)
        AddHandler _doors.ItemChanged, AddressOf ItemWasChanged
      End If
      Return _doors
    End Get
  End Property

  ''' <summary><see cref="Input"/> objects that belong to this <see cref="ACU"/> object. 
  ''' This property can be empty but cannot be Nothing.</summary>
  Public ReadOnly Property Inputs() As InputList
    Get
      If _row.RowState <> DataRowState.Deleted AndAlso _inputs Is Nothing AndAlso
         PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
        _inputs = New InputList(Me)
        AddHandler _inputs.ItemChanged, AddressOf ItemWasChanged
      End If
      Return _inputs
    End Get
  End Property

  ''' <summary><see cref="IOCB"/> objects that belong to this <see cref="ACU"/> object. 
  ''' This property can be empty but cannot be Nothing.</summary>
  Public ReadOnly Property IOCBInputs() As IOCBList
    Get
      ' Only panel types other than CA100, CA200, CA8WLS and CA150WLN have IOCB inputs, outputs
      ' and rules; for the rest these properties return Nothing.
      If PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA200 AndAlso
         PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN AndAlso
         _row.RowState <> DataRowState.Deleted AndAlso _iocbInputs Is Nothing Then
        _iocbInputs = New IOCBList(Me, Enums.IOCBType.Input)
        AddHandler _iocbInputs.ItemChanged, AddressOf ItemWasChanged
      End If
      Return _iocbInputs
    End Get
  End Property

  ''' <summary><see cref="IOCB"/> objects that belong to this <see cref="ACU"/> object. 
  ''' This property can be empty but cannot be Nothing.</summary>
  Public ReadOnly Property IOCBOutputs() As IOCBList
    Get
      If PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA200 AndAlso
         PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN AndAlso
         _row.RowState <> DataRowState.Deleted AndAlso _iocbOutputs Is Nothing Then
        _iocbOutputs = New IOCBList(Me, Enums.IOCBType.Output)
        AddHandler _iocbOutputs.ItemChanged, AddressOf ItemWasChanged
      End If
      Return _iocbOutputs
    End Get
  End Property

  ''' <summary><see cref="IOCBRule"/> objects that belong to this <see cref="ACU"/> object. 
  ''' This property can be empty but cannot be Nothing.</summary>
  Public ReadOnly Property IOCBRules() As IOCBRuleList
    Get
      If _row.RowState <> DataRowState.Deleted AndAlso
         PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA200 AndAlso
         PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN AndAlso _iocbRules Is Nothing Then
        _iocbRules = New IOCBRuleList(Me)
        AddHandler _iocbRules.ItemChanged, AddressOf ItemWasChanged
      End If
      Return _iocbRules
    End Get
  End Property

  ''' <summary><see cref="IORule"/> objects that belong to this <see cref="ACU"/> object. 
  ''' This property can be empty but cannot be Nothing.</summary>
  Public ReadOnly Property IORules() As IORuleList
    Get
      ' CA200 panels have IO rules but no IOCB items. CollectionChanged is also handled, so
      ' adding or removing a rule marks the panel as modified.
      If _row.RowState <> DataRowState.Deleted AndAlso
         PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN AndAlso _ioRules Is Nothing Then
        _ioRules = New IORuleList(Me)
        AddHandler _ioRules.CollectionChanged, AddressOf CollectionWasChanged
        AddHandler _ioRules.ItemChanged, AddressOf ItemWasChanged
      End If
      Return _ioRules
    End Get
  End Property

  ''' <summary><see cref="TimeZoneStatus"/> statuses that belong to this <see cref="ACU"/> object.</summary>
  Public ReadOnly Property TimeZonesStatus() As TimeZoneStatusList
    Get
      ' Loaded for every panel type, even after the row is deleted. CollectionWasChanged ignores
      ' this list, so status updates never mark the panel as modified.
      If _timeZonesStatus Is Nothing Then
        _timeZonesStatus = New TimeZoneStatusList(Me)
        AddHandler _timeZonesStatus.CollectionChanged, AddressOf CollectionWasChanged
      End If
      Return _timeZonesStatus
    End Get
  End Property

  ''' <summary><see cref="Reader"/> objects that belong to this <see cref="ACU"/> object.</summary>
  Public ReadOnly Property Readers() As ReaderList
    Get
      If _row.RowState <> DataRowState.Deleted AndAlso _readers Is Nothing Then
        _readers = New ReaderList(Me)
        AddHandler _readers.ItemChanged, AddressOf ItemWasChanged
      End If
      Return _readers
    End Get
  End Property

  ''' <summary>
  ''' Keys must match those read in RefreshChildren and CheckForChangesInChildren; reading a key
  ''' missing here throws KeyNotFoundException. A value of -1 means the maximum has not been read
  ''' yet.
  ''' </summary>
  Public ReadOnly Property maxRowVersions() As Dictionary(Of String, Long)
    Get
      If _maxRowVersions Is Nothing Then
        'Initialize the dictionary object and add the objects that are in this class.
        _maxRowVersions = New Dictionary(Of String, Long)
        _maxRowVersions.Add("AntiPassback", -1)
        _maxRowVersions.Add("AuxiliaryOutputs", -1)
        _maxRowVersions.Add("Readers", -1)
        _maxRowVersions.Add("Doors", -1)
        _maxRowVersions.Add("Inputs", -1)
        _maxRowVersions.Add("IOCBInputs", -1)
        _maxRowVersions.Add("IOCBOutputs", -1)
        _maxRowVersions.Add("IOCBRules", -1)
        _maxRowVersions.Add("IORules", -1)
      End If
      Return _maxRowVersions
    End Get
  End Property

  ''' <summary>
  ''' Same keys as maxRowVersions. The lists are filled only in RefreshChildren, when changes are
  ''' kept for a panel deleted in the database.
  ''' </summary>
  Public ReadOnly Property changedGuids() As Dictionary(Of String, List(Of Guid))
    Get
      If _changedGuids Is Nothing Then
        'Initialize the dictionary object.
        _changedGuids = New Dictionary(Of String, List(Of Guid))
        _changedGuids.Add("AntiPassback", New List(Of Guid))
        _changedGuids.Add("AuxiliaryOutputs", New List(Of Guid))
        _changedGuids.Add("Readers", New List(Of Guid))
        _changedGuids.Add("Doors", New List(Of Guid))
        _changedGuids.Add("Inputs", New List(Of Guid))
        _changedGuids.Add("IOCBInputs", New List(Of Guid))
        _changedGuids.Add("IOCBOutputs", New List(Of Guid))
        _changedGuids.Add("IOCBRules", New List(Of Guid))
        _changedGuids.Add("IORules", New List(Of Guid))
      End If
      Return _changedGuids
    End Get
  End Property
#End Region

#Region "Constructors"

  ''' <summary>
  ''' Wraps an existing panel row. The validation contexts must exist before any validated setter
  ''' runs. Every ACU handles ACURemovedFromDatabase, and ModifiedRowDeleted filters by panel ID.
  ''' </summary>
  Protected Friend Sub New(ByVal row As DataRow, ByVal parentSite As Site)
    MyBase.New(row, parentSite)
    'Initialize the validation contexts for properties that need validation.
    GlobalIODoorAlarmTrippedValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalIODoorAlarmTripped"}
    GlobalIODoorHeldOpenValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalIODoorHeldOpen"}
    PowerFailureDelayValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PowerFailureDelay"}
    _rowACU = DAL.ACU.GetACURow(Me)
    AddHandler PropertyChanged, AddressOf PropertyWasChanged
    AddHandler Communication.PropertyChanged, AddressOf PropertyWasChanged
    AddHandler DAL.ACU.ACURemovedFromDatabase, AddressOf ModifiedRowDeleted
  End Sub

  ''' <summary>Create a new <see cref="ACU"/> object.</summary>
  Protected Friend Sub New(ByVal parentSite As Site, ByVal type As Enums.PanelType)
    ' Builds a new, unsaved panel with its full set of child objects. The default name is the
    ' ACU resource text followed by the panel count plus one; a site with 3 panels gives "# 4".
    MyBase.New(parentSite, type)
    'Initialize the validation contexts for properties that need validation.
    GlobalIODoorAlarmTrippedValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalIODoorAlarmTripped"}
    GlobalIODoorHeldOpenValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalIODoorHeldOpen"}
    PowerFailureDelayValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PowerFailureDelay"}


    'Create the row.
    _rowACU = DAL.ACU.Create(ID)
    'Set the name.
    _row("Name") = String.Format("{0} # {1}", Utils.GetResource("ACU"), parentSite.Panels.Count + 1)
    'Set the properties for the ACU type.
    Dim maxDoors As Integer
    Dim maxInputs, maxOutputs As Integer
    ' Any type not listed here is rejected with ArgumentException.
    Select Case type
      Case Enums.PanelType.CA8000
        maxDoors = 8
        maxInputs = 16
        maxOutputs = 16
      Case Enums.PanelType.CA4000
        maxDoors = 4
        maxInputs = 16
        maxOutputs = 16
      Case Enums.PanelType.CA200
        maxDoors = 2
        maxInputs = 8
        maxOutputs = 4
      Case Enums.PanelType.CA100
        maxDoors = 1
        maxInputs = 2
        maxOutputs = 1
      Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN
        maxDoors = 8
        maxInputs = 0
        maxOutputs = 0
      Case Else
        'EC1000, EC2000, DSC Maxsys, DSC PC1616, DSC PC1832, DSC PC1864, DMP XR550 and unknown types are not ACU types.
        Throw New ArgumentException("Invalid ACU type", "type")
    End Select
    ' Written straight to the row, bypassing the setters, so these defaults are neither
    ' validated nor recorded in the history.
    _rowACU("GlobalIODoorAlarmTripped") = False
    _rowACU("GlobalIODoorHeldOpen") = False
    'Create the child objects for this class.
    _antiPassback = New AntiPassback(Me)
    AddHandler _antiPassback.PropertyChanged, AddressOf PropertyWasChanged
    ' The ACU row stores the anti-passback ID, so the settings object is created first.
    _rowACU("AntiPassback_ID") = _antiPassback.ID
    _doors = DoorList.Create(Me, maxDoors)
    ' Readers are created from the door list, so the doors must exist first.
    _readers = ReaderList.Create(Me, _doors)
    If PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
      _auxiliaryOutputs = AuxiliaryOutputList.Create(Me, maxOutputs)
      _inputs = InputList.Create(Me, maxInputs)
      ' Only CA4000 and CA8000 panels reach this block. The IOCB rule list is created from the
      ' input and output lists, so those come first.
      If type <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA200 Then
        'Iocb items
        _iocbInputs = IOCBList.Create(Me, Enums.IOCBType.Input)
        AddHandler _iocbInputs.ItemChanged, AddressOf ItemWasChanged
        _iocbOutputs = IOCBList.Create(Me, Enums.IOCBType.Output)
        AddHandler _iocbOutputs.ItemChanged, AddressOf ItemWasChanged
        _iocbRules = IOCBRuleList.Create(Me, _iocbInputs, _iocbOutputs)
        AddHandler _iocbRules.ItemChanged, AddressOf ItemWasChanged
      End If
      ' CA200, CA4000 and CA8000 panels get IO rules.
      If type <> Enums.PanelType.CA100 Then
        _ioRules = New IORuleList(Me)
        AddHandler _ioRules.CollectionChanged, AddressOf CollectionWasChanged
        AddHandler _ioRules.ItemChanged, AddressOf ItemWasChanged
      End If
    End If
    _timeZonesStatus = TimeZoneStatusList.Create(Me)
    ' A new panel counts as modified, so Save writes it even with no further edits.
    _wasModified = True
    AddHandler PropertyChanged, AddressOf PropertyWasChanged
    AddHandler Communication.PropertyChanged, AddressOf PropertyWasChanged
    AddHandler DAL.ACU.ACURemovedFromDatabase, AddressOf ModifiedRowDeleted
    AddHandler _readers.ItemChanged, AddressOf ItemWasChanged
    AddHandler _timeZonesStatus.CollectionChanged, AddressOf CollectionWasChanged
    If PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
      AddHandler _inputs.ItemChanged, AddressOf ItemWasChanged
    End If
    AddHandler _doors.ItemChanged, AddressOf ItemWasChanged
    If PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
      AddHandler _auxiliaryOutputs.ItemChanged, AddressOf ItemWasChanged
    End If
  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  ''' The caller's list is cleared before it is filled. When validationErrors is Nothing, a local
  ''' list is used and only the return value reports the result. A panel with no pending changes
  ''' is not checked and returns True, and only children that have been loaded are validated.
  ''' </summary>
  Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
    If validationErrors IsNot Nothing Then
      validationErrors.Clear()
    Else
      validationErrors = New List(Of ValvivioValidationError)
    End If
    If _wasModified Then
      MyBase.Validate(validationErrors)
      If _antiPassback IsNot Nothing Then
        _antiPassback.Validate(validationErrors)
      End If
      If _auxiliaryOutputs IsNot Nothing Then
        For Each item As AuxiliaryOutput In AuxiliaryOutputs
          item.Validate(validationErrors)
        Next
      End If
      If _doors IsNot Nothing Then
        For Each item As Door In Doors
          item.Validate(validationErrors)
        Next
      End If
      If _readers IsNot Nothing Then
        For Each item As Reader In Readers
          item.Validate(validationErrors)
        Next
      End If
      If _inputs IsNot Nothing Then
        For Each item As Input In Inputs
          item.Validate(validationErrors)
        Next
      End If
      If PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA200 AndAlso
         PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
        If _iocbInputs IsNot Nothing Then
          For Each item As IOCB In _iocbInputs
            item.Validate(validationErrors)
          Next
        End If
        If _iocbOutputs IsNot Nothing Then
          For Each item As IOCB In _iocbOutputs
            item.Validate(validationErrors)
          Next
        End If
        If _iocbRules IsNot Nothing Then
          For Each item As IOCBRule In IOCBRules
            item.Validate(validationErrors)
          Next
        End If
      End If
      If PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN AndAlso
         _ioRules IsNot Nothing Then
        For Each item As IORule In IORules
          item.Validate(validationErrors)
        Next
      End If
    End If
    Return validationErrors.Count = 0
  End Function

  ''' <summary>Saves this <see cref="ACU"/> as well as any new, modified or deleted children objects to the database.</summary>
  Public Overloads Sub Save()
    ' Does nothing when there are no pending changes. Validation errors throw
    ' ValvivioValidationException before any connection is opened.
    If _wasModified Then
      Dim saveSucceeded As Boolean = False
      Dim isNewPanel As Boolean
      ' Captured before validation and the save. After a successful save it decides whether the
      ' door group access levels are refreshed.
      Dim wasDeleted As Boolean = RowWasDeletedInDatabase

      'Default the results of the validation.
      If _validationErrors IsNot Nothing Then
        _validationErrors.Clear()
      Else
        _validationErrors = New List(Of ValvivioValidationError)
      End If
      'Validate the object and get the validation results.
      If Not Validate(_validationErrors) Then
        'Throw an exception if the validation failed.
        Throw New ValvivioValidationException(_validationErrors)
      End If

      'Check for new objects.
      isNewPanel = IsNew And Not RowWasDeletedInDatabase

      'Check for connectivity.
      If DatabaseState.CanConnect Then
        'Create a connection to the database and open it.
        Using conn As DbConnection = GetNewConnection()
          ' The inner handlers turn every SQL error raised during the save into another
          ' exception type. This outer handler therefore only sees failures from opening the
          ' connection or starting the transaction. Those mark the database as unreachable and
          ' return without an exception, leaving all changes pending.
          Try
            conn.Open()
            'Create a transaction.
            Using tran As DbTransaction = conn.BeginTransaction()
              Try
                Save(tran)
                tran.Commit()
                saveSucceeded = True
              Catch ex As DBConcurrencyException
                tran.Rollback()
                Throw New ValvivioConcurrencyException()
              Catch ex As NoLicensesAvailableException
                ' License and already-deleted errors are rethrown unchanged so callers can tell
                ' them apart from general save failures.
                tran.Rollback()
                Throw ex
              Catch ex As SqlClient.SqlException
                tran.Rollback()
                ' SQL Server error numbers 2627 and 2601 are duplicate-key violations and 547 is
                ' a constraint conflict. All three are reported as a concurrency conflict; any
                ' other SQL error is logged and wrapped.
                If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                  Throw New ValvivioConcurrencyException()
                Else
                  ErrorManagement.LogError(ex.ToString)
                  Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End If
              Catch ex As ItemAlreadyDeleted
                tran.Rollback()
                Throw ex
              Catch ex As Exception
                ' The log entry is the exception text, a new line, the stack trace and a new
                ' line.
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                tran.Rollback()
                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
              End Try
            End Using
          Catch ex As SqlClient.SqlException
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
            Exit Sub
          End Try
        End Using
        ' Changes are accepted only after the commit. On any failure the rows keep their pending
        ' state, so they can be saved again or rejected.
        If saveSucceeded Then
          'Accept changes to the object.
          AcceptChanges()
          ' Refresh then reloads from the database without keeping changes.
          If isNewPanel Or wasDeleted Then
            'Update the door group access levels.
            DirectCast(Parent, Site).RefreshDoorGroupAccessLevels(Me, True)
          End If
          Refresh()
        End If
      End If
    End If
  End Sub

  ''' <summary>Saves this <see cref="ACU"/> as well as any new, modified or deleted children objects to the database. 
  ''' Uses the <see cref="DbTransaction"/> object, which can encapsulate multiple saves, to save objects to the database.</summary>
  ''' <remarks>Those objects with dependencies on previous saves might encounter foreign key constraint errors.</remarks>
  Friend Overloads Sub Save(ByVal transaction As DbTransaction)
    Dim isNewPanel As Boolean = IsNew
    Dim wasDeleted As Boolean = RowWasDeletedInDatabase
    Dim transactionType As Enums.SystemTransactionType

    If _wasModified Then
      'Check for created, deleted, or updated rows for the SystemTransaction.
      transactionType = Nothing
      ' A Detached panel row has never been saved, so the change is recorded as Created.
      If _row.RowState = DataRowState.Detached Then
        transactionType = Enums.SystemTransactionType.Created
      ElseIf _row.RowState = DataRowState.Deleted Then
        transactionType = Enums.SystemTransactionType.Deleted
      Else
        transactionType = Enums.SystemTransactionType.Updated
      End If

      ' The ACU row stores the anti-passback ID and the auxiliary output IDs, so those rows are
      ' written ahead of it.
      If _antiPassback IsNot Nothing Then
        _antiPassback.Save(transaction)
      End If
      Save(_rowACU.RowState <> DataRowState.Unchanged, transaction)
      If _auxiliaryOutputs IsNot Nothing Then
        _auxiliaryOutputs.Save(transaction)
      End If
      If _readers IsNot Nothing Then
        _readers.Save(transaction)
      End If
      ' Door group access levels are inserted only for a new panel or for one that another user
      ' deleted in the database.
      If isNewPanel Or wasDeleted Then
        'Insert/update the rows for the door group access levels.
        DirectCast(Parent, Site).SaveNewDoorGroupAccessLevels(Me, transaction)
      End If
      ' Default output packages are built only for a panel that is not Disabled and whose ACU
      ' row changed or is new. Otherwise, any package rows kept from an earlier attempt that did
      ' not commit are saved again.
      If Not Equals(Status, Enums.PanelStatus.Disabled) AndAlso
         ((_rowACU.RowState = DataRowState.Modified) Or isNewPanel) Then
        _CommsACURows = Comms.CreateACUDefaultOutputsPackageRows(Me)
      End If
      ' Command packages are written in the same transaction as the panel data, so they commit
      ' or roll back together.
      For Each commsRow As DataRow In _CommsACURows
        DAL.ServerPackage.Add(commsRow)
        DAL.ServerPackage.Save(commsRow, transaction)
      Next
      DAL.ACU.Add(_rowACU)
      DAL.ACU.Save(_rowACU, transaction)
      If _doors IsNot Nothing Then
        _doors.Save(transaction)
      End If
      If _inputs IsNot Nothing Then
        _inputs.Save(transaction)
      End If
      If _iocbInputs IsNot Nothing Then
        _iocbInputs.Save(transaction)
      End If
      If _iocbOutputs IsNot Nothing Then
        _iocbOutputs.Save(transaction)
      End If
      If _iocbRules IsNot Nothing Then
        _iocbRules.Save(transaction)
      End If
      If _ioRules IsNot Nothing Then
        _ioRules.Save(transaction)
      End If
      If _timeZonesStatus IsNot Nothing Then
        _timeZonesStatus.Save(transaction)
      End If
      ' A record left from an earlier attempt that did not commit is rejected before a new one
      ' is built from the history.
      If _savedSystemTransaction IsNot Nothing Then
        _savedSystemTransaction.RejectChanges()
      End If
      ManageLicenses(transaction)
      ' A panel marked for deletion saves the deletion record created in DeleteACU instead of
      ' one built from the property history. With no history entries and no deletion record, no
      ' audit record is written.
      If _deletedSystemTransaction Is Nothing Then
        If _propertyHistory.Count > 0 Then
          _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}),
                                                            _propertyHistory, DirectCast(Parent, Site), "", "")
          _savedSystemTransaction.Save(transaction)
        End If
      Else
        _deletedSystemTransaction.Save(transaction)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Saves the readers, doors, inputs and IOCB inputs and outputs of several panels in one
  ''' transaction. If any panel is already deleted or any save fails, nothing is committed. acus
  ''' is enumerated for validation, saving and accepting, so it must yield the same panels each
  ''' time.
  ''' </summary>
  Public Shared Sub SaveACUDevices(ByVal acus As IEnumerable(Of ACU))

    ' With no database connection the call returns without validating or saving.
    If Not DatabaseState.CanConnect Then Exit Sub

    Dim saveSuccessful As Boolean = False
    Dim validationErrors As New List(Of ValvivioValidationError)
    For Each item As ACU In acus
      Dim itemErrors As New List(Of ValvivioValidationError)
      item.Validate(itemErrors)
      validationErrors.AddRange(itemErrors)
    Next
    If validationErrors IsNot Nothing AndAlso validationErrors.Count > 0 Then
      Throw New ValvivioValidationException(validationErrors)
    End If

    Using cn As DbConnection = GetNewConnection()
      Try
        cn.Open()
        Using t As DbTransaction = cn.BeginTransaction
          Try

            For Each item As ACU In acus
              If item.IsDeleted() Then
                ' One deleted panel aborts the whole batch.
                Throw New ItemAlreadyDeleted
              End If
              item.SaveChildren(t)
            Next
            t.Commit()
            saveSuccessful = True
          Catch ex As DBConcurrencyException
            t.Rollback()
            Throw New ValvivioConcurrencyException
          Catch ex As ItemAlreadyDeleted
            t.Rollback()
            Throw ex
          Catch ex As SqlClient.SqlException
            t.Rollback()
            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
              Throw New ValvivioConcurrencyException
            Else
              ErrorManagement.LogError(ex.ToString)
              Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
            End If

          Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                   Environment.NewLine,
                                                   ex.ToString,
                                                   ex.StackTrace))
            t.Rollback()
            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
          End Try
        End Using
      Catch ex As SqlClient.SqlException
        ErrorManagement.LogError(ex.ToString)
        DatabaseState.CanConnect = False
        Exit Sub
      End Try
    End Using

    ' Each distinct site's panel list is refreshed once, after every panel has accepted its
    ' changes.
    If saveSuccessful Then
      Dim sites As New List(Of Site)
      For Each item As ACU In acus
        If Not sites.Contains(CType(item.Parent, Site)) Then
          sites.Add(CType(item.Parent, Site))
        End If
        item.AcceptChanges()
      Next
      For Each s As Site In sites
        s.Panels.Refresh(False, True)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Writes only these child lists. The ACU and panel rows, the anti-passback settings, the
  ''' auxiliary outputs and the rules are not saved here.
  ''' </summary>
  Private Sub SaveChildren(ByVal transaction As DbTransaction)
    If _readers IsNot Nothing Then
      _readers.Save(transaction)
    End If
    If _doors IsNot Nothing Then
      _doors.Save(transaction, True)
    End If
    If _inputs IsNot Nothing Then
      _inputs.Save(transaction)
    End If
    If PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA200 AndAlso
       PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
      If _iocbInputs IsNot Nothing Then
        _iocbInputs.Save(transaction)
      End If
      If _iocbOutputs IsNot Nothing Then
        _iocbOutputs.Save(transaction)
      End If
    End If
  End Sub

  ''' <summary>
  ''' With saveDelete True the deletion is committed at once. With False the rows are only marked
  ''' deleted and are written by a later Save.
  ''' </summary>
  Protected Friend Overloads Sub Delete(ByVal saveDelete As Boolean)
    'Flag the ACU object as being modified.
    _wasModified = True
    'Delete the ACU row and its children.
    If saveDelete Then
      Delete()
    Else
      DeleteACU()
    End If
  End Sub

  'Delete() is called by other objects.
  Protected Friend Overrides Sub Delete()
    ' When the database cannot be reached nothing happens, and no rows are marked deleted.
    If DatabaseState.CanConnect Then
      Dim saveSucceeded As Boolean = False

      _wasModified = True
      ' Rows are marked deleted in memory before the connection is opened. If opening fails, the
      ' method returns with them still marked.
      DeleteACU()
      Using cn As DbConnection = GetNewConnection()
        Try
          cn.Open()
          Using t As DbTransaction = cn.BeginTransaction
            Try
              ' Door group access level rows are deleted in the database only when the readers
              ' were loaded.
              If _readers IsNot Nothing Then
                'Delete the door group access level rows of this panel.
                CType(Me.Parent, Site).DoorGroupAccessLevels.Delete(Me, t)
              End If
              'Save the rows deleted by DeleteACU().
              Save(True, t)
              If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Save(t)
              End If
              ManageLicenses(t)
              t.Commit()
              saveSucceeded = True
            Catch ex As DBConcurrencyException
              ' A concurrency conflict or an already deleted item means the panel is already
              ' gone from the database. The delete counts as a success and the local rows are
              ' accepted, even though this transaction is not committed.
              saveSucceeded = True
            Catch ex As ItemAlreadyDeleted
              saveSucceeded = True
            Catch ex As Exception
              ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                     Environment.NewLine,
                                                     ex.ToString,
                                                     ex.StackTrace))
              t.Rollback()
              Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
            End Try
          End Using
        Catch ex As SqlClient.SqlException
          ErrorManagement.LogError(ex.ToString)
          DatabaseState.CanConnect = False
          Exit Sub
        End Try
      End Using
      ' After the delete is accepted, the site reloads its transaction settings and time zone
      ' statuses.
      If saveSucceeded Then
        AcceptChanges()
        With DirectCast(Parent, Site)
          .RefreshTransactionSettings()
          .RefreshTimeZoneStatuses()
        End With
      End If
    End If
  End Sub

  ''' <summary>
  ''' The base panel is accepted first, then the ACU row, every loaded child, the package rows and
  ''' any door group access level rows. The history and audit records are then cleared and the
  ''' panel counts as unmodified.
  ''' </summary>
  Friend Overrides Sub AcceptChanges()
    MyBase.AcceptChanges()
    DAL.ACU.AcceptChanges(_rowACU)
    If _antiPassback IsNot Nothing Then
      _antiPassback.AcceptChanges()
    End If
    If _auxiliaryOutputs IsNot Nothing Then
      _auxiliaryOutputs.AcceptChanges()
    End If
    If _readers IsNot Nothing Then
      _readers.AcceptChanges()
    End If
    If _doors IsNot Nothing Then
      _doors.AcceptChanges()
    End If
    If _inputs IsNot Nothing Then
      _inputs.AcceptChanges()
    End If
    If _iocbInputs IsNot Nothing Then
      _iocbInputs.AcceptChanges()
    End If
    If _iocbOutputs IsNot Nothing Then
      _iocbOutputs.AcceptChanges()
    End If
    If _iocbRules IsNot Nothing Then
      _iocbRules.AcceptChanges()
    End If
    If _ioRules IsNot Nothing Then
      _ioRules.AcceptChanges()
    End If
    If _timeZonesStatus IsNot Nothing Then
      _timeZonesStatus.AcceptChanges()
    End If
    For Each row As DataRow In _CommsACURows
      DAL.ServerPackage.AcceptChanges(row)
    Next
    _CommsACURows.Clear()
    ' Only DeleteACU sets _dgalRows.
    If _dgalRows IsNot Nothing Then
      DirectCast(Parent, Site).AcceptChangesDoorGroupAccessLevels(_dgalRows)
    End If
    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
    If _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.AcceptChanges()
      _deletedSystemTransaction = Nothing
    End If
    _wasModified = False
  End Sub

  Public Overrides Sub RejectChanges()
    ' Cached output objects are cleared so their getters look them up again from the restored
    ' row IDs.
    _invalidCredentialOutput = Nothing
    _keypadDuressOutput = Nothing
    _powerFailureOutput = Nothing
    _tamperOutput = Nothing
    If _antiPassback IsNot Nothing Then
      _antiPassback.RejectChanges()
    End If
    If _auxiliaryOutputs IsNot Nothing Then
      _auxiliaryOutputs.RejectChanges()
    End If
    If _readers IsNot Nothing Then
      _readers.RejectChanges()
    End If
    If _doors IsNot Nothing Then
      _doors.RejectChanges()
    End If
    If _inputs IsNot Nothing Then
      _inputs.RejectChanges()
    End If
    If _iocbInputs IsNot Nothing Then
      _iocbInputs.RejectChanges()
    End If
    If _iocbOutputs IsNot Nothing Then
      _iocbOutputs.RejectChanges()
    End If
    If _iocbRules IsNot Nothing Then
      _iocbRules.RejectChanges()
    End If
    If _ioRules IsNot Nothing Then
      _ioRules.RejectChanges()
    End If
    If _timeZonesStatus IsNot Nothing Then
      _timeZonesStatus.RejectChanges()
    End If
    For Each row As DataRow In _CommsACURows
      DAL.ServerPackage.RejectChanges(row)
    Next
    MyBase.RejectChanges()
    ' A Detached ACU row was never saved, so the whole panel is discarded through PanelRejected
    ' instead of having its values restored. Property events are raised only while the panel row
    ' is still attached.
    If _rowACU.RowState <> DataRowState.Detached Then
      _rowACU.RejectChanges()
      If _row.RowState <> DataRowState.Detached Then
        'Inform the user interface that the properties have changed.
        RaisePropertyChangedEvents()
      End If
    Else
      'The panel has never been uploaded.
      PanelRejected()
    End If
    DirectCast(Parent, Site).RejectChangesDoorGroupAccessLevels(Me)
    _CommsACURows.Clear()
    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If
    If _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.RejectChanges()
      _deletedSystemTransaction = Nothing
    End If
    _wasModified = False
  End Sub

  Public Overrides Sub Refresh(Optional ByVal keepChanges As Boolean = False)
    Dim previousWasModified As Boolean, maxRowVersion As Long
    ' IsRefreshing stops the change handlers from marking the panel modified while rows are
    ' reloaded, and the flag saved here is restored afterwards. OriginalRowVersion is captured
    ' before the reload so CheckForChanges can tell whether the database row is newer.
    IsRefreshing = True
    Try
    previousWasModified = _wasModified
    maxRowVersion = OriginalRowVersion
    RefreshPanel(keepChanges, Me.WasModified)
    DAL.ACU.RefreshPanel(ID, keepChanges)
    CheckForChanges(maxRowVersion)
    RefreshChildren(keepChanges)
    _wasModified = previousWasModified
    'Override if the original RowVersion was negative.
    If maxRowVersion < 0 Then
      _wasModified = False
    End If
    Finally
    IsRefreshing = False
    End Try
  End Sub

  Public Overrides Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
    Dim previousWasModified As Boolean = _wasModified
    ' This runs when changes are kept for a panel that another user deleted in the database. The
    ' IDs of all loaded child objects are recorded so the child refreshes can treat them as rows
    ' to insert again. A list that already holds IDs is left as is, so repeated refreshes add no
    ' duplicates.
    If keepChanges And RowWasDeletedInDatabase Then
      'Insert only the guids of the changes.
      If _antiPassback IsNot Nothing And changedGuids("AntiPassback").Count = 0 Then
        changedGuids.Item("AntiPassback").Add(_antiPassback.ID)
      End If
      If _auxiliaryOutputs IsNot Nothing And changedGuids("AuxiliaryOutputs").Count = 0 Then
        For Each item As AuxiliaryOutput In _auxiliaryOutputs
          changedGuids.Item("AuxiliaryOutputs").Add(item.ID)
        Next
      End If
      If _readers IsNot Nothing And changedGuids("Readers").Count = 0 Then
        For Each item As Reader In _readers
          changedGuids.Item("Readers").Add(item.ID)
        Next
      End If
      If _doors IsNot Nothing And changedGuids("Doors").Count = 0 Then
        For Each item As Door In _doors
          changedGuids.Item("Doors").Add(item.ID)
        Next
      End If
      If _inputs IsNot Nothing And changedGuids("Inputs").Count = 0 Then
        For Each item As Input In _inputs
          changedGuids.Item("Inputs").Add(item.ID)
        Next
      End If
      If _iocbInputs IsNot Nothing And changedGuids("IOCBInputs").Count = 0 Then
        For Each item As IOCB In _iocbInputs
          changedGuids.Item("IOCBInputs").Add(item.ID)
        Next
      End If
      If _iocbOutputs IsNot Nothing And changedGuids("IOCBOutputs").Count = 0 Then
        For Each item As IOCB In _iocbOutputs
          changedGuids.Item("IOCBOutputs").Add(item.ID)
        Next
      End If
      If _iocbRules IsNot Nothing And changedGuids("IOCBRules").Count = 0 Then
        For Each item As IOCBRule In _iocbRules
          changedGuids.Item("IOCBRules").Add(item.ID)
        Next
      End If
      If _ioRules IsNot Nothing And changedGuids("IORules").Count = 0 Then
        For Each item As IORule In _ioRules
          changedGuids.Item("IORules").Add(item.ID)
        Next
      End If
      'Ensure the DoorGroupAccessLevel list of modified rows that were deleted is empty in case the list has been refreshed.
      If _readers IsNot Nothing Then
        DirectCast(Parent, Site).DoorGroupAccessLevels.ResetModifiedRowsThatWereDeleted(Me)
      End If
    End If
    ' Each maximum RowVersion is read before its list is refreshed, so CheckForChangesInChildren
    ' compares the children against the database state at this refresh. The anti-passback
    ' maximum is looked up by its own ID; the others by the panel ID.
    If _antiPassback IsNot Nothing Then
      maxRowVersions("AntiPassback") = DAL.AntiPassback.GetMaxRowVersion(_antiPassback.ID)
      _antiPassback.Refresh(keepChanges, changedGuids("AntiPassback"))
    End If
    If _auxiliaryOutputs IsNot Nothing Then
      maxRowVersions("AuxiliaryOutputs") = DAL.AuxiliaryOutput.GetMaxRowVersion(ID)
      _auxiliaryOutputs.Refresh(keepChanges, changedGuids("AuxiliaryOutputs"))
    End If
    If _readers IsNot Nothing Then
      maxRowVersions("Readers") = DAL.Reader.GetMaxRowVersion(ID)
      _readers.Refresh(keepChanges, changedGuids("Readers"))
    End If
    If _doors IsNot Nothing Then
      maxRowVersions("Doors") = DAL.Door.GetMaxRowVersion(ID)
      _doors.Refresh(keepChanges, changedGuids("Doors"))
    End If
    If _inputs IsNot Nothing Then
      maxRowVersions("Inputs") = DAL.Input.GetMaxRowVersion(ID)
      _inputs.Refresh(keepChanges, changedGuids("Inputs"))
    End If
    If _iocbInputs IsNot Nothing Then
      maxRowVersions("IOCBInputs") = DAL.IOCB.GetMaxRowVersion(ID, Enums.IOCBType.Input)
      _iocbInputs.Refresh(keepChanges, changedGuids("IOCBInputs"))
    End If
    If _iocbOutputs IsNot Nothing Then
      maxRowVersions("IOCBOutputs") = DAL.IOCB.GetMaxRowVersion(ID, Enums.IOCBType.Output)
      _iocbOutputs.Refresh(keepChanges, changedGuids("IOCBOutputs"))
    End If
    If _iocbRules IsNot Nothing Then
      maxRowVersions("IOCBRules") = DAL.IOCBRule.GetMaxRowVersion(ID)
      _iocbRules.Refresh(keepChanges, changedGuids("IOCBRules"))
    End If
    If _ioRules IsNot Nothing Then
      maxRowVersions("IORules") = DAL.IORule.GetMaxRowVersion(ID)
      _ioRules.Refresh(keepChanges, changedGuids("IORules"))
    End If
    'Check for non-existent objects in the child objects and remove them.
    CheckForChangesInChildren()
    _wasModified = previousWasModified
  End Sub

  Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
    Dim previousWasModified As Boolean = _wasModified
    ' A panel with no local changes that no longer exists in the database is removed from its
    ' site's panel list.
    If Not WasModified And RowWasDeletedInDatabase Then
      Dim index As Integer = CType(Parent, Site).Panels.IndexOf(Me)
      If index >= 0 Then
        CType(Parent, Site).Panels.RemoveAt(index)
      End If
    Else
      CheckForChanges()
      ' Property change events are raised only when the database holds a newer version than the
      ' one captured before the reload. For example, 120 captured and 135 reloaded raises them,
      ' while an original version of 0 or below never does.
      If OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion Then
        RaisePropertyChangedEvents()
      End If
      _wasModified = previousWasModified
    End If
  End Sub

  Protected Friend Sub CheckForChangesInChildren()
    If _antiPassback IsNot Nothing Then
      _antiPassback.CheckForChanges()
    End If
    If _auxiliaryOutputs IsNot Nothing Then
      _auxiliaryOutputs.CheckForChanges()
    End If
    If _readers IsNot Nothing Then
      _readers.CheckForChanges(maxRowVersions("Readers"))
    End If
    If _doors IsNot Nothing Then
      _doors.CheckForChanges(maxRowVersions("Doors"))
    End If
    If _inputs IsNot Nothing Then
      _inputs.CheckForChanges(maxRowVersions("Inputs"))
    End If
    If _iocbInputs IsNot Nothing Then
      _iocbInputs.CheckForChanges(maxRowVersions("IOCBInputs"))
    End If
    If _iocbOutputs IsNot Nothing Then
      _iocbOutputs.CheckForChanges(maxRowVersions("IOCBOutputs"))
    End If
    If _iocbRules IsNot Nothing Then
      _iocbRules.CheckForChanges(maxRowVersions("IOCBRules"))
    End If
    If _ioRules IsNot Nothing Then
      _ioRules.CheckForChanges(maxRowVersions("IORules"))
    End If
  End Sub

  ''' <summary>
  ''' Forces every child list and output reference to load so later code can use the fields
  ''' directly. A Deleted or Detached panel row, such as an unsaved new panel, is skipped.
  ''' </summary>
  Public Sub LoadAll()
    'Force the loading of the child objects.
    Dim previousWasModified As Boolean

    If _row.RowState = DataRowState.Deleted OrElse _row.RowState = DataRowState.Detached Then
      Exit Sub
    End If
    previousWasModified = _wasModified
    If _auxiliaryOutputs Is Nothing AndAlso
       PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
      _auxiliaryOutputs = New AuxiliaryOutputList(Me)
      AddHandler _auxiliaryOutputs.ItemChanged, AddressOf ItemWasChanged
    End If
    If _doors Is Nothing Then
      _doors = New DoorList(Me)
      AddHandler _doors.ItemChanged, AddressOf ItemWasChanged
    End If
    If _inputs Is Nothing AndAlso
       PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
      _inputs = New InputList(Me)
      AddHandler _inputs.ItemChanged, AddressOf ItemWasChanged
    End If
    If PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA200 AndAlso
       PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
      If _iocbInputs Is Nothing Then
        _iocbInputs = New IOCBList(Me, Enums.IOCBType.Input)
        AddHandler _iocbInputs.ItemChanged, AddressOf ItemWasChanged
      End If
      If _iocbOutputs Is Nothing Then
        _iocbOutputs = New IOCBList(Me, Enums.IOCBType.Output)
        AddHandler _iocbOutputs.ItemChanged, AddressOf ItemWasChanged
      End If
      If _iocbRules Is Nothing Then
        _iocbRules = New IOCBRuleList(Me)
        AddHandler _iocbRules.ItemChanged, AddressOf ItemWasChanged
      End If
    End If
    If PanelType <> Enums.PanelType.CA100 AndAlso
       PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN AndAlso
       _ioRules Is Nothing Then
      _ioRules = New IORuleList(Me)
      AddHandler _ioRules.CollectionChanged, AddressOf CollectionWasChanged
      AddHandler _ioRules.ItemChanged, AddressOf ItemWasChanged
    End If
    If _readers Is Nothing Then
      _readers = New ReaderList(Me)
      AddHandler _readers.ItemChanged, AddressOf ItemWasChanged
    End If
    ' Reading each property runs its loader, and the result is stored back in the field.
    _antiPassback = AntiPassbackSettings
    _invalidCredentialOutput = InvalidCredentialOutput
    _keypadDuressOutput = KeypadDuressOutput
    _powerFailureOutput = PowerFailureOutput
    _tamperOutput = TamperOutput
    'Force the loading of the door group access levels.
    DirectCast(Parent, Site).LoadDoorGroupAccessLevels()
    ' Loading may raise change events, so the modified flag is restored.
    _wasModified = previousWasModified
  End Sub

  ''' <summary>Allows all doors to be locked or unlocked depending on if the reader is present or not, until unlocked.</summary>
  ''' <param name="UnlockAll">If <see langword="True"/>, unlock all doors. 
  ''' Otherwise, door relays resume their normal state specified by their door group or rule.</param>
  Public Sub DoorArmedStatusAll(ByVal UnlockAll As Boolean)

    Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
    ' Without a ValvivioPrincipal on the thread the call returns without doing anything.
    If principal Is Nothing Then Exit Sub

    ' Unlocking all doors needs CanDisarm; returning them to normal needs CanArm.
    If UnlockAll Then
      If Not principal.IsInRole("CanDisarm") Then
        Throw New SecurityException(Utils.GetResource("CanDisarm"))
      End If
    Else
      If Not principal.IsInRole("CanArm") Then
        Throw New SecurityException(Utils.GetResource("CanArm"))
      End If
    End If

    'Check for connectivity.
    If DatabaseState.CanConnect Then
      'Create the package for the site.
      Comms.CreateDoorArmedStatusAllPackage(Me, UnlockAll)
      ' The audit record is saved only together with the package, when the database is
      ' reachable.
      Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Upload, Utils.GetEnumResource(If(UnlockAll, Enums.PackageType.DoorsUnlockAll, Enums.PackageType.DoorsNormalAll)), New List(Of Object)(New Object() {Me}), DirectCast(Parent, Site))
      transaction.Save()
    End If

  End Sub

  ''' <summary>Allows all input relays to be locked until unlocked.</summary>
  ''' <param name="Normal">If <see langword="True"/>, set all input relays to normal.
  ''' If <see langword="False"/>, disables all the inputs.</param>
  Public Sub InputArmedStatusAll(ByVal Normal As Boolean)

    Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
    If principal Is Nothing Then Exit Sub

    ' Returning inputs to normal needs CanArm; disabling them needs CanDisarm. The package is
    ' queued without a database check and without an audit record.
    If Normal Then
      If Not principal.IsInRole("CanArm") Then
        Throw New SecurityException(Utils.GetResource("CanArm"))
      End If
    Else
      If Not principal.IsInRole("CanDisarm") Then
        Throw New SecurityException(Utils.GetResource("CanDisarm"))
      End If
    End If

    'Create the package for the site.
    Comms.CreateInputArmedStatusAllPackage(Me, Normal)

  End Sub

  ''' <summary>Turns on/off all output relays all the time.</summary>
  ''' <param name="AllOn">If <see langword="True"/>, set all output relays on all the time.
  ''' If <see langword="False"/>, return the relays to their normal state specified by their rule or their assigned access level.</param>
  Public Sub FlipAuxOutputRelayAll(ByVal AllOn As Boolean)

    Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
    If principal Is Nothing Then Exit Sub

    ' Turning all outputs on needs CanArm; returning them to normal needs CanDisarm.
    If AllOn Then
      If Not principal.IsInRole("CanArm") Then
        Throw New SecurityException(Utils.GetResource("CanArm"))
      End If
    Else
      If Not principal.IsInRole("CanDisarm") Then
        Throw New SecurityException(Utils.GetResource("CanDisarm"))
      End If
    End If

    'Create the package for the panel.
    Comms.CreateAuxOutputFlipAllPackage(Me, AllOn)

  End Sub

  ''' <summary>Turns all IOCB inputs or outputs on or returns them to their normal state.</summary>
  ''' <param name="Output">If <see langword="True"/>, toggle the IOCB outputs; otherwise, toggle the IOCB inputs.</param>
  ''' <param name="AllOn">If <see langword="True"/>, turn all of them on.
  ''' If <see langword="False"/>, return them to their normal state.</param>
  Public Sub IOCBToggleAll(ByVal Output As Boolean, ByVal AllOn As Boolean)

    Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
    If principal Is Nothing Then Exit Sub

    If AllOn Then
      If Not principal.IsInRole("CanArm") Then
        Throw New SecurityException(Utils.GetResource("CanArm"))
      End If
    Else
      If Not principal.IsInRole("CanDisarm") Then
        Throw New SecurityException(Utils.GetResource("CanDisarm"))
      End If
    End If

    'Create the package for the panel.
    Comms.CreateIOCBToggleAllPackage(Me, Output, AllOn)

  End Sub

  ''' <summary>Uploads this <see cref="Panel"/> object.</summary>
  Public Overrides Sub PanelUpload(ByVal type As Enums.UploadType)

    Dim transaction As SystemTransaction

    ' Only the Master or Administrator roles may upload.
    If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso
       Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
      Throw New Security.SecurityException
    End If

    If DatabaseState.CanConnect Then
      ' FullUpload queues all three package groups; each other upload type queues only its own
      ' group. One audit record is saved per call, whatever the type.
      If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.HardwareSettingsUpload Then
        Comms.CreateNewPanelPasswordPackage(Me)
        Comms.CreateAntiPassbackPackage(Me)
        Comms.CreateAssignTZToOutputsPackage(Me)
        Comms.CreateAuxInputPackage(Me)
        Comms.CreateAuxOutputPackage(Me)
        Comms.CreateAssignTZToReadersPackage(Me)
        Comms.CreateReaderPackage(Me)
        Comms.CreateAssignTZToDoorsPackage(Me)
        Comms.CreateDoorPackage(Me)
        Comms.CreateDoorAlarmsPackage(Me)
        Comms.CreateDualCustodyPackage(Me)
        Comms.CreateAssignTZToInputsPackage(Me)
        Comms.CreateInputsAssignedOutputsPackage(Me)
        Comms.CreateIOCBTimerPackage(Me)
        Comms.CreateAssignTZToIOCBPackage(Me)
        Comms.CreateIOCBRulePackage(Me)
        Comms.CreateFirmwareVersionPackage(Me)
        Comms.CreateIORulePackage(Me)
        Comms.CreateACUDefaultOutputsPackage(Me)
        Comms.CreateGroupAccessLevelPanelPackage(Me)
        Comms.CreateResetAntiPassbackTimePackage(Me)
        Comms.CreateSyncClock(Me)
        Comms.CreateRNIPChangePackage(Me)
      End If
      If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.SchedulesUpload Then
        Comms.CreateTimeZonePanelPackage(Me)
        Comms.CreateHolidayPackage(Me)
      End If
      If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.AllCredentialsUpload Then
        Comms.CreatePeopleAllPanelPackage(Me)
      End If
      transaction = New SystemTransaction(Enums.SystemTransactionType.Upload, Utils.GetEnumResource(type), New List(Of Object)(New Object() {Me}), DirectCast(Parent, Site))
      transaction.Save()
    End If

  End Sub

  ''' <summary>
  ''' Queues the clock package and saves an audit record without a role or connectivity check.
  ''' </summary>
  Public Overrides Sub SyncClock()
    Comms.CreateSyncClock(Me)
    Dim transaction = New SystemTransaction(Enums.SystemTransactionType.Upload, "Sync Clock", New List(Of Object)(New Object() {Me}), DirectCast(Parent, Site))
    transaction.Save()
  End Sub

  ''' <summary>Creates the package to refresh the door status.</summary>
  Public Sub RefreshDoorStatus()
    If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-DoorStatus") Then
      Throw New Security.SecurityException
    End If
    Comms.CreateDoorStatusPackage(Me)
  End Sub

  ''' <summary>Creates the package to refresh the input status.</summary>
  Public Sub RefreshInputStatus()
    If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-InputStatus") Then
      Throw New Security.SecurityException
    End If
    Comms.CreateInputStatusPackage(Me)
  End Sub

  ''' <summary>Creates the package to refresh the output status.</summary>
  Public Sub RefreshAuxiliaryOutputStatus()
    If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-OutputStatus") Then
      Throw New Security.SecurityException
    End If
    Comms.CreateAuxOutStatusPackage(Me)
  End Sub

  ''' <summary>Creates the package to refresh the IOCB input status.</summary>
  Public Sub RefreshIOCBInputStatus()
    If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-IOCBInputStatus") Then
      Throw New Security.SecurityException
    End If
    Comms.CreateIOCBInputStatusPackage(Me)
  End Sub

  ''' <summary>Creates the package to refresh the IOCB output status.</summary>
  Public Sub RefreshIOCBOutputStatus()
    If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-IOCBOutputStatus") Then
      Throw New Security.SecurityException
    End If
    Comms.CreateIOCBOutputStatusPackage(Me)
  End Sub

  Public Sub RefreshTimeZoneStatusList()
    If _timeZonesStatus IsNot Nothing Then
      _timeZonesStatus.RefreshStatus()
    End If
  End Sub

  ''' <summary>
  ''' Children are deleted before the ACU row, and the ACU row before the anti-passback settings
  ''' whose ID it holds. The base panel row goes last. The door group access level rows are kept
  ''' in _dgalRows so AcceptChanges can accept them after the save.
  ''' </summary>
  Private Sub DeleteACU()

    'Delete the DoorGroupAccessLevel row.
    _dgalRows = CType(Me.Parent, Site).DeleteDoorGroupAccessLevels(Me)

    'Delete all AuxiliaryOutput objects belonging to this ACU object.
    'Delete all Reader objects belonging to this ACU object.
    'Delete all Door objects belonging to this ACU object.
    'Delete all Input objects belonging to this ACU object.
    'Delete all TimeZoneStatus objects belonging to this ACU object.
    If _auxiliaryOutputs IsNot Nothing Then
      _auxiliaryOutputs.DeleteAllItems()
    End If
    If _readers IsNot Nothing Then
      _readers.DeleteAllItems()
    End If
    If _doors IsNot Nothing Then
      _doors.DeleteAllItems()
    End If
    If _inputs IsNot Nothing Then
      _inputs.DeleteAllItems()
    End If
    If _timeZonesStatus IsNot Nothing Then
      _timeZonesStatus.DeleteAllItems()
    End If

    ' IOCB rules are deleted before the IOCB inputs and outputs, which only these panel types
    ' have.
    If PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA200 AndAlso
       PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN Then
      'Delete all IOCBRule objects belonging to this ACU object.
      'Delete all IOCB objects belonging to this ACU object.
      If _iocbRules IsNot Nothing Then
        _iocbRules.DeleteAllItems()
      End If
      If _iocbInputs IsNot Nothing Then
        _iocbInputs.DeleteAllItems()
      End If
      If _iocbOutputs IsNot Nothing Then
        _iocbOutputs.DeleteAllItems()
      End If
    End If

    If PanelType <> Enums.PanelType.CA100 AndAlso PanelType <> Enums.PanelType.CA8WLS AndAlso PanelType <> Enums.PanelType.CA150WLN AndAlso
       _ioRules IsNot Nothing Then
      'Delete all IORule objects belonging to this ACU object.
      _ioRules.DeleteAllItems()
    End If

    'Delete the ACU row.
    DAL.ACU.Delete(_rowACU)

    'Delete the AntiPassback object.
    If _antiPassback IsNot Nothing Then
      _antiPassback.Delete()
    End If

    ' The deletion record is created once; a repeated call keeps the first one.
    If _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, DirectCast(Parent, Site), String.Empty, String.Empty)
    End If

    'Delete the row associated with this Panel object.
    MyBase.Delete()

  End Sub

  ''' <summary>Raises the <see cref="PropertyChanged"/> events to inform the user interface that the properties of this 
  ''' <see cref="ACU"/> have changed.</summary>
  Protected Overrides Sub RaisePropertyChangedEvents()
    ' Cached outputs are cleared before the events, so handlers reading these properties get the
    ' objects matching the current row IDs.
    MyBase.RaisePropertyChangedEvents()
    _invalidCredentialOutput = Nothing
    _keypadDuressOutput = Nothing
    _powerFailureOutput = Nothing
    _tamperOutput = Nothing
    OnPropertyChanged(AntiPassbackSettingsEventArgs)
    OnPropertyChanged(GlobalIODoorAlarmTrippedEventArgs)
    OnPropertyChanged(GlobalIODoorHeldOpenEventArgs)
    OnPropertyChanged(InvalidCredentialOutputEventArgs)
    OnPropertyChanged(KeypadDuressOutputEventArgs)
    OnPropertyChanged(PowerFailureDelayEventArgs)
    OnPropertyChanged(PowerFailureOutputEventArgs)
    OnPropertyChanged(TamperOutputEventArgs)
  End Sub

  ''' <summary>Handles a property changed event as well as setting the <see cref="ACU._wasModified"/> flag when a property has 
  ''' been updated.</summary>
  Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    ' Names are matched by substring, so any property whose name contains one of these words
    ' never marks the panel as modified. For example, any name containing "Status" or "Master"
    ' is ignored wherever the word appears. Changes raised while IsRefreshing is set are ignored
    ' too, so reloading from the database does not count as a user edit.
    If (Not e.PropertyName.Contains("Status") And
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
        Not e.PropertyName.Contains("LockDownStatus") And
        Not e.PropertyName.Contains("IOCBTest") And
        Not e.PropertyName.Contains("Master") And
        Not e.PropertyName.Contains("DIPSwitch") And
        Not e.PropertyName.Contains("ModelType")) AndAlso
       Not e.PropertyName.Contains("LastRefreshed") AndAlso
       Not e.PropertyName.Contains("SignalStrength") AndAlso
       Not e.PropertyName.Contains("LockDownStatus") AndAlso
       Not e.PropertyName.Contains("NetworkStatus") AndAlso
       Not e.PropertyName.Contains("Dirty") AndAlso
       Not IsRefreshing Then
      _wasModified = True
    End If
  End Sub

  ''' <summary>Sets the <see cref="ACU._wasModified"/> flag when a collection has been changed.</summary>
  Private Sub CollectionWasChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
    ' Changes to the time zone status list never mark the panel as modified, and neither do
    ' changes made during a refresh.
    If Not TypeOf sender Is TimeZoneStatusList AndAlso Not IsRefreshing Then
      _wasModified = True
    End If
  End Sub

  ''' <summary>Sets the <see cref="ACU._wasModified"/> flag when a child object has been modified.</summary>
  Private Sub ItemWasChanged(ByVal sender As Object)
    ' Child changes made during a refresh are ignored.
    If Not IsRefreshing Then
      _wasModified = True
      If TypeOf sender Is Reader Then
        Dim atLeastOneHasAntiPassback As Boolean = False
        For Each r In _readers
          If r.AntiPassback Then
            atLeastOneHasAntiPassback = True
            Exit For
          End If
        Next
        ' When no reader still uses anti-passback, pending edits to the anti-passback settings
        ' are discarded so they are not saved.
        If Not atLeastOneHasAntiPassback And Not _antiPassback Is Nothing Then
          'No reader uses anti-passback, so discard the changes to the anti-passback settings.
          Me.AntiPassbackSettings.RejectChanges()
        End If
      End If
    End If
  End Sub

  ''' <summary>Handles the <see cref="DAL.ACU.ACURemovedFromDatabase"/> event raised when the ACU does not refresh. 
  ''' Swaps the old <see cref="ACU._rowACU"/> row with the new row corresponding to the ACU created when it was modified.</summary>
  ''' <param name="r"><see cref="DataRow"/> from the <see cref="ACU"/> table of the database 
  ''' corresponding to the ACU that was deleted.</param>
  Private Sub ModifiedRowDeleted(ByVal r As DataRow)
    ' The event is raised for any ACU row, so only the row whose Panel_ID matches this panel is
    ' taken over. The old row is removed from its table and the new one becomes the ACU row. The
    ' doors then add their modified reader lists to the database.
    If Equals(r("Panel_ID"), ID) Then
      _rowACU.Table.Rows.Remove(_rowACU)
      _rowACU = r
      If _doors IsNot Nothing Then
        _doors.AddModifiedReaderListsToDatabase()
      End If
    End If
  End Sub

#End Region

End Class
