' Wraps one anti-passback settings DataRow owned by an ACU, exposing its mode, timed minutes,
' global-executive flag and a lazily built executive group range, with attribute validation and
' change notification. Setters write straight to the row, record the old value in _propertyHistory
' and raise PropertyChanged. Raising any change other than LastRefreshed also marks that comms
' packages must be rebuilt. Save writes the row, the group range, any server package rows and a
' system transaction inside the caller's DbTransaction. AcceptChanges or RejectChanges must follow
' a Save to settle those rows and clear the pending history, packages and transaction.
Imports ValviVio.Enums
Imports ValviVio.DAL
Imports GenericToolBox
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Public Class AntiPassback
  Inherits Base
  Implements INotifyPropertyChanged

#Region "Private Members"

  ''' <summary>
  ''' Stays Nothing until ExecutiveGroups is first read; Save, Delete, AcceptChanges, RejectChanges
  ''' and Validate all skip it while it is Nothing.
  ''' </summary>
  Private _executiveGroups As GroupRange
  Private _acu As ACU

  ''' <summary>
  ''' Set by Refresh before repopulating; CheckForChanges compares OriginalRowVersion against it.
  ''' </summary>
  Private maxRowVersion As Long

  ''' <summary>
  ''' Server package rows built during Save, kept so AcceptChanges or RejectChanges can settle them,
  ''' then cleared.
  ''' </summary>
  Private _CommsAntiPassbackRows As New List(Of DataRow)
  ''' <summary>
  ''' Set by the new-record constructor and by every raised change except LastRefreshed; Save only
  ''' builds comms packages while it is True.
  ''' </summary>
  Private _getCommsPackages As Boolean = False

  ''' <summary>
  ''' Created by Save from the property history and held until AcceptChanges or RejectChanges
  ''' settles it.
  ''' </summary>
  Private _savedSystemTransaction As SystemTransaction = Nothing

  ''' <summary>
  ''' Built once per instance with MemberName set, so Validator.ValidateProperty checks the
  ''' attributes declared on Mode and TimedMinutes.
  ''' </summary>
  Private ModeValidationContext As ValidationContext
  Private TimedMinutesValidationContext As ValidationContext

#End Region

#Region "Event Args"

  ' These are used both as triggers for raising events, and for constructing the property history list
  Protected Shared ReadOnly GlobalExecutiveEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("GlobalExecutive")
  Protected Shared ReadOnly ModeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Mode")
  Protected Shared ReadOnly TimedMinutesEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TimedMinutes")
  Protected Shared ReadOnly ExecutiveGroupsEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("ExecutiveGroups")

#End Region

#Region "Public Properties"

  Public Property GlobalExecutive As Boolean?
    Get
      ' Nothing when the row is deleted or the column is DBNull.
      Dim result = If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AntiPassbackGlobalExecutive")), _row("AntiPassbackGlobalExecutive"), Nothing)
      Return result
    End Get
    Set(value As Boolean?)
      _propertyHistory.Add("GlobalExecutive", GlobalExecutive, Me)
      If value.HasValue Then
        _row("AntiPassbackGlobalExecutive") = value
      Else
        _row("AntiPassbackGlobalExecutive") = DBNull.Value
      End If
      ' The group range is required exactly when global executive is set, so the ExecutiveGroups
      ' notification is raised too; reading ExecutiveGroups here creates the range if it did not
      ' exist.
      ExecutiveGroups.IsRequired = value
      OnPropertyChanged(GlobalExecutiveEventArgs)
      OnPropertyChanged(ExecutiveGroupsEventArgs)
    End Set
  End Property

  <Required(ErrorMessageResourceName:="RequiredAntiPassbackMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), EnumDataType(GetType(AntiPassbackMode), ErrorMessageResourceName:="RequiredAntiPassbackMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Mode As AntiPassbackMode
    Get
      ' Hard is the fallback for a deleted row or a DBNull column.
      Dim retVal As AntiPassbackMode = AntiPassbackMode.Hard

      If _row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AntiPassbackMode")) Then retVal = CType(_row("AntiPassbackMode"), AntiPassbackMode)

      Return retVal
    End Get
    Set(value As AntiPassbackMode)
      ' Validation runs before the history entry, so a rejected value leaves both row and history
      ' untouched.
      Validator.ValidateProperty(value, ModeValidationContext)
      _propertyHistory.Add("Mode", Mode, Me)
      _row("AntiPassbackMode") = value
      ' The new mode is already in the row, so the TimedMinutes setter, which reads Mode, accepts
      ' the default. Example: switching Timed to Hard writes Hard, then TimedMinutes = Nothing
      ' passes because Mode is no longer Timed; switching to Timed sets 5.
      If value = AntiPassbackMode.Timed Then
        TimedMinutes = 5
      Else
        TimedMinutes = Nothing
      End If
      OnPropertyChanged(ModeEventArgs)
    End Set
  End Property

  <Range(2, 59, ErrorMessageResourceName:="RangeAntiPassbackTimedMinutes", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property TimedMinutes As Integer?
    Get
      Dim result = If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AntiPassbackTimedMinutes")), _row("AntiPassbackTimedMinutes"), Nothing)
      Return result
    End Get
    Set(value As Integer?)
      Validator.ValidateProperty(value, TimedMinutesValidationContext)
      ' Range accepts Nothing, so these checks pair minutes with mode: a value only in Timed mode,
      ' and a value is mandatory there.
      If Mode <> AntiPassbackMode.Timed AndAlso value.HasValue Then
        Throw New ArgumentException(Utils.GetResource("NotAllowedToSetAntipassbackTime"))
      ElseIf Mode = AntiPassbackMode.Timed AndAlso Not value.HasValue Then
        Throw New ArgumentNullException(Nothing, Utils.GetResource("SelectAntipassbackTime"))
      Else
        _propertyHistory.Add("TimedMinutes", TimedMinutes, Me)
        If Not value.HasValue Then
          _row("AntiPassbackTimedMinutes") = DBNull.Value
        Else
          _row("AntiPassbackTimedMinutes") = value
        End If
        OnPropertyChanged(TimedMinutesEventArgs)
      End If
    End Set
  End Property

  Public ReadOnly Property ExecutiveGroups As GroupRange
    Get
      ' Not created for a deleted row, in which case Nothing can be returned. The shared history
      ' is handed over only when GlobalExecutive has a value.
      If _row.RowState <> DataRowState.Deleted AndAlso _executiveGroups Is Nothing Then
        _executiveGroups = New GroupRange(Me)
        If Not GlobalExecutive Is Nothing Then
          _executiveGroups.IsRequired = GlobalExecutive
          _executiveGroups._propertyHistory = _propertyHistory
        End If
        ' Forwards changes in the range so they raise ExecutiveGroups and request new comms
        ' packages.
        AddHandler _executiveGroups.PropertyChanged, AddressOf GlobalExecutiveGroupRangePropertyWasChanged
      End If
      Return _executiveGroups
    End Get
  End Property


#End Region

  Default Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      Dim retVal As String = MyBase.Item(propertyName)

      ' Adds cross-field checks for TimedMinutes only when the base found no error. Example: Timed
      ' with 3 minutes passes Range (2 to 59) but gets SelectAntipassbackTime here because 3 < 5;
      ' 10 minutes under Hard gets NotAllowedToSetAntipassbackTime. A Nothing value makes both
      ' comparisons Nothing, which If treats as False.
      Select Case propertyName
        Case "TimedMinutes"
          If String.IsNullOrWhiteSpace(retVal) Then
            If ((TimedMinutes < 5) AndAlso (Mode = AntiPassbackMode.Timed)) Then
              retVal = Utils.GetResource("SelectAntipassbackTime")
            End If
            If TimedMinutes > 0 AndAlso Mode <> AntiPassbackMode.Timed Then
              retVal = Utils.GetResource("NotAllowedToSetAntipassbackTime")
            End If
          End If

        Case Else
          retVal = MyBase.Item(propertyName)
      End Select

      Return retVal
    End Get
  End Property

#Region "Public Overrides"

  Public Overrides ReadOnly Property WasModified As Boolean
    Get
      ' Added, Modified, Deleted and Detached all count as modified.
      Return Not (_row.RowState = DataRowState.Unchanged)
    End Get
  End Property

#End Region

#Region "Friend Properties"

#End Region

#Region "Constructor"

  ''' <summary>
  ''' Wraps an existing row and listens to the DAL event so it can swap in a replacement row.
  ''' </summary>
  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
    MyBase.New(row, parent)
    Me.ModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Mode"}
    Me.TimedMinutesValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimedMinutes"}
    AddHandler DAL.AntiPassback.ModifiedAntiPassbackeRemoved, AddressOf ModifiedRowDeleted
  End Sub

  ''' <summary>
  ''' Defaults go straight into the row, bypassing the setters, so no history is recorded; the comms
  ''' flag makes the first Save send packages.
  ''' </summary>
  Protected Friend Sub New(ByVal acu As ACU)
    MyBase.New(DAL.AntiPassback.Create, acu)
    Me.ModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Mode"}
    Me.TimedMinutesValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimedMinutes"}
    'set defaults
    _row("AntiPassbackMode") = AntiPassbackMode.Hard
    _row("AntiPassbackGlobalExecutive") = False
    _getCommsPackages = True
    AddHandler DAL.AntiPassback.ModifiedAntiPassbackeRemoved, AddressOf ModifiedRowDeleted
  End Sub

#End Region

#Region "Save, Refresh, Delete, etc"

  Protected Friend Sub Save(transaction As Data.Common.DbTransaction)

    ' Nothing is written unless this row or the created group range changed.
    If WasModified OrElse (Not _executiveGroups Is Nothing AndAlso _executiveGroups.WasModified) Then
      'If CONTAINING record has never been saved - Need to SET modified so RELATED table saves as ADD. - Range record State should start as Unchanged - EXCEPT if Was created new but FAILED save - try save again. So use history NOT row state.
      If _row.RowState = DataRowState.Unchanged AndAlso _propertyHistory.Count > 0 Then _row.SetModified()

      'We need to know what kind of save we need to do at the end of succesful save of the containing relation record - not at beginning
      Dim saveType As New SystemTransactionType
      ' Both Detached and Added rows are recorded as Created.
      If _row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Added Then
        saveType = SystemTransactionType.Created
      ElseIf _row.RowState = DataRowState.Deleted Then
        saveType = SystemTransactionType.Deleted
      Else
        saveType = SystemTransactionType.Updated
      End If

      ' The row is added to the DAL first, then saved within the caller's transaction.
      DAL.AntiPassback.Add(_row)
      DAL.AntiPassback.Save(_row, transaction)

      If Not _executiveGroups Is Nothing Then _executiveGroups.Save(transaction)
      ' Parent is cast to Panel for status and to ACU for packages; a disabled panel gets no
      ' packages.
      If Not Convert.ToInt32(CType(Parent, Panel).Status) = PanelStatus.Disabled Then
        If _getCommsPackages = True Then
          _CommsAntiPassbackRows = Comms.CreateAntiPassbackPackageRows(CType(Parent, ACU))
          For Each dr In _CommsAntiPassbackRows
            DAL.ServerPackage.Add(dr)
            DAL.ServerPackage.Save(dr, transaction)
          Next

        End If
      End If
      'Save Generic Auto Increment History
      If _propertyHistory.Count > 0 Then
        ' Saved in the same DbTransaction and kept so AcceptChanges or RejectChanges can settle
        ' it.
        _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(saveType, New List(Of Object) From {Me}, _propertyHistory, Parent.Parent, , CType(Parent, ACU).Name)
        _savedSystemTransaction.Save(transaction)
      End If
    End If

  End Sub

  Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedGuids As List(Of Guid) = Nothing)
    ' Read before Populate, so later CheckForChanges calls detect rows newer than this refresh.
    maxRowVersion = DAL.AntiPassback.GetMaxRowVersion(ID)
    DAL.AntiPassback.Populate(ID, keepChanges, modifiedGuids)

    If Not _executiveGroups Is Nothing Then
      _executiveGroups.Refresh(keepChanges)
    End If

    'Remove any existing transactions to be saved, because we have blown away any changes
    If Not keepChanges Then
      _propertyHistory.Clear()
      If Not _savedSystemTransaction Is Nothing Then
        _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
      End If
    End If
  End Sub

  Protected Friend Overrides Sub Delete()
    ' The group range is deleted before its containing row.
    If Not _executiveGroups Is Nothing Then _executiveGroups.Delete()
    DAL.AntiPassback.Delete(_row)
  End Sub

  ''' <summary>
  ''' Meant to follow a successful commit; clearing the comms flag means the next Save sends
  ''' packages only after a new change.
  ''' </summary>
  Friend Sub AcceptChanges()
    DAL.AntiPassback.AcceptChanges(_row)
    If Not _executiveGroups Is Nothing Then _executiveGroups.AcceptChanges()
    For Each dr In _CommsAntiPassbackRows
      DAL.ServerPackage.AcceptChanges(dr)
    Next
    _getCommsPackages = False
    _CommsAntiPassbackRows.Clear()
    _propertyHistory.Clear()
    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If

  End Sub

  Friend Sub CheckForChanges()

    ' A row newer than the last refresh re-raises every notification.
    If OriginalRowVersion > maxRowVersion Then
      RaisePropertyChangedEvents()
    End If

  End Sub

  Public Overrides Sub RejectChanges()
    If Not _executiveGroups Is Nothing Then
      ' IsRequired is reset from GlobalExecutive as read before the base rollback, then the range
      ' rolls back.
      _executiveGroups.IsRequired = GlobalExecutive
      _executiveGroups.RejectChanges()
    End If
    MyBase.RejectChanges()
    For Each dr In _CommsAntiPassbackRows
      DAL.ServerPackage.RejectChanges(dr)
    Next
    _getCommsPackages = False
    _CommsAntiPassbackRows.Clear()
    ' Notifications are skipped for a detached row or one with no original version.
    If _row.RowState <> DataRowState.Detached AndAlso _row.HasVersion(System.Data.DataRowVersion.Original) Then
      RaisePropertyChangedEvents()
    End If
    _propertyHistory.Clear()
    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If

  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()

    ' Each OnPropertyChanged call sets the comms flag, so its value is saved and restored to stop
    ' re-notification alone from triggering packages.
    Dim keepGetCommsPackages As Boolean = _getCommsPackages
    OnPropertyChanged(GlobalExecutiveEventArgs)
    OnPropertyChanged(ModeEventArgs)
    OnPropertyChanged(TimedMinutesEventArgs)
    OnPropertyChanged(ExecutiveGroupsEventArgs)
    _getCommsPackages = keepGetCommsPackages

  End Sub

  Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean

    ' Unmodified records add no errors, yet the result covers the whole incoming list, which may
    ' already hold errors from elsewhere.
    If WasModified Then
      ' start with base validation - since it gets properties decorated with attributes, 
      ' and also handles IValidatableObject stuff. 
      ' We hope it goes fast, as it uses compiled expressions for property access.
      Dim baseValidated As Boolean = MyBase.Validate(validationErrors)
      'This will handle our ExeciveGroups even though it's not decorated with the Validationn attributes
      If Not _executiveGroups Is Nothing Then
        'Need to add it's own errors as a group(otherwise that list will be lost)
        Dim InnerValidationErrors As New List(Of ValvivioValidationError)
        ' Only the first inner error message is kept, attributed to ExecutiveGroups.
        baseValidated = baseValidated And (_executiveGroups.Validate(InnerValidationErrors))
        If InnerValidationErrors.Count > 0 Then
          validationErrors.Add(New ValvivioValidationError(ExecutiveGroups, {"ExecutiveGroups"}, InnerValidationErrors(0).ErrorMessage.ToString))
        End If
      End If
    End If
    'Error of any lolly will return false
    Return (validationErrors.Count = 0)

  End Function

  Private Sub ModifiedRowDeleted(ByVal r As DataRow)
    ' On a matching ID the unsaved row leaves its table and the passed row is adopted; reading
    ' ExecutiveGroups creates the range if needed before it is told.
    If Equals(r("ID"), ID) Then
      'Remove not saved record from table as it no longer matches any CONTAINING record
      _row.Table.Rows.Remove(_row)
      _row = r
      ExecutiveGroups.ModifiedRangeWasDeleted()
    End If
  End Sub

  Private Sub GlobalExecutiveGroupRangePropertyWasChanged(sender As Object, e As PropertyChangedEventArgs)
    ' Do we need to send an updated comms package
    If Not e.PropertyName = "LastRefreshed" Then
      _getCommsPackages = True
      OnPropertyChanged(ExecutiveGroupsEventArgs)
    End If
  End Sub

#End Region

#Region "INotifyPropertyChanged Interface"

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
    'Was Using Invoke but Fails if not called from dispatcher thread - BeginInvoke avoids this problem
    MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    If Not e.PropertyName = "LastRefreshed" Then
      _getCommsPackages = True
    End If

  End Sub

#End Region

End Class
