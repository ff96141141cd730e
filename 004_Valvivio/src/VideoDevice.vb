' Wraps one video-device row, plus its site join row and its camera list, as an editable object
' that validates edits, records old values for an audit trail and tracks whether anything changed.
' Property setters write straight into the data row, while Save, Delete, AcceptChanges,
' RejectChanges and Refresh move those rows and the camera list through a database transaction or
' reload them together. Change tracking relies on PropertyChanged, camera collection and camera
' item events setting one shared modified flag, which AcceptChanges, RejectChanges and Refresh
' reset. A device built with the creating constructor starts out modified with a default camera
' set, and Save inserts it with its join row.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Text
Imports Valvivio.DAL
Imports Valvivio.Enums

Public Class VideoDevice

  Inherits UniqueBase

#Region "Class Variables / Constants"

  Private _password As Security.SecureString

  Public Const IntegrationCheckSum As String = "AxrSDe433"

  ''' <summary>
  ''' Created on first read of Cameras, or eagerly by the creating constructor; ResizeCameras uses
  ''' the field directly.
  ''' </summary>
  Private _cameras As CameraList
  Private _wasModified As Boolean
  ''' <summary>
  ''' Camera IDs handed to the camera list's Refresh so those cameras keep their local edits.
  ''' </summary>
  Private _changedCameras As List(Of Guid)
  ''' <summary>
  ''' Set by ModifiedRowDeletedEventHandler when the data layer reports this device's row deleted;
  ''' Save then inserts the row again rather than updating it.
  ''' </summary>
  Protected ModifiedRowDeleted As Boolean
  '######################################################EVENTS############################################################
  Friend Event VideoDeviceRejectedEvent(sender As VideoDevice)
  '########################################################################################################################
  Private _camerasResized As Boolean
  ''' <summary>
  ''' The row linking this device to its parent site; it is saved, deleted, accepted and repopulated
  ''' alongside the device row.
  ''' </summary>
  Private _joinRow As DataRow
  ''' <summary>
  ''' Audit record for the deletion, built once by DeleteVideoDevice and held until AcceptChanges or
  ''' RejectChanges settles it.
  ''' </summary>
  Private _deletedSystemTransaction As SystemTransaction = Nothing
  ''' <summary>
  ''' Audit record built from the property history during a save, held until AcceptChanges or
  ''' RejectChanges settles it.
  ''' </summary>
  Private _savedSystemTransaction As SystemTransaction = Nothing
  Private _type As VideoDeviceManufacturerEnum

#End Region

#Region "Constants"

  ''' <summary>
  ''' Upper bound enforced by ResizeCameras; a request above it, or one of zero or less, throws.
  ''' </summary>
  Private Const MaxNumberOfCameras As Integer = 1024

#End Region

#Region "Validation Context Instances"

  ''' <summary>
  ''' One context per validated member, reused by the setters so each assignment is checked against
  ''' that member's attributes only.
  ''' </summary>
  Private HostValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Host"}
  Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
  Private PasswordValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Password"}
  Private PortValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Port"}
  Private UserNameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UserName"}

#End Region

#Region "PropertyChangedEventArgs Instances"

  ''' <summary>
  ''' Shared, immutable event args so repeated notifications allocate nothing new.
  ''' </summary>
  Protected Shared ReadOnly HostEventArgs As New PropertyChangedEventArgs("Host")
  Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
  Protected Shared ReadOnly PasswordEventArgs As New PropertyChangedEventArgs("Password")
  Protected Shared ReadOnly PortEventArgs As New PropertyChangedEventArgs("Port")
  Protected Shared ReadOnly AuthenticationEventArgs As New PropertyChangedEventArgs("Authentication")
  Protected Shared ReadOnly SettingsEventArgs As New PropertyChangedEventArgs("Settings")
  Protected Shared ReadOnly UserNameEventArgs As New PropertyChangedEventArgs("UserName")

#End Region

#Region "Properties"

  <Required(ErrorMessageResourceName:="RequiredHost", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   StringLength(50, ErrorMessageResourceName:="LengthHost", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Host() As String
    Get
      ' A DBNull column comes back as an empty string through ToString.
      Return _row("Host").ToString()
    End Get
    Set(value As String)
      ' Validation runs first and throws on failure, so a rejected value leaves the row and the
      ' history untouched.
      Validator.ValidateProperty(value, HostValidationContext)

      ' The old value is recorded before the row is overwritten, and the audit record built by
      ' Save comes from this history.
      _propertyHistory.Add("Host", Host, Me, False, "", True, Nothing)

      _row("Host") = value

      OnPropertyChanged(HostEventArgs)
    End Set
  End Property

  Public ReadOnly Property Type As VideoDeviceManufacturerEnum
    Get
      Return _type
    End Get
  End Property

  <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Name() As String
    Get
      Return _row("Name").ToString()
    End Get
    Set(value As String)
      Validator.ValidateProperty(value, NameValidationContext)

      _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)

      _row("Name") = value

      OnPropertyChanged(NameEventArgs)
    End Set
  End Property

  <StringLength(50, ErrorMessageResourceName:="LengthPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Password() As String
    Get
      ' DBNull and Nothing map onto each other in both directions, so a cleared password reads
      ' back as Nothing, not as an empty string.
      If (IsDBNull(_row("Password"))) Then Return Nothing
      Return CType(_row("Password"), String)
    End Get
    Set(value As String)
      Validator.ValidateProperty(value, PasswordValidationContext)

      _propertyHistory.Add("Password", Password, Me, False, "", True, Nothing)

      If (value Is Nothing) Then
        _row("Password") = DBNull.Value
      Else
        _row("Password") = value
      End If

      OnPropertyChanged(PasswordEventArgs)
    End Set
  End Property

  <Required(ErrorMessageResourceName:="RequiredPort", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   Range(1, 65535, ErrorMessageResourceName:="RequiredPort", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Port() As Integer
    Get
      Return CType(_row("Port"), Integer)
    End Get
    Set(value As Integer)
      ' The Range attribute limits the port to 1 through 65535; for example, 0 or 70000 throws
      ' here before the row changes.
      Validator.ValidateProperty(value, PortValidationContext)

      _propertyHistory.Add("Port", Port, Me, False, "", True, Nothing)

      _row("Port") = value

      OnPropertyChanged(PortEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' Nullable, so a DBNull column reads as no value; this property has no validation attributes and
  ''' its setter skips Validator.
  ''' </summary>
  Public Property Authentication() As MilestoneAuthenticationTypeEnum?
    Get
      If (IsDBNull(_row("Authentication"))) Then Return Nothing
      Return CType(_row("Authentication"), MilestoneAuthenticationTypeEnum)
    End Get
    Set(value As MilestoneAuthenticationTypeEnum?)
      _propertyHistory.Add("Authentication", Authentication, Me, False, "", True, Nothing)

      ' A missing value is stored as DBNull; any other value goes into the row as the enum's
      ' value.
      If Not value.HasValue Then
        _row("Authentication") = DBNull.Value
      Else
        _row("Authentication") = value
      End If

      OnPropertyChanged(AuthenticationEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' Raw bytes stored in the row as they are; Nothing clears the column to DBNull.
  ''' </summary>
  Public Property Settings As Byte()
    Get
      If (IsDBNull(_row("Settings"))) Then Return Nothing
      Return CType(_row("Settings"), Byte())
    End Get
    Set(value As Byte())
      _propertyHistory.Add("Settings", Settings, Me, False, "", True, Nothing)

      If (value Is Nothing) Then
        _row("Settings") = DBNull.Value
      Else
        _row("Settings") = value
      End If

      OnPropertyChanged(SettingsEventArgs)
    End Set
  End Property

  <StringLength(50, ErrorMessageResourceName:="LengthUser", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property UserName() As String
    Get
      Return _row("UserName").ToString()
    End Get
    Set(value As String)
      Validator.ValidateProperty(value, UserNameValidationContext)

      _propertyHistory.Add("UserName", UserName, Me, False, "", True, Nothing)

      _row("UserName") = value

      OnPropertyChanged(UserNameEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' Whether the signed-in user may change the device: the hardware page saves only for the
  ''' Edit-Hardware role.
  ''' </summary>
  Public ReadOnly Property CanEdit() As Boolean
    Get
      ' The principal must be the application's own principal type; any other principal returns
      ' False even if it reports the role.
      Return TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Threading.Thread.CurrentPrincipal.IsInRole("Edit-Hardware")
    End Get
  End Property

#End Region

#Region "Collections"

  Public ReadOnly Property Cameras() As CameraList
    Get
      ' Lazy creation for devices loaded from an existing row; the change handlers are attached
      ' here so camera edits set the modified flag.
      If _cameras Is Nothing Then
        _cameras = New CameraList(Me)
        AddHandler _cameras.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _cameras.ItemChanged, AddressOf ItemHasChanged
      End If

      Return _cameras
    End Get
  End Property

#End Region

#Region "Indexers"

  ''' <summary>
  ''' Returns the validation messages for one property, one message per line, or an empty string
  ''' when the value passes.
  ''' </summary>
  Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      Dim returnString As String = String.Empty

      Select Case propertyName
        Case "Host", "Name", "Password", "Port", "UserName"
          Try
            Dim results As New List(Of ValidationResult)
            Dim context As New ValidationContext(Me, Nothing, Nothing)
            context.MemberName = propertyName

            ' Reads the current value by name through late binding and checks it against that
            ' member's attributes without throwing.
            Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), context, results)

            If (results.Count > 0) Then
              Dim compositeResults As New StringBuilder

              For Each result As ValidationResult In results
                compositeResults.AppendLine(result.ErrorMessage)
              Next

              returnString = compositeResults.ToString()
            End If
          Catch e As ArgumentException
          End Try
        ' These two carry no validation attributes here, so they always report no error.
        Case "Authentication", "Settings"
        Case Else
          ' Any other name is answered by the base class.
          returnString = MyBase.Item(propertyName)
      End Select

      Return returnString
    End Get
  End Property

#End Region

#Region "Change Tracking"

  Public Overrides ReadOnly Property WasModified As Boolean
    Get
      Return _wasModified
    End Get
  End Property

  ''' <summary>
  ''' Created on first use so callers can add camera IDs without checking for Nothing.
  ''' </summary>
  Public ReadOnly Property changedCameras As List(Of Guid)
    Get
      If _changedCameras Is Nothing Then
        _changedCameras = New List(Of Guid)()
      End If

      Return _changedCameras
    End Get
  End Property

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Wraps a row already loaded; cameras stay unloaded until Cameras is first read, and the device
  ''' starts unmodified.
  ''' </summary>
  Protected Friend Sub New(row As DataRow, parentSite As Site)
    MyBase.New(row, parentSite)
    ' Looks up the existing join row by the parent site's ID and this device's ID.
    _joinRow = JoinSiteVideoDevices.Find(CType(Parent, Site).ID, ID)
    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    ' The data-layer event is shared by every instance, so the handler filters on this device's
    ' ID.
    AddHandler DAL.VideoDevice.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    _type = CType(_row("Type"), VideoDeviceManufacturerEnum)
  End Sub

  ''' <summary>
  ''' Builds a new, unsaved device of the given manufacturer type with defaults; an undefined enum
  ''' value throws.
  ''' </summary>
  Protected Friend Sub New(parentSite As Site, type As VideoDeviceManufacturerEnum)
    MyBase.New(DAL.VideoDevice.Create(), parentSite)
    _joinRow = JoinSiteVideoDevices.Create(CType(Parent, Site).ID, ID)
    If (Not [Enum].IsDefined(GetType(VideoDeviceManufacturerEnum), type)) Then Throw New ArgumentException(Utils.GetResource("SelectValidManufacturerType"))
    ' Defaults used when no case below overrides them: 16 cameras on port 80.
    Dim camerasToCreate As Integer = 16
    Dim defaultPort As Integer = 80
    Select Case type
      Case VideoDeviceManufacturerEnum.Exacq
        camerasToCreate = 24
        defaultPort = 22609
      Case VideoDeviceManufacturerEnum.Avigilon
        camerasToCreate = 48
        defaultPort = 38880
      Case VideoDeviceManufacturerEnum.OpenEye,
      VideoDeviceManufacturerEnum.OpenEyeESeries,
      VideoDeviceManufacturerEnum.Toshiba,
      VideoDeviceManufacturerEnum.ToshibaESeries
        defaultPort = 2000
      Case VideoDeviceManufacturerEnum.Milestone
        camerasToCreate = 48
        ' This case also starts the device with Basic authentication, written straight into the
        ' row so no history entry is recorded.
        _row("Authentication") = MilestoneAuthenticationTypeEnum.Basic
      Case VideoDeviceManufacturerEnum.i3International
        defaultPort = 17221
      Case VideoDeviceManufacturerEnum.Salient
        defaultPort = 4242
      Case VideoDeviceManufacturerEnum.Hikvision
        defaultPort = 8000
    End Select
    ' Goes through the Name setter, so the name is validated and recorded; for example, a site
    ' that already holds two devices gives the third a name ending in "# 3".
    Name = String.Format("{0} # {1}", Utils.GetResource("VideoDevice"), parentSite.VideoDevices.Count + 1)
    ' Type and Port are written to the row directly, bypassing validation and history.
    _row("Type") = type
    _row("Port") = defaultPort
    _type = type
    _cameras = CameraList.Create(Me, camerasToCreate)
    AddHandler _cameras.CollectionChanged, AddressOf CollectionHasChanged
    AddHandler _cameras.ItemChanged, AddressOf ItemHasChanged
    ' PropertyChanged is hooked only after Name is assigned, so that assignment does not set the
    ' flag; the flag is set explicitly at the end instead.
    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    AddHandler DAL.VideoDevice.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    ' A new device counts as modified until it is saved or rejected.
    _wasModified = True
  End Sub

#End Region

#Region "Functions"

#Region "Public"

  ''' <summary>
  ''' Grows or shrinks the camera list to exactly the requested count, keeping existing cameras and
  ''' their numbering.
  ''' </summary>
  Public Sub ResizeCameras(number As Integer)
    If (number > MaxNumberOfCameras Or number <= 0) Then
      Throw New ArgumentOutOfRangeException(Nothing, String.Format(Utils.GetResource("ReachedMaxCameras"), MaxNumberOfCameras))
    Else
      If (number >= _cameras.Count) Then
        ' New cameras are numbered after the current ones; for example, going from 16 to 20 adds
        ' cameras numbered 17 through 20.
        For x As Integer = _cameras.Count + 1 To number
          _cameras.Add(New Camera(Me, x))
        Next
      Else
        ' Removes from the end; going from 16 to 12 removes the items at indexes 15, 14, 13 and
        ' 12, the last four. Asking for the current count changes nothing but still sets the
        ' resized flag.
        For x As Integer = _cameras.Count To number + 1 Step -1
          _cameras.Remove(_cameras(x - 1))
        Next
      End If

      _camerasResized = True
    End If
  End Sub

  ''' <summary>
  ''' Validates the device and every camera, then writes the device row, its join row when new, the
  ''' audit record and the cameras in one transaction, and afterwards accepts changes and reloads.
  ''' </summary>
  Public Sub Save()
    ' Validation failures throw with the full error list before any database work starts.
    If (Not Validate(_validationErrors)) Then Throw New ValvivioValidationException(_validationErrors)
    ' When the shared connection flag is already down, the save is skipped without an error.
    If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

    ' A row deleted elsewhere while it still held local edits is inserted again, like a new
    ' device.
    Dim isNewRecord As Boolean = (IsNew OrElse ModifiedRowDeleted)

    Dim transactionComplete As Boolean = False

    Dim transactionType As New SystemTransactionType

    ' The audit type follows the row state: a detached row is a creation, a deleted row a
    ' deletion, anything else an update.
    If _row.RowState = DataRowState.Detached Then
      transactionType = SystemTransactionType.Created
    ElseIf (_row.RowState = DataRowState.Deleted) Then
      transactionType = SystemTransactionType.Deleted
    Else
      transactionType = SystemTransactionType.Updated
    End If

    If _row.RowState <> DataRowState.Deleted Then
      MyBase.PreSave()
    End If

    Using _dbConnection As DbConnection = DAL.Common.GetNewConnection()
      Try
        _dbConnection.Open()
      Catch ex As Exception
        ' A failed open is logged and marks the database unreachable for later calls; the method
        ' returns without saving or throwing.
        ErrorManagement.LogError(ex.ToString())
        DbExtensions.DatabaseState.CanConnect = False
        Exit Sub
      End Try

      Using _DbTransaction As DbTransaction = _dbConnection.BeginTransaction()
        Try
          If (isNewRecord) Then
            DAL.VideoDevice.Add(_row)
            DAL.VideoDevice.Save(_row, _DbTransaction)
            ' The join row is inserted only together with a new device row, so the site link
            ' exists just once.
            DAL.JoinSiteVideoDevices.Add(_joinRow)
            DAL.JoinSiteVideoDevices.Save(_joinRow, _DbTransaction)
          Else
            DAL.VideoDevice.Save(_row, _DbTransaction)
          End If

          If Not _savedSystemTransaction Is Nothing Then
            ' A record left over from an earlier save attempt is rejected before a fresh one is
            ' built, so the same edits are not written twice.
            _savedSystemTransaction.RejectChanges()
          End If

          ' A pending deletion record takes priority over the history record; with no history and
          ' no deletion, no audit record is written.
          If (_deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0) Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, CType(Parent, Site), "", "")
            _savedSystemTransaction.Save(_DbTransaction)
          ElseIf (Not _deletedSystemTransaction Is Nothing) Then
            _deletedSystemTransaction.Save(_DbTransaction)
          End If

          ' Cameras that were never loaded are not saved.
          If (Not _cameras Is Nothing) Then _cameras.Save(_DbTransaction)

          _DbTransaction.Commit()
          transactionComplete = True
        Catch ex As DBConcurrencyException
          _DbTransaction.Rollback()
          Throw New ValvivioConcurrencyException()
        Catch ex As Exception
          ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
          _DbTransaction.Rollback()
          Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
        End Try
      End Using
    End Using

    If transactionComplete Then
      ' Local acceptance and the reload happen only after a commit, so a failed save leaves every
      ' pending change in place.
      AcceptChanges()

      Refresh()

      If _camerasResized Then
        CType(Parent, Site).RefreshTransactionSettings()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Marks the device, its join row and its cameras deleted, then saves the device row and the
  ''' deletion audit record in one transaction.
  ''' </summary>
  Protected Friend Overrides Sub Delete()
    Dim transactionComplete As Boolean = False

    Dim transactionType As New SystemTransactionType

    ' Computed before DeleteVideoDevice changes the row state, so it reflects the state the row
    ' had before the delete.
    If _row.RowState = DataRowState.Detached Then
      transactionType = SystemTransactionType.Created
    ElseIf (_row.RowState = DataRowState.Deleted) Then
      transactionType = SystemTransactionType.Deleted
    Else
      transactionType = SystemTransactionType.Updated
    End If

    If DbExtensions.DatabaseState.CanConnect Then
      Try
        Using _dbConnection As DbConnection = DAL.Common.GetNewConnection()
          _dbConnection.Open()

          Using _DbTransaction As DbTransaction = _dbConnection.BeginTransaction()
            Try
              DeleteVideoDevice()

              DAL.VideoDevice.Save(_row, _DbTransaction)

              ' After DeleteVideoDevice the deletion record always exists, so the ElseIf branch is
              ' the one that runs here.
              If (_deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0) Then
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, CType(Parent, Site), "", "")

                _savedSystemTransaction.Save(_DbTransaction)
              ElseIf (Not _deletedSystemTransaction Is Nothing) Then
                _deletedSystemTransaction.Save(_DbTransaction)
              End If

              _DbTransaction.Commit()
              transactionComplete = True
            Catch ex As DBConcurrencyException
              transactionComplete = True
            Catch ex As Exception
              ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
              _DbTransaction.Rollback()
              Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
            End Try
          End Using
        End Using
      Catch ex As SqlClient.SqlException
        ErrorManagement.LogError(ex.ToString())
        DbExtensions.DatabaseState.CanConnect = False
        Exit Sub
      End Try

      If transactionComplete Then
        AcceptChanges()

        ' The site refreshes its transaction settings after every completed delete, since the
        ' device's cameras are gone.
        CType(Parent, Site).RefreshTransactionSettings()
      End If
    End If

  End Sub

  ''' <summary>
  ''' Marks rows deleted in memory only; nothing reaches the database until a save of the device
  ''' row.
  ''' </summary>
  Private Sub DeleteVideoDevice()
    ' Built only once, so repeated calls reuse the same deletion record.
    If (_deletedSystemTransaction Is Nothing) Then _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, CType(Parent, Site), String.Empty, String.Empty)

    DAL.JoinSiteVideoDevices.Delete(_joinRow)
    If Not _cameras Is Nothing Then _cameras.Delete()

    DAL.VideoDevice.Delete(_row)
  End Sub

  ''' <summary>
  ''' False only marks the rows deleted, leaving persistence to a later save; True deletes and saves
  ''' at once.
  ''' </summary>
  Protected Friend Overloads Sub Delete(saveDelete As Boolean)
    If (saveDelete) Then
      Delete()
    Else
      DeleteVideoDevice()
    End If
  End Sub

  ''' <summary>
  ''' Raises notifications for every property only when this row's version exceeds the given value;
  ''' for example, 120 against 118 raises them, while 118 against 118 does not. Cameras always run
  ''' their own check.
  ''' </summary>
  Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    If (OriginalRowVersion > maxRowVersion) Then RaisePropertyChangedEvents()

    If Not _cameras Is Nothing Then _cameras.CheckForChanges()
  End Sub

  ''' <summary>
  ''' Commits the device, join and camera rows locally, settles both pending audit records and
  ''' clears the history and the modified flag.
  ''' </summary>
  Friend Sub AcceptChanges()
    DAL.VideoDevice.AcceptChanges(_row)
    DAL.JoinSiteVideoDevices.AcceptChanges(_joinRow)

    If Not _cameras Is Nothing Then _cameras.AcceptChanges()

    _propertyHistory.Clear()

    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If

    If Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.AcceptChanges()
      _deletedSystemTransaction = Nothing
    End If

    _wasModified = False
  End Sub

  Public Overrides Sub RejectChanges()
    ' A detached row was never stored, so the owner is told to drop this device rather than
    ' restore it.
    If (_row.RowState = DataRowState.Detached) Then
      RaiseEvent VideoDeviceRejectedEvent(Me)
    Else
      MyBase.RejectChanges()

      ' Rejecting an added row can leave it detached; that case is also reported as a rejected
      ' device, otherwise bindings are told to reread every property.
      If (_row.RowState = DataRowState.Detached) Then
        RaiseEvent VideoDeviceRejectedEvent(Me)
      Else
        RaisePropertyChangedEvents()
      End If
    End If

    ' Cameras, history and the pending audit records are discarded whichever branch ran above.
    If Not _cameras Is Nothing Then _cameras.RejectChanges()

    _propertyHistory.Clear()

    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If

    If Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.RejectChanges()
      _deletedSystemTransaction = Nothing
    End If

    _wasModified = False
  End Sub

  ''' <summary>
  ''' Reloads this site's join and device rows and the cameras from the database, optionally keeping
  ''' local edits, and ends with the modified flag it had before when keepChanges is set, or False
  ''' otherwise.
  ''' </summary>
  Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
    ' Captured before reloading, because events raised during the reload could otherwise leave the
    ' flag wrong.
    Dim hasChanged As Boolean = _wasModified

    If DbExtensions.DatabaseState.CanConnect Then
      ' Read before repopulating and handed to CheckForChanges afterwards.
      Dim maxRowVersion As Long = DAL.VideoDevice.GetMaxRowVersion(CType(Parent, Site).ID)

      ' Adds this device's ID to the kept list so the populate call preserves its local edits; a
      ' Nothing list is created, and an ID already present is not added again.
      If (keepChanges And WasModified) Then
        If modifiedIDs Is Nothing Then
          modifiedIDs = New List(Of Guid)()
          modifiedIDs.Add(ID)
        ElseIf Not modifiedIDs.Contains(ID) Then
          modifiedIDs.Add(ID)
        End If
      End If
      DAL.JoinSiteVideoDevices.Populate(CType(Parent, Site).ID, keepChanges, False)
      DAL.VideoDevice.Populate(CType(Parent, Site).ID, keepChanges, modifiedIDs)

      RefreshChildren(keepChanges)
      CheckForChanges(maxRowVersion)

      If (keepChanges) Then
        _wasModified = hasChanged
      Else
        _wasModified = False
      End If
    End If
  End Sub

  Public Sub RefreshChildren(Optional keepChanges As Boolean = False)
    ' When this row was deleted elsewhere while modified and no camera IDs are recorded yet, every
    ' current camera is marked so the camera refresh keeps their edits.
    If (keepChanges And ModifiedRowDeleted) AndAlso (Not _cameras Is Nothing And changedCameras.Count = 0) Then
      For Each _camera As Camera In _cameras
        changedCameras.Add(_camera.ID)
      Next
    End If

    If Not _cameras Is Nothing Then _cameras.Refresh(keepChanges, changedCameras)
  End Sub

#End Region

#Region "Overrides"

  ''' <summary>
  ''' Clears the passed list, collects the base class and camera errors into it, and returns True
  ''' only when it is still empty.
  ''' </summary>
  Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
    If Not validationErrors Is Nothing Then
      validationErrors.Clear()
    Else
      validationErrors = New List(Of ValvivioValidationError)()
    End If

    MyBase.Validate(validationErrors)

    ' Goes through Cameras, so a device whose cameras were never loaded loads them here before
    ' they are validated.
    For Each _camera As Camera In Cameras
      _camera.Validate(validationErrors)
    Next

    Return (validationErrors.Count = 0)
  End Function

  Public Overrides Function ToString() As String
    Return Name
  End Function

#End Region

#Region "Internal"

  ''' <summary>
  ''' Logs an info line naming the device, its type as a resource string, and its host and port.
  ''' </summary>
  Public Sub Show()
    ErrorManagement.LogInfo($"Attempted to launch video for {Me.Name} ({Utils.GetEnumResource(Me.Type.ToString())}) at {Me.Host}:{Me.Port}.")

  End Sub

#End Region

#Region "Private"

  Private Sub ModifiedRowDeletedEventHandler(deletedID As Guid)
    ' Only this device's ID sets the flag; notices about other devices are ignored.
    If Object.Equals(deletedID, ID) Then ModifiedRowDeleted = True
  End Sub

  ''' <summary>
  ''' Raises the base notifications, then one per editable property, so bindings reread every value
  ''' after a reload or a reject.
  ''' </summary>
  Protected Overrides Sub RaisePropertyChangedEvents()
    MyBase.RaisePropertyChangedEvents()

    OnPropertyChanged(NameEventArgs)
    OnPropertyChanged(HostEventArgs)
    OnPropertyChanged(PortEventArgs)
    OnPropertyChanged(AuthenticationEventArgs)
    OnPropertyChanged(SettingsEventArgs)
    OnPropertyChanged(UserNameEventArgs)
    OnPropertyChanged(PasswordEventArgs)
  End Sub

  Private Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
    ' Changes raised while refreshing, and the LastRefreshed notification, do not mark the device
    ' modified.
    If (Not IsRefreshing AndAlso e.PropertyName <> "LastRefreshed") Then _wasModified = True
  End Sub
  ''' <summary>
  ''' Adding or removing cameras outside a refresh marks the device modified.
  ''' </summary>
  Private Sub CollectionHasChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    If (Not IsRefreshing) Then _wasModified = True
  End Sub
  ''' <summary>
  ''' An edit to any single camera outside a refresh also marks the device modified.
  ''' </summary>
  Private Sub ItemHasChanged(sender As Object)
    If (Not IsRefreshing) Then _wasModified = True
  End Sub

#End Region

#End Region
End Class
