' Exposes one panel's configuration row and status row as bindable properties. Getters read the
' inherited _row and StatusRow; setters validate, record the old value in _propertyHistory and
' raise PropertyChanged. Edits build up until Save, which writes the row inside the caller's
' transaction and queues server packages for the panel. AcceptChanges or RejectChanges must follow
' Save to clear the change flags, the queued package rows and any licenses held. Action methods
' leave the row alone and queue requests through Comms, several behind role checks on the thread
' principal. RefreshPanel and CheckForChanges compare row versions to decide whether to re-raise
' notifications.
Imports System.ComponentModel
Imports System.Text
Imports System.Security
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization

<KnownType(GetType(ICU))> _
<DataContract()> _
<KnownType(GetType(ECU))> _
<KnownType(GetType(ACU))> _
Public MustInherit Class Panel
    Inherits Device

    ''' <summary>
    ''' Row version last seen by CheckForChanges; it changes only when OriginalRowVersion moves past
    ''' it.
    ''' </summary>
    Private _currentRowVersion As Long
    Private _panelCommunications As PanelCommunication
    ''' <summary>
    ''' Created on first read of Packages, so panels that never ask for it never build the list.
    ''' </summary>
    Private _pendingPackages As PendingPackagesList
    ''' <summary>
    ''' Latches to True once the row is found deleted in the database, either from its Deleted
    ''' column or from the PanelDeletedFromDatabase event. Only AcceptChanges resets it.
    ''' </summary>
    Private _rowWasDeletedInDatabase As Boolean = False
    ''' <summary>
    ''' Server package rows built by Save for this panel. Kept until AcceptChanges or RejectChanges
    ''' so those calls can accept or reject the same rows.
    ''' </summary>
    Private _commsPanelRow As List(Of DataRow)
    ''' <summary>
    ''' Set by the RegionalTimeZone setter and by the new-panel constructor; Save reads it to decide
    ''' whether to queue a clock-sync package.
    ''' </summary>
    Private _regionalTimeZoneChanged As Boolean = False
    ''' <summary>
    ''' Snapshot of Password taken at load and after each AcceptChanges. Save writes it to the
    ''' OldPassword column when the password changed.
    ''' </summary>
    Private _oldPassword As String
    Private _passwordChanged As Boolean = False
    ''' <summary>
    ''' Raised by RejectChanges only when the row is detached, that is, a panel that was never
    ''' saved, so the owner can drop it.
    ''' </summary>
    Friend Event RejectPanelChanges(ByVal sender As Panel)
    Private _j18 As String
    Private _j16 As String
    Private _j3 As String
    Private _PCBBoardID As String
    Private _PCBBoardRevision As String
    Private _FPGACodeRevision As String
    Private _iocbTest As String
    Private _master As String
    Private _modelType As Enums.ModelTypes
    Private _DIPSwitch As Boolean
    Private _jumpersLastUpdated As Date
    Private _panelTime As DateTime
    Protected _reverseNetworkLicense As AssignableReverseNetworkLicense
    Protected _enterpriseLockoutLicense As AssignableEnterpriseLicense

    Public MustOverride Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
    Public MustOverride Sub PanelUpload(ByVal type As Enums.UploadType)
    Public MustOverride Sub SyncClock()

    ''' <summary>
    ''' Once True, stays True without touching the row again. Otherwise it checks the Deleted
    ''' column, but only on a row that is neither detached nor deleted, because reading columns of a
    ''' deleted row throws.
    ''' </summary>
    Protected ReadOnly Property RowWasDeletedInDatabase() As Boolean
        Get
            If Not _rowWasDeletedInDatabase Then
                If (Not (_row.RowState = DataRowState.Detached) And Not (_row.RowState = DataRowState.Deleted)) AndAlso _
                    CBool(_row("Deleted")) Then
                    _rowWasDeletedInDatabase = True
                End If
            End If
            Return _rowWasDeletedInDatabase
        End Get
    End Property

#Region "Read/Write Properties and Events"

    Private _panelType As Enums.PanelType

    ''' <summary>
    ''' AKA SubType
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DataMember(Name:="Type", Order:=1)> _
    Public Property PanelType() As Enums.PanelType
        Get
            Return _panelType
        End Get
        Private Set(ByVal value As Enums.PanelType)
        End Set
    End Property

    <StringLength(10, ErrorMessageResourceName:="LengthFirmwareVersion", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property FirmwareVersion() As String
        Get
            ' A deleted row or a DBNull column yields an empty string, so bindings never receive
            ' DBNull.
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("FirmwareVersion")), String.Empty, _row("FirmwareVersion"))
        End Get
        Set(ByVal value As String)
            ' The StringLength attribute above caps the value at 10 characters; Validator throws
            ' ValidationException before the row is touched.
            Validator.ValidateProperty(value, FirmwareVersionValidationContext)
            _row("FirmwareVersion") = value
            OnPropertyChanged(FirmwareVersionEventArgs)
        End Set
    End Property

    Public ReadOnly Property OldPassword() As String
        Get
            ' Written only by Save, as the password snapshot, when the password has changed.
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("OldPassword")), _row("OldPassword"), String.Empty)
        End Get
    End Property

    <StringLength(8, ErrorMessageResourceName:="LengthPanelPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    <Required(ErrorMessageResourceName:="RequiredPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Password() As String
        Get
            ' An empty string here can mean either a deleted row or a DBNull column.
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("Password")), _row("Password"), String.Empty)
        End Get
        Set(ByVal value As String)
            ' Required plus StringLength(8) means an empty or over-8-character value throws here,
            ' before history or row change.
            Validator.ValidateProperty(value, PasswordValidationContext)
            ' Records the value before the change so the history can be replayed or cleared by
            ' AcceptChanges and RejectChanges.
            _propertyHistory.Add("Password", Password, Me, True, String.Empty, False, Nothing)
            _row("Password") = value
            ' Tells Save to copy the pre-edit snapshot into OldPassword. For example, loaded as
            ' "ABC" and set to "XYZ", the saved row holds Password "XYZ" and OldPassword "ABC".
            _passwordChanged = True
            OnPropertyChanged(PasswordEventArgs)
        End Set
    End Property

    Public Property RegionalTimeZone() As TimeZoneInfo
        Get
            If _row.RowState = DataRowState.Deleted OrElse _
                IsDBNull(_row("RegionalTimeZone")) Then
                Return Nothing
            End If
            ' The column stores a TimeZoneInfo.Id; an id unknown on this machine makes
            ' FindSystemTimeZoneById throw TimeZoneNotFoundException.
            Return TimeZoneInfo.FindSystemTimeZoneById(CStr(_row("RegionalTimeZone")))
        End Get
        Set(ByVal value As TimeZoneInfo)
            _propertyHistory.Add("RegionalTimeZone", RegionalTimeZone, Me, False, "", True, Nothing)
            ' Only the Id is stored, so passing Nothing fails here with a NullReferenceException
            ' after the history entry is already added.
            _row("RegionalTimeZone") = value.Id
            ' Makes the next Save of an enabled panel that passes the ACU/ECU check queue a
            ' clock-sync package.
            _regionalTimeZoneChanged = True
            OnPropertyChanged(RegionalTimeZoneEventArgs)
        End Set
    End Property

    <DataMember(Name:="SerialNumber", Order:=0)> _
    Public Property SerialNumber() As String
        Get
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("SerialNumber")), String.Empty, _row("SerialNumber"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, SerialNumberValidationContext)
            ' Uppercasing comes after the annotation check and before the format checks, so
            ' "bxy1234" is stored as "BXY1234".
            If Not String.IsNullOrWhiteSpace(value) Then
                value = value.ToUpper
            End If
            ' The five panel types named here skip the format and first-letter rules; they still
            ' get the uniqueness check below.
            If PanelType <> Enums.PanelType.DSCPC1616 AndAlso PanelType <> Enums.PanelType.DSCPC1832 AndAlso PanelType <> Enums.PanelType.DSCPC1864 AndAlso PanelType <> Enums.PanelType.DSCMaxsys AndAlso PanelType <> Enums.PanelType.DMPXR550 Then
                If String.IsNullOrWhiteSpace(value) OrElse String.IsNullOrEmpty(value) Then
                    Throw New ArgumentNullException(Nothing, GetResource("ProvideSerialNumber"))
                End If
                ' Exactly three letters then four digits, anchored at both ends, so "BXY1234"
                ' passes and "BXY12345" or "BX1234" fail.
                Dim formatRegPattern As String = "^[a-zA-Z]{3}\d{4}$"
                Dim sneRegEx As New Text.RegularExpressions.Regex(formatRegPattern)

                If Not sneRegEx.IsMatch(value) Then
                    Throw New ArgumentException(GetResource("SerialNumberInvalidFormat"))
                End If

                Dim expectedFirstChar As Char

                ' The first letter is fixed by panel type, for example CA4000 needs "B" and EC2000
                ' needs "F". A type absent from this list leaves expectedFirstChar at its default
                ' character, which no value matching the pattern can start with, so such a type
                ' rejects every serial.
                Select Case PanelType
                    Case Enums.PanelType.CA8000
                        expectedFirstChar = "A"c
                    Case Enums.PanelType.CA4000
                        expectedFirstChar = "B"c
                    Case Enums.PanelType.CA200
                        expectedFirstChar = "C"c
                    Case Enums.PanelType.CA100
                        expectedFirstChar = "D"c
                    Case Enums.PanelType.EC1000
                        expectedFirstChar = "E"c
                    Case Enums.PanelType.EC2000
                        expectedFirstChar = "F"c
                    Case Enums.PanelType.CA8WLS
                        expectedFirstChar = "G"c
                    Case Enums.PanelType.CA150WLN
                        expectedFirstChar = "H"c
                    Case Enums.PanelType.CA150EVKX
                        expectedFirstChar = "I"c
                End Select
                If value(0) <> expectedFirstChar Then
                    Throw New ArgumentException(GetResource("SerialNumberInvalid"))
                End If
            End If
            ' Asks the data layer, passing this panel's ID, whether the serial is already in use.
            ' The check is skipped for blank values allowed by the exempt types.
            If Not String.IsNullOrWhiteSpace(value) AndAlso DAL.Panel.SerialNumberExists(value, ID) Then
                Throw New ArgumentException(GetResource("SerialNumberExists"))
            End If
            ' History and row are written only after every check has passed, so a rejected serial
            ' leaves both unchanged.
            _propertyHistory.Add("SerialNumber", SerialNumber, Me, False, "", True, Nothing)
            _row("SerialNumber") = value
            OnPropertyChanged(SerialNumberEventArgs)
        End Set
    End Property

    Public Overrides Property Status() As [Enum]
        Get
            ' Falls back to Disabled when the panel row is deleted or the status row is missing,
            ' deleted or detached.
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted AndAlso StatusRow.RowState <> DataRowState.Detached Then
                Return CType(StatusRow("Status"), Enums.PanelStatus)
            Else
                Return Enums.PanelStatus.Disabled
            End If
        End Get
        Set(ByVal value As [Enum])
            _propertyHistory.Add("Status", Status, Me, False, "", True, Nothing)
            ' Unlike the getter, this writes StatusRow without checking it, so it needs a live
            ' status row.
            StatusRow("Status") = value
            ' Marks the concrete subclass modified so Save's WasModified test lets the status
            ' change through.
            UserChangedStatus()
            OnPropertyChanged(StatusEventArgs)
        End Set
    End Property

#End Region

    Public ReadOnly Property Communication() As PanelCommunication
        Get
            Return _panelCommunications
        End Get
    End Property

    Public ReadOnly Property Packages() As PendingPackagesList
        Get
            If _pendingPackages Is Nothing Then
                _pendingPackages = New PendingPackagesList(Me)
            End If
            Return _pendingPackages
        End Get
    End Property

    ''' <summary>
    ''' True for an ACU with a reader that checks anti-passback.
    ''' </summary>
    Public ReadOnly Property AntiPassBackEnabled() As Boolean
        Get
            ' Always False for panel types other than ACU, and for an ACU whose Readers is
            ' Nothing.
            Return TypeOf Me Is ACU AndAlso CType(Me, ACU).Readers IsNot Nothing AndAlso CType(Me, ACU).Readers.Any(Function(r) r.AntiPassback)
        End Get
    End Property

    Public ReadOnly Property ExtendedMemory() As Boolean
        Get
            ' Read without a DBNull check, so the column must hold a value.
            Return CBool(_row("ExtendedMemory"))
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            ' Data-error indexer: returns an empty string when the named property is valid, or the
            ' message to show.
            Dim errorMessage As String = String.Empty
            Select Case propertyName
                ' Only these names get panel-specific checks; every other name goes to the base
                ' indexer.
                Case "PanelType", "FirmwareVersion", "LastPolled", "OldPassword", "Password", "SerialNumber", "Status", "Communication"
                    Try
                        Dim validationResults As New List(Of ValidationResult)()
                        Dim vc As New ValidationContext(Me, Nothing, Nothing)
                        vc.MemberName = propertyName
                        ' Reads the property by name through late binding and checks its data
                        ' annotations, collecting all messages line by line.
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), vc, validationResults)
                        If (validationResults.Count > 0) Then
                            Dim sb As New StringBuilder()

                            For Each validationResult As ValidationResult In validationResults
                                sb.AppendLine(validationResult.ErrorMessage)
                            Next

                            errorMessage = sb.ToString()
                        End If
                    Catch ex As ArgumentException
                    End Try


                    ' Annotation errors win; the panel-type rules below run only when the
                    ' annotations pass.
                    If Not String.IsNullOrEmpty(errorMessage) Then Return errorMessage
                    ' Repeats the SerialNumber setter's rules as messages instead of exceptions.
                    ' Each later failure overwrites the earlier one, so only the last failing rule
                    ' is reported. For example, an empty serial on a CA100 first sets
                    ' ProvideSerialNumber, then the pattern check replaces it with
                    ' SerialNumberInvalidFormat, and the first-letter check is skipped because the
                    ' serial is empty.
                    Select Case propertyName
                        Case "SerialNumber"
                            If PanelType <> Enums.PanelType.DSCPC1616 AndAlso PanelType <> Enums.PanelType.DSCPC1832 AndAlso PanelType <> Enums.PanelType.DSCPC1864 AndAlso PanelType <> Enums.PanelType.DSCMaxsys AndAlso PanelType <> Enums.PanelType.DMPXR550 Then
                                If String.IsNullOrWhiteSpace(SerialNumber) OrElse String.IsNullOrEmpty(SerialNumber) Then
                                    errorMessage = GetResource("ProvideSerialNumber")
                                End If
                                Dim formatRegPattern As String = "^[a-zA-Z]{3}\d{4}$"
                                Dim sneRegEx As New Text.RegularExpressions.Regex(formatRegPattern)

                                If Not (sneRegEx.IsMatch(SerialNumber)) Then
                                    errorMessage = GetResource("SerialNumberInvalidFormat")
                                End If

                                Dim expectedFirstChar As Char

                                Select Case PanelType
                                    Case Enums.PanelType.CA8000
                                        expectedFirstChar = "A"c
                                    Case Enums.PanelType.CA4000
                                        expectedFirstChar = "B"c
                                    Case Enums.PanelType.CA200
                                        expectedFirstChar = "C"c
                                    Case Enums.PanelType.CA100
                                        expectedFirstChar = "D"c
                                    Case Enums.PanelType.EC1000
                                        expectedFirstChar = "E"c
                                    Case Enums.PanelType.EC2000
                                        expectedFirstChar = "F"c
                                    Case Enums.PanelType.CA8WLS
                                        expectedFirstChar = "G"c
                                    Case Enums.PanelType.CA150WLN
                                        expectedFirstChar = "H"c
                                    Case Enums.PanelType.CA150EVKX
                                        expectedFirstChar = "I"c
                                End Select
                                If Not String.IsNullOrEmpty(SerialNumber) AndAlso SerialNumber(0) <> expectedFirstChar Then
                                    errorMessage = GetResource("SerialNumberInvalid")
                                End If
                            End If
                            If Not String.IsNullOrWhiteSpace(SerialNumber) AndAlso DAL.Panel.SerialNumberExists(SerialNumber, ID) Then
                                errorMessage = GetResource("SerialNumberExists")
                            End If
                    End Select
                Case Else
                    ' Delegates names not handled here to the base class.
                    errorMessage = MyBase.Item(propertyName)
            End Select

            Return errorMessage
        End Get
    End Property

    Public Property ReaderJumpers() As Enums.ReaderJumpers
        Get
            ' Stored as the enum's numeric value; the new-panel constructor starts it at 0.
            Return CType(_row("ReaderJumpers"), Enums.ReaderJumpers)
        End Get
        Set(ByVal value As Enums.ReaderJumpers)
            _propertyHistory.Add("ReaderJumpers", ReaderJumpers, Me, False, "", True, Nothing)
            _row("ReaderJumpers") = value
            OnPropertyChanged(ReaderJumpersEventArgs)
        End Set
    End Property

    Public Property IOCBComms() As Boolean
        Get
            Return CBool(_row("IOCBComms"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("IOCBComms", IOCBComms, Me, False, "", True, Nothing)
            _row("IOCBComms") = value
            OnPropertyChanged(IOCBCommsEventArgs)
        End Set
    End Property

    Public Property CardCountdown() As Boolean
        Get
            Return CBool(_row("CardCountdown"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("CardCountdown", CardCountdown, Me, False, "", True, Nothing)
            _row("CardCountdown") = value
            OnPropertyChanged(CardCountdownEventArgs)
        End Set
    End Property

    Public Property LockdownLED() As Boolean
        Get
            Return CBool(_row("LockdownLED"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("LockdownLED", LockdownLED, Me, False, "", True, Nothing)
            _row("LockdownLED") = value
            OnPropertyChanged(LockdownLEDEventArgs)
        End Set
    End Property

    Public Property ReaderLED() As Boolean
        Get
            Return CBool(_row("ReaderLED"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("ReaderLED", ReaderLED, Me, False, "", True, Nothing)
            _row("ReaderLED") = value
            OnPropertyChanged(ReaderLEDEventArgs)
        End Set
    End Property

    Public Property ExtendedEntryRelay() As Boolean
        Get
            Return CBool(_row("ExtendedEntryRelay"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("ExtendedEntryRelay", ExtendedEntryRelay, Me, False, "", True, Nothing)
            _row("ExtendedEntryRelay") = value
            OnPropertyChanged(ExtendedEntryRelayEventArgs)
        End Set
    End Property

    Public Property CardLockoutSkip() As Boolean
        Get
            Return CBool(_row("CardLockoutSkip"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("CardLockoutSkip", CardLockoutSkip, Me, False, "", True, Nothing)
            _row("CardLockoutSkip") = value
            OnPropertyChanged(CardLockoutSkipEventArgs)
        End Set
    End Property
    Public Property SupervisionMode() As Enums.SupervisionMode
        Get
            ' The column is converted to Integer first, then cast to the enum, so the stored
            ' number must fit in an Integer.
            Return CType(CInt(_row("SupervisionMode")), Enums.SupervisionMode)
        End Get
        Set(ByVal value As Enums.SupervisionMode)
            _propertyHistory.Add("SupervisionMode", SupervisionMode, Me, False, "", True, Nothing)
            _row("SupervisionMode") = value
            OnPropertyChanged(SupervisionModeEventArgs)
        End Set
    End Property

#Region "Jumper Settings"

    ''' <summary>
    ''' The jumper fields from here down are read-only and change only when RefreshJumperSettings
    ''' reloads them.
    ''' </summary>
    Public ReadOnly Property J18() As String
        Get
            Return _j18
        End Get
    End Property

    Public ReadOnly Property J16() As String
        Get
            Return _j16
        End Get
    End Property

    Public ReadOnly Property J3() As String
        Get
            Return _j3
        End Get
    End Property

    ''' <summary>
    ''' Decodes the first four characters of the stored result, one per card: "P" means passed,
    ''' anything else or a missing character means failed. For example, "PPFP" gives cards 1, 2 and
    ''' 4 passed and card 3 failed, joined by newlines with none after the last.
    ''' </summary>
    Public ReadOnly Property IOCBTest() As String
        Get
            If _iocbTest IsNot Nothing Then
                Dim iocbResults As String = Nothing
                For i As Integer = 1 To 4
                    iocbResults &= String.Format("{0} {1} - {2}", GetResource("IOCBCard"), i, If(Mid$(_iocbTest, i, 1) = "P", GetResource("Passed"), GetResource("Failed"))) & If(i < 4, Environment.NewLine, String.Empty)
                Next
                Return iocbResults
            End If
            ' Nothing, rather than an empty string, means no test result has been loaded.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DIPSwitch() As Boolean
        Get
            Return _DIPSwitch
        End Get
    End Property

    Public ReadOnly Property PanelTime() As DateTime
        Get
            Return _panelTime
        End Get
    End Property

    Public ReadOnly Property JumpersLastUpdated() As Date
        Get
            ' The field holds UTC; it is converted to local display time on every read.
            Return ConvertDateFromUTCDate(_jumpersLastUpdated)

        End Get
    End Property

    Public ReadOnly Property PCBBoardID() As String
        Get
            Return _PCBBoardID
        End Get
    End Property

    Public ReadOnly Property ModelType() As Enums.ModelTypes
        Get
            Return _modelType
        End Get
    End Property

    Public ReadOnly Property PCBBoardRevision() As String
        Get
            Return _PCBBoardRevision
        End Get
    End Property

    Public ReadOnly Property FPGACodeRevision() As String
        Get
            Return _FPGACodeRevision
        End Get
    End Property

    Public ReadOnly Property Master() As String
        Get
            Return _master
        End Get
    End Property

#End Region

    Public ReadOnly Property ActiveCardCount() As Integer
        Get
            If StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                ' Returns 0 when the status row is missing or deleted, so a missing row cannot be
                ' told apart from a zero count.
                Return CInt(StatusRow("DefaultArmedStatus"))
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property InactiveCardCount() As Integer
        Get
            If StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                Return CInt(StatusRow("TroubleStatus"))
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property ReaderDiagnostics()
        Get
            ' Reader diagnostics are refused for ICU panels; other panel types read alarms through
            ' DAL.ReaderDiag.
            If TypeOf Me Is ICU Then Throw New InvalidOperationException("You cannot retrieve reader diagonostics from an intrusion panel")
            Return DAL.ReaderDiag.GetReaderDiagAlarms(Me)
        End Get
    End Property

#Region "Panel Status"

    ''' <summary>
    ''' Last Connection with panel in UTC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastPolled() As Date?
        Get
            Dim returnValue As Date
            ' Reads StatusRow without a null check, so the status row must exist. A DBNull value
            ' comes back as Date.MinValue, not Nothing.
            If IsDBNull(StatusRow("LastPolled")) Then
                returnValue = Date.MinValue
            Else
                returnValue = ConvertDateFromUTCDate(CType(StatusRow("LastPolled"), Date))
            End If
            Return returnValue
        End Get
    End Property

    Public ReadOnly Property CommsErrorCount() As Integer?
        Get
            ' A DBNull count becomes Nothing, so callers can tell "never counted" from zero.
            Dim count = If(IsDBNull(StatusRow("CommsErrorCount")), Nothing, StatusRow("CommsErrorCount"))
            Return If(count Is Nothing, Nothing, CType(count, Integer?))
        End Get
    End Property

    Public ReadOnly Property LockDownStatus() As Enums.LockDownStatus
        Get
            ' Unknown covers three cases: deleted panel row, missing status row, or DBNull in the
            ' column.
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing Then
                If Not IsDBNull(StatusRow("ArmedStatus")) Then
                    Return CType(StatusRow("ArmedStatus"), Enums.LockDownStatus)
                Else
                    Return Enums.LockDownStatus.Unknown
                End If
            Else
                Return Enums.LockDownStatus.Unknown
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Wraps an existing row loaded by the data layer.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
        _panelCommunications = New PanelCommunication(row, Me)
        ' The communication object writes into the panel's own history, so one Clear in
        ' AcceptChanges or RejectChanges resets both.
        _panelCommunications._propertyHistory = _propertyHistory

        ' Snapshots the loaded password as text so a later edit of the column does not change the
        ' snapshot.
        _oldPassword = CStr(_row("Password").ToString.Clone)
        _panelType = CType(_row("Type"), Enums.PanelType)
        ' Starting at the loaded version means the first CheckForChanges raises nothing unless the
        ' database row has moved on.
        _currentRowVersion = OriginalRowVersion
        ' The subscription keeps a reference to this panel until Dispose removes it.
        AddHandler DAL.Panel.PanelDeletedFromDatabase, AddressOf RowDeleted
    End Sub

    ''' <summary>
    ''' Builds a new, unsaved panel of the given type on a fresh row from DAL.Panel.Create, filling
    ''' every column that later getters read without DBNull checks.
    ''' </summary>
    Protected Sub New(ByVal parent As Site, ByVal type As Enums.PanelType)
        MyBase.New(DAL.Panel.Create(), parent, 0)
        _oldPassword = "VALVIVIO"
        _row("Type") = type
        _row("Password") = "VALVIVIO"
        _row("OldPassword") = "VALVIVIO"
        _row("Site_ID") = parent.ID
        ' Defaults to the server's local zone and sets the change flag, so the first Save of an
        ' enabled panel that passes the ACU/ECU check also queues a clock sync.
        _row("RegionalTimeZone") = TimeZoneInfo.Local.Id
        _regionalTimeZoneChanged = True
        _row("ReaderJumpers") = 0
        _row("IOCBComms") = False
        _row("CardCountdown") = False
        _row("LockdownLED") = False
        _row("ReaderLED") = True
        _row("ExtendedEntryRelay") = False
        _row("CardLockoutSkip") = False
        _row("SupervisionMode") = 0
        _row("Deleted") = False
        _row("ExtendedMemory") = False
        _panelType = type
        ' New panels create their communication settings through PanelCommunication.Create, while
        ' loaded panels use the constructor.
        _panelCommunications = PanelCommunication.Create(_row, Me)
        _panelCommunications._propertyHistory = _propertyHistory

        ' Set to -1 rather than read from OriginalRowVersion, since the row has never been saved.
        _currentRowVersion = -1
        AddHandler DAL.Panel.PanelDeletedFromDatabase, AddressOf RowDeleted
    End Sub

    Public Function IsDeleted() As Boolean
        ' Asks the database on each call, unlike RowWasDeletedInDatabase, which returns a cached
        ' flag.
        Return DAL.Panel.PanelHasBeenDeleted(ID)
    End Function

    Public Function SelectiveUpdate() As Object
        Throw New NotImplementedException("SelectiveUpdate is not yet implemented")
    End Function

    Public Function Update() As Object
        Throw New NotImplementedException("Update is not yet implemented")
    End Function

    ''' <summary>
    ''' Writes the panel inside the caller's transaction. The order is: deletion check, row-state
    ''' fix, pre-save of base and communication, package building, OldPassword copy, package rows,
    ''' panel row, status row. Nothing is accepted here; the caller must call AcceptChanges after
    ''' commit or RejectChanges after failure.
    ''' </summary>
    Protected Sub Save(ByVal wasChanged As Boolean, ByVal transaction As Common.DbTransaction)
        If WasModified Then
            If Not IsNew Then
                ' An existing panel deleted elsewhere raises ItemAlreadyDeleted before anything is
                ' written.
                If DAL.Panel.PanelHasBeenDeleted(ID) Then Throw New ItemAlreadyDeleted
            End If
            ' An unchanged row with wasChanged True is forced to Modified so the save still sends
            ' it; without this, a change held only in related data would not update the panel row.
            If _row.RowState = DataRowState.Unchanged Then
                If wasChanged Then
                    _row.SetModified()
                End If
            End If
            ' Pre-save hooks and re-adding the row to the data layer are skipped for a row marked
            ' for deletion.
            If _row.RowState <> DataRowState.Deleted Then
                MyBase.PreSave()
                Communication.PreSave()
                DAL.Panel.Add(_row)
            End If

            ' Packages are built only for a live row with pending changes, only for ACU and ECU
            ' panels, and only when Status is not Disabled.
            If Not _row.RowState = DataRowState.Deleted And Not _row.RowState = DataRowState.Detached And Not _row.RowState = DataRowState.Unchanged Then
                If TypeOf Me Is ACU Or TypeOf Me Is ECU Then
                    If Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) Then
                        ' Every qualifying save starts with a password package. Reverse-network IP
                        ' packages and a clock-sync row are added after it, so the order within
                        ' the list follows these steps.
                        _commsPanelRow = Comms.CreateNewPanelPasswordPackageRow(Me)
                        If Communication.Type = Enums.PanelCommunicationType.ReverseNetwork Then
                            For Each row In Comms.CreateRNIPChangePackageRows(Me)
                                _commsPanelRow.Add(row)
                            Next
                        End If
                        If _regionalTimeZoneChanged Then
                            If TypeOf Me Is ICU Then
                                _commsPanelRow.Add(Comms.CreateDSCClockSyncPackageRow(CType(Me, ICU)))

                            Else
                                _commsPanelRow.Add(Comms.CreateSyncClockrow(Me))
                            End If
                        End If
                    End If
                End If
            End If
            If _passwordChanged Then
                ' The snapshot from load or the last accept goes into OldPassword; a row marked
                ' for deletion is left alone.
                If Not _row.RowState = DataRowState.Deleted Then
                    _row("OldPassword") = _oldPassword
                End If

            End If
            If Not _commsPanelRow Is Nothing Then
                For Each row In _commsPanelRow
                    DAL.ServerPackage.Add(row)
                    ' Package rows are saved in the same transaction before the panel row, so a
                    ' rollback drops both.
                    DAL.ServerPackage.Save(row, transaction)
                Next
            End If
            DAL.Panel.Save(_row, transaction)
            ' Runs after the panel row is written so the connection-count check sees the saved
            ' state.
            HealthProblems.CheckPanelConnectionCount()
            SaveStatusRow(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Call after a successful commit. It accepts the panel row and queued packages, resets the
    ''' change flags, re-snapshots the password and accepts then disposes any licenses from
    ''' ManageLicenses, so the next Save starts clean.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        DAL.Panel.AcceptChanges(_row)
        If Not _commsPanelRow Is Nothing Then
            For Each row In _commsPanelRow
                DAL.ServerPackage.AcceptChanges(row)
            Next
        End If
        _passwordChanged = False
        _regionalTimeZoneChanged = False
        ' The password is re-read only from a live row, because a detached or deleted row cannot
        ' be read.
        If _row.RowState <> DataRowState.Detached AndAlso _row.RowState <> DataRowState.Deleted Then
            _oldPassword = CStr(_row("Password"))
        End If
        _commsPanelRow = Nothing
        _rowWasDeletedInDatabase = False
        If _reverseNetworkLicense IsNot Nothing Then
            _reverseNetworkLicense.AcceptChanges()
            _reverseNetworkLicense.Dispose()
            _reverseNetworkLicense = Nothing
        End If
        If _enterpriseLockoutLicense IsNot Nothing Then
            _enterpriseLockoutLicense.AcceptChanges()
            _enterpriseLockoutLicense.Dispose()
            _enterpriseLockoutLicense = Nothing
        End If
        _propertyHistory.Clear()
    End Sub

    ''' <summary>
    ''' Rolls the panel, its communication settings and any queued package rows back to their last
    ''' accepted state, and disposes licenses without accepting them.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _panelCommunications IsNot Nothing Then _panelCommunications.RejectChanges()
        If Not _commsPanelRow Is Nothing Then
            For Each row In _commsPanelRow
                DAL.ServerPackage.RejectChanges(row)
            Next
        End If
        _passwordChanged = False
        _regionalTimeZoneChanged = False
        _propertyHistory.Clear()

        _commsPanelRow = Nothing
        If _reverseNetworkLicense IsNot Nothing Then
            _reverseNetworkLicense.Dispose()
            _reverseNetworkLicense = Nothing
        End If
        If _enterpriseLockoutLicense IsNot Nothing Then
            _enterpriseLockoutLicense.Dispose()
            _enterpriseLockoutLicense = Nothing
        End If
        ' A detached row means a panel that was never saved, so owners are told to drop it;
        ' otherwise bindings are refreshed with the restored values.
        If _row.RowState = DataRowState.Detached Then
            PanelRejected()
        Else
            RaisePropertyChangedEvents()
        End If
    End Sub

    Protected Sub PanelRejected()
        RaiseEvent RejectPanelChanges(Me)
    End Sub

    <Obsolete()> _
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        CheckForChanges()
    End Sub

    Protected Friend Overloads Sub CheckForChanges()
        ' Acts only when the database version differs from the last one seen. It passes the old
        ' version to the communication object before updating it, so both compare against the same
        ' baseline.
        If OriginalRowVersion <> _currentRowVersion Then
            _panelCommunications.CheckForChanges(_currentRowVersion)
            _currentRowVersion = OriginalRowVersion
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Re-raises every editable panel property so bound views reload after a refresh or rejection.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(FirmwareVersionEventArgs)
        OnPropertyChanged(PasswordEventArgs)
        OnPropertyChanged(RegionalTimeZoneEventArgs)
        OnPropertyChanged(SerialNumberEventArgs)
        OnPropertyChanged(ReaderJumpersEventArgs)
        OnPropertyChanged(ExtendedEntryRelayEventArgs)
        OnPropertyChanged(ReaderLEDEventArgs)
        OnPropertyChanged(LockdownLEDEventArgs)
        OnPropertyChanged(CardCountdownEventArgs)
        OnPropertyChanged(CardLockoutSkipEventArgs)
        OnPropertyChanged(IOCBCommsEventArgs)
        OnPropertyChanged(SupervisionModeEventArgs)
        OnPropertyChanged(ExtendedMemoryEventArgs)
        OnPropertyChanged(IsNewArgs)
    End Sub

    Public Overridable Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        RefreshPanel(keepChanges, False)
    End Sub

    ''' <summary>
    ''' Reloads the panel through the data layer, then lets CheckForChanges decide from the row
    ''' version whether to notify listeners.
    ''' </summary>
    Protected Sub RefreshPanel(Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        DAL.Panel.RefreshPanel(ID, keepChanges, wasModified)
        CheckForChanges()
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Removes the row first, then runs base deletion, then re-checks connection counts against
        ' the reduced panel set.
        DAL.Panel.Delete(_row)
        MyBase.Delete()
        HealthProblems.CheckPanelConnectionCount()
    End Sub

    Public Shared Function IsPanelAMaster(ByVal panelID As Guid)
        Dim result = DAL.Panel.IsPanelAMasterCheck(panelID)
        Return result
    End Function

    ''' <summary>
    ''' Clears a supplied list before filling it, so it holds only this call's errors. An unmodified
    ''' panel always validates as True without running any check.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors IsNot Nothing Then
            validationErrors.Clear()
        Else
            validationErrors = New List(Of ValvivioValidationError)
        End If
        If WasModified Then
            MyBase.Validate(validationErrors)
            Communication.Validate(validationErrors)


            ' Serial rules are not annotations, so they are run through the indexer and added by
            ' hand.
            Dim message = Me("SerialNumber")
            If Not String.IsNullOrEmpty(message) Then
                validationErrors.Add(New ValvivioValidationError(Me, New String() {"SerialNumber"}, message))
            End If
        End If

        Return validationErrors.Count = 0
    End Function

    Public Sub SetPanelStatus(ByVal newStatus As Enums.PanelStatus)
        ' Writes status without history, the modified flag or the role check used by the Status
        ' setter and ChangeStatusDirect.
        StatusRow("Status") = newStatus
        OnPropertyChanged(StatusEventArgs)
    End Sub

#Region "Panel Comms Actions"

    ''' <summary>
    ''' The request methods below only queue packages through Comms; their results arrive through
    ''' later status or jumper refreshes. Each refuses ICU panels, some by throwing and some by
    ''' returning quietly.
    ''' </summary>
    Public Sub RefreshCardCount()
        If TypeOf Me Is ICU Then Throw New InvalidOperationException("You cannot Refresh Card Count from an intrusion panel")
        Comms.CreatePanelCardCountPackage(Me)
    End Sub

    Public Sub RefreshTimeZoneStatus()
        If TypeOf Me Is ICU Then Throw New InvalidOperationException("You cannot Refresh Schedule Status from an intrusion panel")
        Comms.CreateTimeZoneStatusPackage(Me)
    End Sub

    Public Sub StartReaderDiagonostics()
        If TypeOf Me Is ICU Then Throw New InvalidOperationException("You cannot retrieve reader diagnostics from an intrusion panel")
        Comms.CreateReaderDiagPackage(Me, True)
    End Sub

    Public Sub DeletePanelServerPackages()
        ' Only a ValvivioPrincipal in the Master role may clear pending packages; others get
        ' SecurityException before the try block, so that exception reaches the caller.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException
        Try
            Comms.DeleteServerPackages(Me)
            Dim srvTrans As New SystemTransaction(Enums.SystemTransactionType.PanelPendingPackagesDeleted, "Delete Pending Packages", New List(Of Object)(New Object() {Me}), CType(Parent, Site), "", Nothing)
            srvTrans.Save()

        Catch ex As Exception
            ' Failures in deletion or the audit record are logged and not rethrown, so callers
            ' cannot tell success from failure.
            Call ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try
    End Sub

    Public Sub ToggleTimeZones(ByVal TZsToToggle As List(Of Integer))
        If TypeOf Me Is ICU Then Exit Sub
        Comms.CreateTimeZoneTogglePackage(Me, TZsToToggle)
        ' The audit record is saved after the toggle package is queued, marking an attempt rather
        ' than a confirmed change.
        Dim srvTrans As New SystemTransaction(Enums.SystemTransactionType.TimeZoneToggleAttempted, "Toggle Schedule Attempted", New List(Of Object)(New Object() {Me}), CType(Parent, Site), "", Nothing)
        srvTrans.Save()
    End Sub

    Public Sub DeleteReaderDiagnostics()
        If TypeOf Me Is ICU Then Throw New InvalidOperationException("You cannot delete reader diagnostics from an intrusion panel")
        DAL.ReaderDiag.Delete(ID)
    End Sub

    Public Sub FullPersonUpload()
        If TypeOf Me Is ICU Then Throw New InvalidOperationException("You cannot upload people to an intrusion panel")
        Comms.CreatePeopleAllPanelPackage(Me)
    End Sub

    Public Sub RetrieveJumpersJumperSettings()
        If TypeOf Me Is ICU Then Throw New InvalidOperationException("You cannot retrieve Jumper Settings from an intrusion panel")
        Comms.CreateJumperSettingsPackage(Me)
    End Sub

    Public Sub RefreshJumperSettings()
        If TypeOf Me Is ICU Then Exit Sub
        ' Skipped silently when the database cannot be reached, leaving the previous jumper values
        ' and raising no events.
        If Not DAL.DatabaseState.CanConnect Then Exit Sub
        ' The jumper fields are set only through this call; the notifications below tell bindings
        ' to re-read them.
        DAL.Panel.RefreshJumperSettings(ID, _j18, _j16, _j3, _iocbTest, _DIPSwitch, _jumpersLastUpdated, _panelTime, _PCBBoardID, _PCBBoardRevision, _FPGACodeRevision, _master, _modelType)
        OnPropertyChanged(J18EventArgs)
        OnPropertyChanged(J16EventArgs)
        OnPropertyChanged(J3EventArgs)
        OnPropertyChanged(IOCBTestEventArgs)
        OnPropertyChanged(DIPSwitchEventArgs)
        OnPropertyChanged(PanelTimeEventArgs)
        OnPropertyChanged(JumpersLastUpdatedEventArgs)
        OnPropertyChanged(PCBBoardIDEventArgs)
        OnPropertyChanged(PCBBoardRevisionEventArgs)
        OnPropertyChanged(FPGACodeRevisionEventArgs)
        OnPropertyChanged(MasterEventArgs)
        OnPropertyChanged(ModelTypeEventArgs)
    End Sub

    Public Sub ViewMemory(ByVal Bank As Integer, ByVal MemLoc As Integer)
        ' The role check runs before the ICU test, so an ICU panel still throws for a user without
        ' the Master role.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException
        If TypeOf Me Is ICU Then Exit Sub
        Comms.CreateMemoryViewerPackage(Me, Bank, MemLoc)
    End Sub

    Public Sub DisasterRecovery(ByVal Options As Byte)
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException
        Comms.CreateDisasterRecoveryPackage(Me, Options)
    End Sub

#End Region

    Public Overrides Sub RefreshStatus()

        MyBase.RefreshStatus()
        ' Card counts and lockdown state are only re-announced for ACU and ECU panels; polling,
        ' error count and firmware are announced for all.
        If TypeOf Me Is ACU Or TypeOf Me Is ECU Then
            OnPropertyChanged(ActiveCardCountsEventArgs)
            OnPropertyChanged(InactiveCardCountArgs)
            OnPropertyChanged(LockdownStatusEventArgs)
        End If
        OnPropertyChanged(LastPolledEventArgs)
        OnPropertyChanged(CommsErrorCountEventArgs)
        OnPropertyChanged(FirmwareVersionEventArgs)

    End Sub

    Public Sub RefreshLockDownStatus()
        If TypeOf Me Is ICU Then Exit Sub
        Comms.CreateLockDownStatusPackage(Me)
    End Sub

    Public Sub RefreshReaderStatus()
        If TypeOf Me Is ICU Then Exit Sub
        ' ICU panels return before the role check; every other panel needs the View-DoorStatus
        ' role.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-DoorStatus") Then Throw New Security.SecurityException
        Comms.CreateReaderStatusModePackage(Me)
    End Sub

    Public Sub ChangeLockDownState(ByVal newState As Enums.LockDownStatus)
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanLockdown") Then Throw New Security.SecurityException
        ' Only NotLockedDown and LockedDown send a package, each with its own code; any other
        ' value does nothing.
        If newState = Enums.LockDownStatus.NotLockedDown Then
            Comms.CreateLockDownPackage(Me, 91)
        ElseIf newState = Enums.LockDownStatus.LockedDown Then
            Comms.CreateLockDownPackage(Me, 90)
        End If
    End Sub

    Public Sub ChangeStatusDirect(ByVal status As Enums.PanelStatus)
        If TypeOf Me Is ICU Then
            ' DisasterRecovery requested on an ICU is silently ignored; every other request needs
            ' the Edit-Hardware role.
            If status = Enums.PanelStatus.DisasterRecovery Then
                Exit Sub
            End If
        End If
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Hardware") Then Throw New Security.SecurityException
        ' Writes straight to the database, bypassing Save and the property history, then mirrors
        ' the value into a live status row so bindings update.
        DAL.Panel.ChangeStatusDirect(ID, status)
        If StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted AndAlso StatusRow.RowState <> DataRowState.Detached Then
            StatusRow("Status") = status
            OnPropertyChanged(StatusEventArgs)
        End If
    End Sub

    Private Sub RowDeleted(ByVal panelID As Guid)
        ' Reacts only to this panel's ID; the handler is shared by every loaded panel.
        If Object.Equals(ID, panelID) Then _rowWasDeletedInDatabase = True
    End Sub

    ''' <summary>
    ''' Call within the save transaction, before AcceptChanges, which accepts and disposes what this
    ''' sets up. A deleted row changes no license.
    ''' </summary>
    Protected Sub ManageLicenses(ByVal transaction As Common.DbTransaction)
        If _row.RowState <> DataRowState.Deleted Then
            If Communication.Type = Enums.PanelCommunicationType.ReverseNetwork Then
                ' A missing or unclaimed license is fetched by a new claim from the data layer; a
                ' license already held is claimed again in this transaction.
                If _reverseNetworkLicense Is Nothing OrElse _reverseNetworkLicense.Unclaimed Then
                    _reverseNetworkLicense = DAL.AvailableLicenses.ClaimReverseNetworkLicense(Me, transaction)
                Else
                    _reverseNetworkLicense.Claim(transaction)
                End If
            Else
                ' Without reverse-network communication, the license is released the same way,
                ' through the data layer when none is held or by releasing the held one.
                If _reverseNetworkLicense Is Nothing OrElse _reverseNetworkLicense.Unclaimed Then
                    _reverseNetworkLicense = DAL.AvailableLicenses.ReleaseReverseNetwork(Me, transaction)
                Else
                    _reverseNetworkLicense.Release(transaction)
                End If
            End If
            ' Enterprise lockout licenses are claimed only while the feature is enabled; disabling
            ' it releases nothing here.
            If SoftwareRegistration.EnterpriseLockoutEnabled Then
                If _enterpriseLockoutLicense Is Nothing Then
                    _enterpriseLockoutLicense = DAL.AvailableLicenses.ClaimEnterpriseLockoutLicense(Me, transaction)
                Else
                    _enterpriseLockoutLicense.Claim(transaction)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the concrete subclass's modified flag so Save will run; only ECU also raises its
    ''' item-changed event.
    ''' </summary>
    Private Sub UserChangedStatus()
        If TypeOf Me Is ACU Then
            CType(Me, ACU)._wasModified = True
        ElseIf TypeOf Me Is ECU Then
            CType(Me, ECU)._wasModified = True
            CType(Me, ECU).RaiseItemChangedEvent()
        ElseIf TypeOf Me Is ICU Then
            CType(Me, ICU)._wasModified = True
        End If
    End Sub

    ' IDisposable
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Unsubscribes only on the first explicit dispose, so the data layer's event stops holding
        ' this panel.
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler DAL.Panel.PanelDeletedFromDatabase, AddressOf RowDeleted
            End If
        End If
        MyBase.Dispose(disposing)
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Instance event-argument objects are reused by every notification instead of being built per
    ''' call.
    ''' </summary>
    Protected ReadOnly StatusEventArgs As New PropertyChangedEventArgs("Status")
    Protected ReadOnly J18EventArgs As New PropertyChangedEventArgs("J18")
    Protected ReadOnly J16EventArgs As New PropertyChangedEventArgs("J16")
    Protected ReadOnly J3EventArgs As New PropertyChangedEventArgs("J3")
    Protected ReadOnly IOCBTestEventArgs As New PropertyChangedEventArgs("IOCBTest")
    Protected ReadOnly DIPSwitchEventArgs As New PropertyChangedEventArgs("DIPSwitch")
    Protected ReadOnly PanelTimeEventArgs As New PropertyChangedEventArgs("PanelTime")
    Protected ReadOnly JumpersLastUpdatedEventArgs As New PropertyChangedEventArgs("JumpersLastUpdated")
    Protected ReadOnly PCBBoardIDEventArgs As New PropertyChangedEventArgs("PCBBoardID")
    Protected ReadOnly PCBBoardRevisionEventArgs As New PropertyChangedEventArgs("PCBBoardRevision")
    Protected ReadOnly FPGACodeRevisionEventArgs As New PropertyChangedEventArgs("FPGACodeRevision")
    Protected ReadOnly MasterEventArgs As New PropertyChangedEventArgs("Master")
    Protected ReadOnly ModelTypeEventArgs As New PropertyChangedEventArgs("ModelType")
    'Note objects cannot (should not) be stored as static 
    Private StatusValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Status"}
    ''' <summary>
    ''' Each context points at this instance, so these must be per-instance fields rather than
    ''' shared ones.
    ''' </summary>
    Private FirmwareVersionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FirmwareVersion"}
    Private OldPasswordValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OldPassword"}
    Private PasswordValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Password"}
    Private SerialNumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SerialNumber"}

    ''' <summary>
    ''' Shared event arguments hold only a property name, so one set serves every panel.
    ''' </summary>
    Protected Shared ReadOnly PasswordEventArgs As New PropertyChangedEventArgs("Password")
    Protected Shared ReadOnly RegionalTimeZoneEventArgs As New PropertyChangedEventArgs("RegionalTimeZone")
    Protected Shared ReadOnly SerialNumberEventArgs As New PropertyChangedEventArgs("SerialNumber")
    Protected Shared ReadOnly ReaderJumpersEventArgs As New PropertyChangedEventArgs("ReaderJumpers")
    Protected Shared ReadOnly ExtendedEntryRelayEventArgs As New PropertyChangedEventArgs("ExtendedEntryRelay")
    Protected Shared ReadOnly IOCBCommsEventArgs As New PropertyChangedEventArgs("IOCBComms")
    Protected Shared ReadOnly ReaderLEDEventArgs As New PropertyChangedEventArgs("ReaderLED")
    Protected Shared ReadOnly LockdownLEDEventArgs As New PropertyChangedEventArgs("LockdownLED")
    Protected Shared ReadOnly CardCountdownEventArgs As New PropertyChangedEventArgs("CardCountdown")
    Protected Shared ReadOnly CardLockoutSkipEventArgs As New PropertyChangedEventArgs("CardLockoutSkip")
    Protected Shared ReadOnly SupervisionModeEventArgs As New PropertyChangedEventArgs("SupervisionMode")
    Protected Shared ReadOnly ActiveCardCountsEventArgs As New PropertyChangedEventArgs("ActiveCardCount")
    Protected Shared ReadOnly InactiveCardCountArgs As New PropertyChangedEventArgs("InactiveCardCount")
    Protected Shared ReadOnly LastPolledEventArgs As New PropertyChangedEventArgs("LastPolled")
    Protected Shared ReadOnly CommsErrorCountEventArgs As New PropertyChangedEventArgs("CommsErrorCount")
    Protected Shared ReadOnly FirmwareVersionEventArgs As New PropertyChangedEventArgs("FirmwareVersion")
    Protected Shared ReadOnly LockdownStatusEventArgs As New PropertyChangedEventArgs("LockDownStatus")
    Protected Shared ReadOnly ExtendedMemoryEventArgs As New PropertyChangedEventArgs("ExtendedMemory")
    Protected Shared ReadOnly IsNewArgs As New PropertyChangedEventArgs("IsNew")

End Class
