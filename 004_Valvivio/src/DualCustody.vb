Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' The dual custody settings of a door: while its schedule is on (or always, without one) the
''' door opens only for two cards, by the on mode, otherwise by the off mode; the second card must
''' come within the timeout. The settings are columns of the door's row; the master, supervisor
''' and any-card group ranges are links of their own (DualCustodyGroups).
''' </summary>
Public Class DualCustody
    Inherits UniqueBase

    Friend Const MasterRangeType As Integer = 0
    Friend Const SupervisorRangeType As Integer = 1
    Friend Const AnyCardRangeType As Integer = 2

    Private _wasModified As Boolean
    Private _masterRange As GroupRange
    Private _supervisorRange As GroupRange
    Private _anyCardRange As GroupRange
    Private TimeoutValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Timeout"}

    Protected Shared ReadOnly TimeoutEventArgs As New PropertyChangedEventArgs("Timeout")
    Protected Shared ReadOnly OnModeEventArgs As New PropertyChangedEventArgs("OnMode")
    Protected Shared ReadOnly OffModeEventArgs As New PropertyChangedEventArgs("OffMode")
    Protected Shared ReadOnly DualCustodyTimeZoneEventArgs As New PropertyChangedEventArgs("DualCustodyTimeZone")
    Protected Shared ReadOnly IsDualCustodyEnabledEventArgs As New PropertyChangedEventArgs("IsDualCustodyEnabled")

#Region " Constructors "

    ''' <summary>
    ''' The settings of a stored door, read from its row.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Door)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' The settings of a new door, written into its row.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Door, ByVal timeout As Integer, ByVal timeZone As TimeZone, ByVal onMode As DualCustodyMode, ByVal offMode As DualCustodyMode)
        MyBase.New(row, parent)
        _row("DualCustodyTimeOut") = timeout
        _row("DualCustodyTimeZone_ID") = If(timeZone Is Nothing, DBNull.Value, CObj(timeZone.ID))
        _row("DualCustodyOnMode") = onMode
        _row("DualCustodyOffMode") = offMode
    End Sub

#End Region

#Region " Properties "

    Public Shadows ReadOnly Property Parent() As Door
        Get
            Return CType(MyBase.Parent, Door)
        End Get
    End Property

    ''' <summary>
    ''' Seconds within which the second card must be shown.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredDualCustodyTimeout", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Timeout() As Integer
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("DualCustodyTimeOut")) Then Return 0
            Return CInt(_row("DualCustodyTimeOut"))
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, TimeoutValidationContext)
            _propertyHistory.Add("DualCustodyTimeout", Timeout, Me, False, "", True, Nothing)
            _row("DualCustodyTimeOut") = value
            _wasModified = True
            OnPropertyChanged(TimeoutEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredDualCustodyOnMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property OnMode() As DualCustodyMode
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("DualCustodyOnMode")) Then Return DualCustodyMode.NotAssigned
            Return CType(CInt(_row("DualCustodyOnMode")), DualCustodyMode)
        End Get
        Set(ByVal value As DualCustodyMode)
            _propertyHistory.Add("DualCustodyOnMode", OnMode, Me, False, "", True, Nothing)
            _row("DualCustodyOnMode") = value
            _wasModified = True
            OnPropertyChanged(OnModeEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredDualCustodyOffMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property OffMode() As DualCustodyMode
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("DualCustodyOffMode")) Then Return DualCustodyMode.NotAssigned
            Return CType(CInt(_row("DualCustodyOffMode")), DualCustodyMode)
        End Get
        Set(ByVal value As DualCustodyMode)
            _propertyHistory.Add("DualCustodyOffMode", OffMode, Me, False, "", True, Nothing)
            _row("DualCustodyOffMode") = value
            _wasModified = True
            OnPropertyChanged(OffModeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The schedule that switches between the on and the off mode; NotApplicable without one.
    ''' </summary>
    Public Property DualCustodyTimeZone() As TimeZone
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("DualCustodyTimeZone_ID")) Then Return TimeZone.NotApplicable
            Dim id As Object = _row("DualCustodyTimeZone_ID")
            ' The built-in schedules are the shared objects the panel upload compares against.
            If Object.Equals(id, TimeZone.NotApplicable.ID) Then Return TimeZone.NotApplicable
            If Object.Equals(id, TimeZone.AllDay.ID) Then Return TimeZone.AllDay
            Dim found As TimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, id))
            Return If(found, TimeZone.NotApplicable)
        End Get
        Set(ByVal value As TimeZone)
            _propertyHistory.Add("DualCustodyTimeZone", DualCustodyTimeZone, Me, False, "", True, Nothing)
            _row("DualCustodyTimeZone_ID") = If(value Is Nothing, DBNull.Value, CObj(value.ID))
            _wasModified = True
            OnPropertyChanged(DualCustodyTimeZoneEventArgs)
            OnPropertyChanged(IsDualCustodyEnabledEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' True while the door has a dual custody schedule (any but NotApplicable); switching it on
    ''' gives the door the AllDay schedule, switching it off takes the schedule away.
    ''' </summary>
    Public Property IsDualCustodyEnabled() As Boolean
        Get
            Return Not DualCustodyTimeZone = TimeZone.NotApplicable
        End Get
        Set(ByVal value As Boolean)
            If value = IsDualCustodyEnabled Then Return
            DualCustodyTimeZone = If(value, TimeZone.AllDay, TimeZone.NotApplicable)
        End Set
    End Property

    ''' <summary>
    ''' The master cards' groups.
    ''' </summary>
    Public ReadOnly Property MasterRange() As GroupRange
        Get
            If _masterRange Is Nothing Then _masterRange = NewRange(MasterRangeType)
            Return _masterRange
        End Get
    End Property

    ''' <summary>
    ''' The supervisors' groups, needed by the modes that ask for a supervisor card.
    ''' </summary>
    Public ReadOnly Property SupervisorRange() As GroupRange
        Get
            If _supervisorRange Is Nothing Then _supervisorRange = NewRange(SupervisorRangeType)
            Return _supervisorRange
        End Get
    End Property

    ''' <summary>
    ''' The groups whose cards count as any card.
    ''' </summary>
    Public ReadOnly Property AnyCardRange() As GroupRange
        Get
            If _anyCardRange Is Nothing Then _anyCardRange = NewRange(AnyCardRangeType)
            Return _anyCardRange
        End Get
    End Property

    Private Function NewRange(ByVal rangeType As Integer) As GroupRange
        Dim range As New GroupRange(Me, rangeType)
        range._propertyHistory = _propertyHistory
        AddHandler range.PropertyChanged, AddressOf RangeChanged
        Return range
    End Function

    Private ReadOnly Property LoadedRanges() As IEnumerable(Of GroupRange)
        Get
            Return New GroupRange() {_masterRange, _supervisorRange, _anyCardRange}.Where(Function(r) r IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' True after an edit of the settings or of a range; the door's own changes are not counted.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified OrElse LoadedRanges.Any(Function(r) r.WasModified)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' A mode needs the any-card range, a mode with supervisors also the supervisor range, and a
    ''' schedule needs an on mode.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        Dim count As Integer = validationErrors.Count
        MyBase.Validate(validationErrors)

        If Not Object.Equals(DualCustodyTimeZone, TimeZone.NotApplicable) AndAlso OnMode = DualCustodyMode.NotAssigned Then
            validationErrors.Add(New ValvivioValidationError(Me, {"OnMode"}, GetDataValidationResource("ProvideDualCustodyMode")))
        End If
        If (OnMode <> DualCustodyMode.NotAssigned OrElse OffMode <> DualCustodyMode.NotAssigned) AndAlso
           (AnyCardRange.BeginningGroup Is Nothing OrElse AnyCardRange.EndingGroup Is Nothing) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"AnyCardRange"}, GetDataValidationResource("ProvideDualCustodyGroupRange")))
        End If
        If (OnMode >= DualCustodyMode.OneSupervisorAndAnyCard OrElse OffMode >= DualCustodyMode.OneSupervisorAndAnyCard) AndAlso
           (SupervisorRange.BeginningGroup Is Nothing OrElse SupervisorRange.EndingGroup Is Nothing) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"SupervisorRange"}, GetDataValidationResource("ProvideDualCustodySupervisorGroupRange")))
        End If
        For Each range As GroupRange In LoadedRanges
            range.Validate(validationErrors)
        Next
        Return validationErrors.Count = count
    End Function

    ''' <summary>
    ''' Writes the changed group ranges; the settings go with the door's row.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each range As GroupRange In LoadedRanges
            range.Save(transaction)
        Next
    End Sub

    ''' <summary>
    ''' The door is deleted: its ranges are emptied, so the next save removes their links.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        MasterRange.Delete()
        SupervisorRange.Delete()
        AnyCardRange.Delete()
    End Sub

    Friend Overrides Sub AcceptChanges()
        For Each range As GroupRange In LoadedRanges
            range.AcceptChanges()
        Next
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Returns the ranges to their loaded groups; the settings return with the door's row.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        For Each range As GroupRange In LoadedRanges
            range.RejectChanges()
        Next
        _wasModified = False
        RaisePropertyChangedEvents()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Friend Sub Refresh(ByVal keepChanges As Boolean)
        For Each range As GroupRange In LoadedRanges
            range.Refresh(keepChanges)
        Next
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(TimeoutEventArgs)
        OnPropertyChanged(OnModeEventArgs)
        OnPropertyChanged(OffModeEventArgs)
        OnPropertyChanged(DualCustodyTimeZoneEventArgs)
        OnPropertyChanged(IsDualCustodyEnabledEventArgs)
    End Sub

    Private Sub RangeChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        OnPropertyChanged(e)
    End Sub

#End Region

End Class
