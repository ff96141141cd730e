' Wraps one DataRow as an editable weekly schedule. The schedule holds weekly time periods keyed
' by start time, where the TimeSpan's day part is the DayOfWeek. It also holds MaxHolidays holiday
' lists and default off times for weekdays and for holidays. Add and Remove methods merge
' overlapping periods through RetrieveOverlappingItems and ResolveOverlap, then RefreshSchedules
' rebuilds the owned ScheduleList from these in-memory collections. InitializeTimePeriods,
' InitializeHolidayTimePeriods and ReInitializeTimePeriods go the other way and rebuild the
' collections, and deep-copied "original" snapshots, from the ScheduleList. Save checks roles on
' the thread principal, writes an audit SystemTransaction built by GetChangeDetails and hands the
' row and schedules to the DAL; AcceptChanges and RejectChanges then commit or undo the in-memory
' state. The three shared special schedules are read-only here: renaming, editing periods and
' deleting them all throw.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.ObjectModel
Imports Valvivio.Enums
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Data.Common

''' <summary>
''' Serialized under the contract name "Schedule" with only Name, Type and Schedules (as
''' "TimePeriods") as members, in that order.
''' </summary>
<DataContract(Name:="Schedule")> _
Public Class TimeZone
    Inherits UniqueBase
    Implements IComparable

#Region " Class Declarations "

    ''' <summary>
    ''' Occurs when a change in the number of schedules is detected from the database during a refresh.
    ''' </summary>
    Friend Shadows Event SchedulesChanged As EventHandler(Of TScheduleCountChangeEventArgs)

    ''' <summary>
    ''' Raised by RejectChanges when the row is or becomes Detached, which happens when a schedule
    ''' that was only added is rolled back, so holders can drop the object.
    ''' </summary>
    Friend Event TimeZoneRejected(ByVal timezone As TimeZone)

    ''' <summary>
    ''' Created lazily by the Schedules getter, by the creating constructor or by SetSchedules; each
    ''' creation subscribes ReInitializeTimePeriods to SchedulesChangedDuringRefresh, so a refresh
    ''' that alters the schedule set rebuilds the in-memory period collections.
    ''' </summary>
    Private _schedules As ScheduleList
    ''' <summary>
    ''' Weekly periods keyed by StartTime, whose Days part is the DayOfWeek (0 = Sunday to 6 =
    ''' Saturday), so ordering by key is ordering across the week. A key can hold one period only,
    ''' which is why adds first remove any period with the same start. Internal code reads this
    ''' through _timeZoneTimePeriods so it is filled on first use.
    ''' </summary>
    Private WithEvents _timePeriods As SortedList(Of TimeSpan, TimePeriod)
    ''' <summary>
    ''' One sorted list per holiday, always MaxHolidays lists once initialized. The list index is
    ''' the zero-based holiday number, and AddHolidayTimePeriod rewrites a period's day part to that
    ''' index.
    ''' </summary>
    Private _hTimePeriods As List(Of SortedList(Of TimeSpan, TimePeriod))

    ''' <summary>
    ''' Each default off time is a period from 00:00 to its EndTime, and the EndTime carries both
    ''' the day and the clock time. Adding and removing match entries by EndTime alone.
    ''' </summary>
    Private _defaultOffTimes As ObservableCollection(Of TimePeriod)
    ''' <summary>
    ''' Holiday default off times; their Day holds the zero-based holiday number cast to DayOfWeek,
    ''' so holiday 1 is stored as Sunday.
    ''' </summary>
    Private _defaultHolidayOffTimes As ObservableCollection(Of TimePeriod)

    'for the undoing of modifications
    Private _originalTimePeriods As SortedList(Of TimeSpan, TimePeriod) = New SortedList(Of TimeSpan, TimePeriod)
    ''' <summary>
    ''' The original* collections are deep copies of the state last loaded or accepted.
    ''' GetChangeDetails prints them as the "From" side of the audit text, and they are refilled by
    ''' the Initialize methods and by AcceptChanges.
    ''' </summary>
    Private _originalHTimePeriods As List(Of SortedList(Of TimeSpan, TimePeriod)) = New List(Of SortedList(Of TimeSpan, TimePeriod))
    Private _originalDefaultOffTimes As List(Of TimePeriod) = New List(Of TimePeriod)
    Private _originalDefaultHolidayOffTimes As List(Of TimePeriod) = New List(Of TimePeriod)
    ''' <summary>
    ''' Audit records that are pending until AcceptChanges accepts them or RejectChanges rolls them
    ''' back. Delete builds the deletion record, and Save builds the added or edited record.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Number of holiday lists. AddHolidayTimePeriod and RemoveHolidayTimePeriod use zero-based
    ''' holiday numbers (0 to 2), while AddDefaultHolidayOffTime, RemoveDefaultHolidayOffTime and
    ''' ShouldBeOnInHolidayHours take one-based numbers (1 to 3) and subtract one.
    ''' </summary>
    Public Const MaxHolidays As Integer = 3

    ''' <summary>
    ''' Cached special schedules, loaded from the DAL on first access through the matching shared
    ''' properties.
    ''' </summary>
    Private Shared _notApplicable As TimeZone
    Private Shared _allDay As TimeZone
    Private Shared _always As TimeZone
    ''' <summary>
    ''' Filled by IsReferenced and Refresh with the reference texts the DAL returns for this ID.
    ''' Because it is observable, bound views see each Clear and Add.
    ''' </summary>
    Private _references As New ObservableCollection(Of String)
    ''' <summary>
    ''' Set by every edit and by the creating constructor; cleared by AcceptChanges, by
    ''' RejectChanges and by Refresh without keepChanges. PreSave, PreSave(rows), SaveSchedules and
    ''' Save do nothing while it is False, unless the row is new.
    ''' </summary>
    Private _wasModified As Boolean = False

    ''' <summary>
    ''' Built once in the constructors with MemberName set, then reused by each property setter's
    ''' call to Validator.ValidateProperty.
    ''' </summary>
    Private NameValidationContext As Object
    Private GlobalMessageValidationContext As Object

    ''' <summary>
    ''' Shared argument objects, one per property, reused for every PropertyChanged notification
    ''' this class raises.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly GlobalMessageEventArgs As New PropertyChangedEventArgs("GlobalMessage")
    Protected Shared ReadOnly SchedulesEventArgs As New PropertyChangedEventArgs("Schedules")
    Protected Shared ReadOnly TimeZoneTimePeriodsEventArgs As New PropertyChangedEventArgs("TimeZoneTimePeriods")
    Protected Shared ReadOnly HolidayTimePeriodsEventArgs As New PropertyChangedEventArgs("HolidayTimePeriods")
    Protected Shared ReadOnly DefaultOffTimePeriodsEventArgs As New PropertyChangedEventArgs("DefaultOffTimes")
    Protected Shared ReadOnly DefaultHolidayOffTimesEventArgs As New PropertyChangedEventArgs("DefaultHolidayOffTimes")
    Protected Shared ReadOnly ReferencesEventArgs As New PropertyChangedEventArgs("References")
#End Region

#Region " Properties "

    ''' <summary>
    ''' Loaded from the DAL on first access and cached for the process. Later calls return the same
    ''' instance, which the edit methods compare against with Equals to refuse changes.
    ''' </summary>
    Public Shared ReadOnly Property NotApplicable As TimeZone
        Get
            If _notApplicable Is Nothing Then _notApplicable = DAL.TimeZone.GetNATimeZone
            Return _notApplicable
        End Get
    End Property
    ''' <summary>
    ''' Same lazy caching as NotApplicable, for the all-day schedule.
    ''' </summary>
    Public Shared ReadOnly Property AllDay() As TimeZone
        Get
            If _allDay Is Nothing Then _allDay = DAL.TimeZone.Get24HourTimeZone
            Return _allDay
        End Get
    End Property

    ''' <summary>
    ''' Same lazy caching as NotApplicable, for the always-on schedule.
    ''' </summary>
    Public Shared ReadOnly Property Always As TimeZone
        Get
            If _always Is Nothing Then _always = DAL.TimeZone.GetAlwaysTimeZone()
            Return _always
        End Get
    End Property

    ''' <summary>
    ''' Required rejects an empty string, since RequiredAttribute does not allow empty strings by
    ''' default, and StringLength caps the name at 50 characters; the setter and the Item indexer
    ''' both run these rules.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    <DataMember(Name:="Name", Order:=0)> _
    Public Property Name() As String
        Get
            ' A detached row that holds no proposed values reports an empty name instead of
            ' reading the row.
            If _row.RowState = DataRowState.Detached And Not _row.HasVersion(DataRowVersion.Proposed) Then Return String.Empty
            ' The three special IDs never read the Name column. They show a localized resource
            ' text, and fall back to a built-in text when the resource is missing or blank.
            If Object.Equals(ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                Dim displayName As String = Utils.GetResource("Always")
                If String.IsNullOrWhiteSpace(displayName) Then displayName = "Always"
                Return displayName
            ElseIf Object.Equals(ID, DAL.TimeZone.NATimeZoneID) Then
                Dim displayName As String = Utils.GetResource("NoAccess")
                If String.IsNullOrWhiteSpace(displayName) Then displayName = "No Access"
                Return displayName
            ElseIf Object.Equals(ID, DAL.TimeZone.AllDayTimeZoneID) Then
                Dim displayName As String = Utils.GetResource("AllDayAccess")
                If String.IsNullOrWhiteSpace(displayName) Then displayName = "24HR"
                Return displayName
            Else
                ' A Deleted DataRow only exposes its Original version, and reading the current
                ' version would throw, so deleted schedules still show the name they had.
                Return CStr(If(_row.RowState <> DataRowState.Deleted, _row("Name"), _row("Name", DataRowVersion.Original)))
            End If
        End Get
        Set(ByVal value As String)
            ' Runs before the special-ID check, so an invalid value throws ValidationException
            ' even on a special schedule.
            Validator.ValidateProperty(value, NameValidationContext)

            If Object.Equals(ID, DAL.TimeZone.AlwaysTimeZoneID) Or Object.Equals(ID, DAL.TimeZone.NATimeZoneID) Or Object.Equals(ID, DAL.TimeZone.AllDayTimeZoneID) Then
                Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
            End If

            ' The old value, read through the getter, goes into the property history before the
            ' column changes. GetChangeDetails later prints that history in the audit text.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            _wasModified = True
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The schedule as it is described to the panels: its name.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return Name
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredGlobalMessage", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property GlobalMessage() As Boolean
        Get
            ' Same Original-version read as Name, so a deleted schedule still reports its last
            ' flag.
            Return CBool(If(_row.RowState <> DataRowState.Deleted, _row("GlobalMessage"), _row("GlobalMessage", DataRowVersion.Original)))
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, GlobalMessageValidationContext)
            _propertyHistory.Add("GlobalMessage", GlobalMessage, Me, False, "", True, Nothing)
            _row("GlobalMessage") = value
            _wasModified = True
            OnPropertyChanged(GlobalMessageEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The type is written to the row only by the creating constructor; the private setter does
    ''' nothing.
    ''' </summary>
    <DataMember(Name:="Type", Order:=1)> _
    Public Property Type As ScheduleTypes
        Get
            ' A detached row without a Proposed version reports ValvivioSchedule.
            If _row.RowState = DataRowState.Detached And Not _row.HasVersion(DataRowVersion.Proposed) Then Return ScheduleTypes.ValvivioSchedule
            ' Deleted rows are read from their Original version, as Name does.
            Return CType(If(_row.RowState <> DataRowState.Deleted, _row("Type"), _row("Type", DataRowVersion.Original)), ScheduleTypes)
        End Get
        Private Set(ByVal value As ScheduleTypes)

        End Set
    End Property

    ''' <summary>
    ''' Builds new lists on each call, indexed by zero-based holiday number, so changing a returned
    ''' list leaves this schedule untouched. The TimePeriod objects inside are the same references
    ''' held here, and edits must go through AddHolidayTimePeriod and RemoveHolidayTimePeriod.
    ''' </summary>
    Public ReadOnly Property HolidayTimePeriods As List(Of List(Of TimePeriod))
        Get
            Dim returnList As New List(Of List(Of TimePeriod))
            If _holidayTimePeriods Is Nothing Then InitializeHolidayTimePeriods()
            Dim holidayPeriods As SortedList(Of TimeSpan, TimePeriod)
            For Each holidayPeriods In _holidayTimePeriods 'For each holiday
                returnList.Add(New List(Of TimePeriod)(holidayPeriods.Values)) 'get all the timeperiods for that holiday
            Next
            Return returnList
        End Get
    End Property

    ''' <summary>
    ''' Serialized as "TimePeriods"; this is the ScheduleList that RefreshSchedules rebuilds from
    ''' the in-memory collections.
    ''' </summary>
    <DataMember(Name:="TimePeriods", Order:=2)> _
    Public ReadOnly Property Schedules As ScheduleList
        Get
            If _schedules Is Nothing Then
                _schedules = New ScheduleList(Me)
                AddHandler _schedules.SchedulesChangedDuringRefresh, AddressOf ReInitializeTimePeriods
            End If
            Return _schedules
        End Get
    End Property

    ''' <summary>
    ''' A copy of the weekly periods in key order, from Sunday 00:00 onward; changes to the list
    ''' itself are not seen here.
    ''' </summary>
    Public ReadOnly Property TimeZoneTimePeriods As List(Of TimePeriod)
        Get
            Return New List(Of TimePeriod)(_timeZoneTimePeriods.Values)
        End Get
    End Property

    ''' <summary>
    ''' InitializeTimePeriods fills default off times along with the weekly periods, so it is the
    ''' lazy loader here too.
    ''' </summary>
    Public ReadOnly Property DefaultOffTimes As ObservableCollection(Of TimePeriod)
        Get
            If _defaultOffTimes Is Nothing Then InitializeTimePeriods()
            Return _defaultOffTimes
        End Get
    End Property

    Public ReadOnly Property DefaultHolidayOffTimes As ObservableCollection(Of TimePeriod)
        Get
            If _defaultHolidayOffTimes Is Nothing Then InitializeHolidayTimePeriods()
            Return _defaultHolidayOffTimes
        End Get
    End Property

    ''' <summary>
    ''' Lazy accessor used by internal code, so the weekly list is built from Schedules the first
    ''' time it is needed.
    ''' </summary>
    Private ReadOnly Property _timeZoneTimePeriods As SortedList(Of TimeSpan, TimePeriod)
        Get
            If _timePeriods Is Nothing Then InitializeTimePeriods()
            Return _timePeriods
        End Get
    End Property

    ''' <summary>
    ''' Lazy accessor for the holiday lists. Once _hTimePeriods is set it returns the field
    ''' directly, so the Initialize methods can call it without recursion.
    ''' </summary>
    Private ReadOnly Property _holidayTimePeriods As List(Of SortedList(Of TimeSpan, TimePeriod))
        Get
            If _hTimePeriods Is Nothing Then InitializeHolidayTimePeriods()
            Return _hTimePeriods
        End Get
    End Property

    ''' <summary>
    ''' Reloads only while the collection is empty, so a schedule with no references queries the DAL
    ''' on every read. PropertyChanged is raised only when the reload found at least one entry.
    ''' </summary>
    Public ReadOnly Property References As ObservableCollection(Of String)
        Get
            If _references Is Nothing OrElse _references.Count = 0 Then
                If IsReferenced() AndAlso _references.Count <> 0 Then
                    OnPropertyChanged(ReferencesEventArgs)
                End If
            End If
            Return _references
        End Get
    End Property

    ''' <summary>
    ''' Clears and refills _references from the DAL on each call. It is therefore both a query and a
    ''' reload, and Save, References and callers all get fresh data.
    ''' </summary>
    Public Function IsReferenced() As Boolean
        If _references IsNot Nothing Then
            _references.Clear()
        Else
            _references = New ObservableCollection(Of String)
        End If
        For Each comment As String In DAL.TimeZone.GetReferences(ID)
            _references.Add(comment)
        Next
        Return _references.Count > 0
    End Function

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Holds all the error messages for given property.
    ''' Key is the name of the property, Value is the error message.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            ' Data-error lookup: an empty result means no error. The listed collection and
            ' reference members are never validated. Name runs the DataAnnotations rules on its
            ' current value, read by name through CallByName, and joins all messages one per line.
            ' An ArgumentException from that path leaves the result empty.
            Dim errorMessage As String = String.Empty
            Select Case propertyName
                Case "HolidayTimePeriods", "Schedules", "TimeZoneTimePeriods", "References", "IsReferenced"
                Case "Name"
                    Dim _failures As New List(Of ValidationResult)
                    Dim vc As ValidationContext = New ValidationContext(Me, Nothing, Nothing)
                    vc.MemberName = propertyName
                    Try
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), vc, _failures)
                        If _failures.Count > 0 Then
                            Dim stb As New System.Text.StringBuilder
                            For Each vr As ValidationResult In _failures
                                stb.AppendLine(vr.ErrorMessage)
                            Next
                            errorMessage = stb.ToString
                        End If
                    Catch argEx As ArgumentException
                    End Try
                Case Else
                    ' Every other property name falls back to the base class's error lookup.
                    errorMessage = MyBase.Item(propertyName)
            End Select
            Return errorMessage
        End Get
    End Property

    Public Overrides ReadOnly Property IsNew As Boolean
        Get
            ' The special schedules never count as new. Save therefore checks the edit role for
            ' them, WasDeleted asks the DAL about them, and PreSave does not treat them as
            ' inserts.
            If Object.Equals(ID, DAL.TimeZone.AllDayTimeZoneID) OrElse Object.Equals(ID, DAL.TimeZone.NATimeZoneID) OrElse Object.Equals(ID, DAL.TimeZone.AlwaysTimeZoneID) Then Return False
            Return MyBase.IsNew
        End Get
    End Property

#End Region

#Region " CTOR "

    ''' <summary>
    ''' Loading constructor for an existing row. It builds the validation contexts and then loads
    ''' the weekly periods and default off times from Schedules, which creates the ScheduleList on
    ''' first access. Holiday lists stay unloaded until first use.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        GlobalMessageValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalMessage"}
        InitializeTimePeriods()
    End Sub

    ''' <summary>
    ''' Creating constructor. The DAL supplies a fresh row, and the columns get defaults: an empty
    ''' name, GlobalMessage on, and the given type. Empty collections with MaxHolidays holiday slots
    ''' are created up front so no lazy load from the empty ScheduleList runs. The schedule is
    ''' marked modified so the first Save writes it.
    ''' </summary>
    Protected Friend Sub New(ByVal Type As Enums.ScheduleTypes)
        MyBase.New(DAL.TimeZone.Create) 'New ID is generated in the DAL
        NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        GlobalMessageValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalMessage"}
        _row("Type") = Type
        _row("Name") = ""
        _row("GlobalMessage") = True
        _timePeriods = New SortedList(Of TimeSpan, TimePeriod)
        _hTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        _originalHTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        ' _holidayTimePeriods already returns the new _hTimePeriods here, so this adds MaxHolidays
        ' empty lists to both the live and the original holiday collections. Holiday indexes 0 to
        ' 2, and the loops in GetChangeDetails, are valid at once.
        For I As Integer = 0 To MaxHolidays - 1
            _holidayTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
            _originalHTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
        Next
        _defaultOffTimes = New ObservableCollection(Of TimePeriod)
        _defaultHolidayOffTimes = New ObservableCollection(Of TimePeriod)

        _schedules = New ScheduleList(Me)
        AddHandler _schedules.SchedulesChangedDuringRefresh, AddressOf ReInitializeTimePeriods

        _wasModified = True
    End Sub

    ''' <summary>
    ''' Name is set through the property after construction, so validation runs and an empty name
    ''' throws ValidationException from the Required rule.
    ''' </summary>
    Protected Friend Sub New(ByVal name As String, ByVal type As ScheduleTypes)
        Me.New(type)
        Me.Name = name
    End Sub

#End Region

#Region " Methods "

#Region "Time Periods"

    ''' <summary>
    ''' Adds and merges, then rebuilds the ScheduleList and raises notifications.
    ''' </summary>
    Public Sub AddTimePeriod(ByVal item As TimePeriod)
        AddTimePeriod(item, False)
    End Sub

    ''' <summary>
    ''' Adds a weekly period. First it refuses special schedules and enforces the
    ''' ScheduleTypes.EPlexSchedule rules. Then it merges the item with every overlapping stored
    ''' period into one period, stores that under its start key, and hooks its reset event. Callers
    ''' that batch changes pass surpressRefreshAndEvents and call RefreshSchedules themselves.
    ''' Resized is passed on to MakeTimeBlocksTheSame.
    ''' </summary>
    Public Sub AddTimePeriod(ByVal item As TimePeriod, ByVal surpressRefreshAndEvents As Boolean, Optional ByVal Resized As Boolean = False)
        ' Reading these properties loads the special schedules from the DAL if they are not cached
        ' yet.
        If Me.Equals(AllDay) Or Me.Equals(NotApplicable) OrElse Me.Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        ' Inside one day, a start at or after the end is rejected for this type. For example,
        ' Monday 18:00 to Monday 08:00 throws.
        If Me.Type = ScheduleTypes.EPlexSchedule AndAlso item.Day = item.EndDay AndAlso item.StartTime >= item.EndTime Then
            Throw New ValidationException(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"))
        End If
        ' A period that crosses into another day is allowed only when it ends at 00:00 of the very
        ' next day; it is then cut back to 23:59 on its start day. For example, Tuesday 20:00 to
        ' Wednesday 00:00 becomes Tuesday 20:00 to Tuesday 23:59, and Saturday into Sunday 00:00
        ' works the same. Any other crossing throws.
        If Me.Type = ScheduleTypes.EPlexSchedule AndAlso item.Day <> item.EndDay Then
            'If the EPlexSchedule has a timeperiod that goes over to the next day, automatically make it so that it ends at 11:59PM instead of crossing over to the next day.
            If item.GetStartDate().AddDays(1).DayOfWeek = item.GetEndDate.DayOfWeek AndAlso item.EndTime.Hours = 0 AndAlso item.EndTime.Minutes = 0 Then
                item.SetEndDate(item.GetStartDate, item.Day)
                item.EndTime = New TimeSpan(item.Day, 23, 59, 0)
            Else
                Throw New ValidationException(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"))
            End If

        End If
        ' Set before the overlap work, so the flag stays set even if a later check throws.
        _wasModified = True
        ' Start keys of every stored period that RetrieveOverlappingItems judges to overlap the
        ' item, in ascending order.
        Dim overlappingTPKeys As List(Of TimeSpan) = RetrieveOverlappingItems(item, _timeZoneTimePeriods)
        ' Notes whether any overlapped period wraps past Saturday into Sunday, which changes how
        ' the outer pair is chosen below.
        Dim lastElementCrossesOverSaturday As Boolean
        For Each key As TimeSpan In overlappingTPKeys
            If _timeZoneTimePeriods(key).CrossesOverSaturday Then
                lastElementCrossesOverSaturday = True
                Exit For
            End If
        Next
        Dim returnTimePeriod As TimePeriod
        Dim itemOverlapsLastElementCrosses As Boolean = False
        If overlappingTPKeys.Count > 0 Then 'if item overlaps
            ' After sorting, index 0 is the earliest start in the week and the last index is the
            ' latest.
            overlappingTPKeys.Sort()
            Dim firstTimePeriod As TimePeriod
            Dim secondTimePeriod As TimePeriod
            If item.CrossesOverSaturday = False Then 'CASE ITEM LIES BETWEEN FIRST AND LAST ELEMENTS The last element can cross over Saturday but the item can't
                ' With a wrapping period involved, key order no longer matches time order. The
                ' first slot takes the lowest key on the day of the latest-keyed period, and the
                ' second slot takes the highest key on the day of the earliest-keyed period. For
                ' example, for keys Sunday 01:00 and Saturday 22:00, where the Saturday period
                ' wraps, the Saturday period goes first and the Sunday period second.
                If lastElementCrossesOverSaturday Then
                    'Find the lowest start time on the day of the last overlapping element:
                    Dim lowestTimeSpan As TimeSpan = overlappingTPKeys.Where(Function(k) k.Days = _timeZoneTimePeriods(overlappingTPKeys(overlappingTPKeys.Count - 1)).Day).ToList.ConvertAll(Of TimeSpan)(Function(k) k).Min
                    'Find the highest start time on the day of the first overlapping element:
                    Dim highestTimeSpan As TimeSpan = overlappingTPKeys.Where(Function(k) k.Days = _timeZoneTimePeriods(overlappingTPKeys(0)).Day).ToList.ConvertAll(Of TimeSpan)(Function(k) k).Max
                    firstTimePeriod = _timeZoneTimePeriods(lowestTimeSpan)
                    secondTimePeriod = _timeZoneTimePeriods(highestTimeSpan)
                Else
                    firstTimePeriod = _timeZoneTimePeriods(overlappingTPKeys(0))
                    secondTimePeriod = _timeZoneTimePeriods(overlappingTPKeys(overlappingTPKeys.Count - 1))
                End If
                'This sort of code fixes the one day or all days problem wheter the item is larger than the oldest item.
                If firstTimePeriod.CrossesOverSaturday And Not secondTimePeriod.CrossesOverSaturday Then
                    firstTimePeriod = If(firstTimePeriod.StartTime <= item.EndTime, item, firstTimePeriod)
                    secondTimePeriod = If(secondTimePeriod.EndTime >= item.EndTime, secondTimePeriod, item)
                ElseIf Not firstTimePeriod.CrossesOverSaturday And secondTimePeriod.CrossesOverSaturday Then
                    firstTimePeriod = If(firstTimePeriod.StartTime <= item.StartTime, firstTimePeriod, item)
                ElseIf firstTimePeriod.CrossesOverSaturday And secondTimePeriod.CrossesOverSaturday Then
                    secondTimePeriod = If(secondTimePeriod.EndTime >= item.EndTime, secondTimePeriod, item)
                Else
                    firstTimePeriod = If(firstTimePeriod.StartTime <= item.StartTime, firstTimePeriod, item)
                    secondTimePeriod = If(secondTimePeriod.EndTime >= item.EndTime, secondTimePeriod, item)
                End If
                ' ResolveOverlap turns the chosen pair into one period that covers both.
                returnTimePeriod = ResolveOverlap(firstTimePeriod, secondTimePeriod)
            Else
                'Find the time period that crosses Saturday and has the lowest start time:
                Dim lowestTimeSpan As TimeSpan = overlappingTPKeys.Where(Function(k) k.Days = _timeZoneTimePeriods(overlappingTPKeys(overlappingTPKeys.Count - 1)).Day).ToList.ConvertAll(Of TimeSpan)(Function(k) k).Min
                'Find the time period that crosses Saturday and has the highest end time:
                Dim highestTimeSpan As TimeSpan = overlappingTPKeys.Where(Function(k) k.Days = _timeZoneTimePeriods(overlappingTPKeys(0)).Day).ToList.ConvertAll(Of TimeSpan)(Function(k) k).Max
                firstTimePeriod = _timeZoneTimePeriods(lowestTimeSpan)
                secondTimePeriod = _timeZoneTimePeriods(highestTimeSpan)
                Dim lowestStartTime As TimeSpan = If(firstTimePeriod.StartTime < item.StartTime, firstTimePeriod.StartTime, item.StartTime)
                Dim highestEndTime As TimeSpan = If(secondTimePeriod.EndTime > item.EndTime, secondTimePeriod.EndTime, item.EndTime)
                ' The day fields come from the Days part of each TimeSpan; for example, 6.22:00
                ' gives Saturday.
                Dim newTimePeriod As New TimePeriod(CType(lowestStartTime.Days, DayOfWeek), lowestStartTime, highestEndTime, CType(highestEndTime.Days, DayOfWeek))
                returnTimePeriod = ResolveOverlap(item, newTimePeriod)
            End If
            'finally delete every overlapping initial timeSpan key
            For Each removeThis In overlappingTPKeys
                If _timeZoneTimePeriods.ContainsKey(removeThis) Then
                    If _timeZoneTimePeriods(removeThis).EndDay >= _timeZoneTimePeriods(removeThis).Day OrElse Not itemOverlapsLastElementCrosses Then
                        _timeZoneTimePeriods.Remove(removeThis)
                    End If
                End If
            Next
            item = returnTimePeriod
        Else
            ' With no overlap, this type still allows only one period per day, judged by the start
            ' day.
            If Me.Type = ScheduleTypes.EPlexSchedule AndAlso _timeZoneTimePeriods.Any(Function(x) x.Value.Day.Equals(item.Day)) Then
                '' a eplex sched can only have 1 TP per day
                Throw New ValidationException(Utils.GetDataValidationResource("EPlexSchedules1TPperday"))
            End If
        End If
        ' For this type, each block is aligned to one shared start and end time of day. The Count
        ' check also keeps the Min and Max calls there from running on an empty list, where they
        ' would throw.
        If Me.Type = ScheduleTypes.EPlexSchedule AndAlso _timeZoneTimePeriods.Count > 0 Then
            MakeTimeBlocksTheSame(item, Resized)
        End If
        If Not itemOverlapsLastElementCrosses Then
            ' SortedList.Add throws on a duplicate key, so any period already stored at this start
            ' is replaced.
            If _timeZoneTimePeriods.ContainsKey(item.StartTime) Then _timeZoneTimePeriods.Remove(item.StartTime)
            _timeZoneTimePeriods.Add(item.StartTime, item)
        End If
        ' Hooks TimePeriodReset, so a later change made through the period comes back here through
        ' a remove and re-add.
        ApplyEventHandlersToTimePeriod(item)

        If Not surpressRefreshAndEvents Then
            RefreshSchedules()
        End If
    End Sub

    ''' <summary>
    ''' Removes, then refreshes the ScheduleList and raises notifications.
    ''' </summary>
    Public Function RemoveTimePeriod(ByVal item As TimePeriod) As Boolean
        Return RemoveTimePeriod(item, False)
    End Function

    ''' <summary>
    ''' Returns True only when the key was in the weekly list and the ScheduleList also removed the
    ''' period; a Nothing item returns the default False. Removal is by StartTime only, so any
    ''' stored period with that start goes, whatever its end. SchedulesChanged is raised with the
    ''' counts before and after, even when the other events are suppressed.
    ''' </summary>
    Private Function RemoveTimePeriod(ByVal item As TimePeriod, ByVal surpressRefreshAndEvents As Boolean) As Boolean
        If Me.Equals(AllDay) Or Me.Equals(NotApplicable) OrElse Me.Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If item Is Nothing Then Exit Function
        _wasModified = True
        Dim schedCountBefore, schedCountAfter As Integer
        schedCountBefore = Schedules.Count
        ' VB's And evaluates both sides, so the ScheduleList removal on the next line runs even
        ' when the key was not in the weekly list.
        Dim wasRemoved As Boolean = _timeZoneTimePeriods.Remove(item.StartTime)
        'Remove time period from schedule in case it wasn't removed
        wasRemoved = wasRemoved And RemoveTimePeriodFromSchedule(item, surpressRefreshAndEvents)
        ' Passes False so RefreshSchedules raises no count event of its own; the count event below
        ' uses the count taken before the removal.
        If Not surpressRefreshAndEvents Then RefreshSchedules(False)
        schedCountAfter = Schedules.Count
        If Not surpressRefreshAndEvents Then
            OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
            OnPropertyChanged(SchedulesEventArgs)
        End If
        RaiseEvent SchedulesChanged(Me, New TScheduleCountChangeEventArgs(schedCountBefore, schedCountAfter))
        Return wasRemoved
    End Function

    ''' <summary>
    ''' Gives every weekly period the same start and end time of day. TimeSpans are rebuilt with day
    ''' 0 so only clock times are compared. The reference end is the clock time of the greatest
    ''' EndTime, meaning the period that ends latest in the week. The reference start is the clock
    ''' time of the smallest StartTime. Example: stored Monday 08:00-17:00 and Friday 08:00-16:00,
    ''' new item Wednesday 09:00-15:00, not resized. The reference end is 16:00, so the item ends
    ''' Wednesday 16:00; the reference start is 08:00, so the item starts Wednesday 08:00.
    ''' </summary>
    Private Sub MakeTimeBlocksTheSame(ByVal item As TimePeriod, ByVal Resized As Boolean)
        '1) Ensure end times of each timeperiod is the same, item included
        '2) Get the new block's end time
        Dim itemEndTime As New TimeSpan(0, item.EndTime.Hours, item.EndTime.Minutes, item.EndTime.Seconds)
        Dim t As Integer = 0

        'Max accounts for placing a time period on Sunday that ends later than the Saturday's end. 
        Dim tpTimeSpan As TimeSpan = New TimeSpan(t, _timeZoneTimePeriods.Max(Function(x) x.Value.EndTime).Hours, _
                                                     _timeZoneTimePeriods.Max(Function(x) x.Value.EndTime).Minutes, _
                                                     _timeZoneTimePeriods.Max(Function(x) x.Value.EndTime).Seconds)

        ' Without Resized, an item that ends earlier in the day is stretched to the reference end.
        ' A later end, or any resize, is pushed onto every stored period, each on its own EndDay.
        ' EndTime is not the key, so those periods are changed in place.
        If itemEndTime < tpTimeSpan AndAlso Not Resized Then
            item.EndTime = New TimeSpan(CInt(item.EndDay), tpTimeSpan.Hours, tpTimeSpan.Minutes, tpTimeSpan.Seconds)
        ElseIf itemEndTime > tpTimeSpan OrElse Resized Then
            For Each k In _timeZoneTimePeriods
                k.Value.EndTime = New TimeSpan(CInt(k.Value.EndDay), itemEndTime.Hours, itemEndTime.Minutes, itemEndTime.Seconds)
            Next
        End If
        '3) Get the new block's start time
        Dim itemStartTime As TimeSpan = New TimeSpan(t, item.StartTime.Hours, item.StartTime.Minutes, item.StartTime.Seconds)

        Dim dayZeroTp As TimeSpan = New TimeSpan(0, _timeZoneTimePeriods.Min(Function(x) x.Value.StartTime).Hours, _
                                                     _timeZoneTimePeriods.Min(Function(x) x.Value.StartTime).Minutes, _
                                                     _timeZoneTimePeriods.Min(Function(x) x.Value.StartTime).Seconds)

        ' Without Resized, a later start is pulled back to the reference start. An earlier start,
        ' or any resize, moves every stored period's start instead.
        If itemStartTime > dayZeroTp AndAlso Not Resized Then
            item.StartTime = New TimeSpan(CInt(item.Day), dayZeroTp.Hours, dayZeroTp.Minutes, dayZeroTp.Seconds)
        ElseIf itemStartTime < dayZeroTp OrElse Resized Then
            ' StartTime is the key, so each moved period must be removed and re-added. The loop
            ' walks a copy because changing a SortedList during For Each over it throws.
            Dim copyDictionary As New SortedList(Of TimeSpan, TimePeriod)
            For Each kvp As KeyValuePair(Of TimeSpan, TimePeriod) In _timeZoneTimePeriods
                copyDictionary.Add(kvp.Key, kvp.Value)
            Next
            For Each kvp As KeyValuePair(Of TimeSpan, TimePeriod) In copyDictionary
                If _timeZoneTimePeriods.ContainsKey(kvp.Key) Then
                    _timeZoneTimePeriods.Remove(kvp.Key)
                End If
                kvp.Value.StartTime = New TimeSpan(CInt(kvp.Value.Day), itemStartTime.Hours, itemStartTime.Minutes, itemStartTime.Seconds)
                _timeZoneTimePeriods.Add(kvp.Value.StartTime, kvp.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the ScheduleList from the in-memory collections, the opposite direction from the
    ''' Initialize methods. The ScheduleList is cleared, then refilled with weekly periods, holiday
    ''' periods, default off times and holiday default off times, in that order. Afterwards five
    ''' PropertyChanged events are raised, plus SchedulesChanged with the counts before and after
    ''' unless the caller turns it off.
    ''' </summary>
    Private Sub RefreshSchedules(Optional ByVal raiseSchedulesCountEvent As Boolean = True)
        Dim schedCountBefore, schedCountAfter As Integer
        schedCountBefore = Schedules.Count
        ' The collections must exist before Schedules.Clear. If they were built lazily after the
        ' clear, they would load from the emptied ScheduleList and the in-memory edits would be
        ' lost.
        If _timePeriods Is Nothing Then InitializeTimePeriods()
        If _hTimePeriods Is Nothing OrElse _originalHTimePeriods Is Nothing Then InitializeHolidayTimePeriods()
        Schedules.Clear()
        For Each timePeriodToAdd As TimePeriod In _timeZoneTimePeriods.Values
            AddTimePeriodToSchedule(timePeriodToAdd, True)
        Next
        'Add holiday time periods...
        For Each holidayTP As SortedList(Of TimeSpan, TimePeriod) In _holidayTimePeriods
            For Each timePeriodToAdd As TimePeriod In holidayTP.Values
                AddHolidayTimePeriodToSchedule(timePeriodToAdd, True)
            Next
        Next
        For Each dotToAdd As TimePeriod In DefaultOffTimes
            AddDefaultOffTimePeriodToSchedule(dotToAdd, True)
        Next
        ' Holiday default off times are added with notifications on, so each one also raises a
        ' Schedules change.
        For Each holidayDot As TimePeriod In DefaultHolidayOffTimes
            AddDefaultOffHolidayTimePeriodToSchedule(holidayDot, False)
        Next

        schedCountAfter = Schedules.Count
        OnPropertyChanged(HolidayTimePeriodsEventArgs)
        OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
        OnPropertyChanged(DefaultOffTimePeriodsEventArgs)
        OnPropertyChanged(DefaultHolidayOffTimesEventArgs)
        OnPropertyChanged(SchedulesEventArgs)
        If raiseSchedulesCountEvent Then
            RaiseEvent SchedulesChanged(Me, New TScheduleCountChangeEventArgs(schedCountBefore, schedCountAfter))
        End If
    End Sub

#End Region

#Region "Default off times"

    ''' <summary>
    ''' Adds a default off time for the given day, stored as a period from 00:00 to ts. ts is
    ''' normalized first: its day part is replaced by dow and its seconds are dropped. For example,
    ''' Wednesday with 1.17:30:45 becomes an end of 3.17:30:00. The period is skipped when it is
    ''' zero or when an entry with the same EndTime already exists.
    ''' </summary>
    Public Sub AddDefaultOffTime(ByVal dow As DayOfWeek, ByVal ts As TimeSpan)
        If Me.Equals(AllDay) Or Me.Equals(NotApplicable) OrElse Me.Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If ts.Days <> dow Then
            ts = ts.Subtract(New TimeSpan(ts.Days, 0, 0, 0))
            ts = ts.Add(New TimeSpan(CInt(dow), 0, 0, 0))
        End If
        If ts.Hours >= 24 Then
            Dim HoursMinusOneDay As Integer = ts.Hours - 24
            ts = ts.Subtract(New TimeSpan(0, ts.Hours, 0, 0))
            ts = ts.Add(New TimeSpan(0, HoursMinusOneDay, 0, 0))
        End If
        If ts.Minutes > 59 Then
            Dim MinutesMinusOneHours As Integer = ts.Hours - 59
            ts = ts.Subtract(New TimeSpan(0, 0, ts.Minutes, 0))
            ts = ts.Add(New TimeSpan(0, 0, MinutesMinusOneHours, 0))
        End If
        ' Seconds are dropped so times differing only in seconds count as one off time in the
        ' duplicate check.
        If ts.Seconds <> 0 Then ts = ts.Subtract(New TimeSpan(0, 0, 0, ts.Seconds))
        ' The start TimeSpan has no day part while the end carries dow; only EndTime is used when
        ' matching and printing these entries.
        Dim newTimePeriod As New TimePeriod(dow, New TimeSpan(0, 0, 0), ts, dow)
        If TimePeriod.IsZero(newTimePeriod) Then Exit Sub
        ' Duplicates are matched on the full EndTime, day included, so the same clock time on two
        ' different days is allowed.
        For Each tp As TimePeriod In _defaultOffTimes
            If tp.EndTime = ts Then
                Exit Sub
            End If
        Next
        _defaultOffTimes.Add(newTimePeriod)
        RefreshSchedules()
        _wasModified = True
    End Sub

    ''' <summary>
    ''' holidayNumber is one-based here. The day part of ts becomes holidayNumber - 1, and that
    ''' index is also the period's Day; for example, holiday 2 with 0.06:00 becomes 1.06:00 on Day
    ''' Monday (1). An entry with the same EndTime is not added twice. Unlike the weekly version,
    ''' seconds are kept and no zero check is made.
    ''' </summary>
    Public Sub AddDefaultHolidayOffTime(ByVal holidayNumber As Integer, ByVal ts As TimeSpan)
        If Me.Equals(AllDay) Or Me.Equals(NotApplicable) OrElse Me.Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If ts.Days <> holidayNumber - 1 Then
            ts = ts.Subtract(New TimeSpan(ts.Days, 0, 0, 0, 0))
            ts = ts.Add(New TimeSpan(holidayNumber - 1, 0, 0, 0, 0))
        End If
        For Each tp As TimePeriod In _defaultHolidayOffTimes
            If tp.EndTime = ts Then
                Exit Sub
            End If
        Next
        _defaultHolidayOffTimes.Add(New TimePeriod(CType(holidayNumber - 1, DayOfWeek), New TimeSpan(0, 0, 0), ts, CType(holidayNumber - 1, DayOfWeek)))
        RefreshSchedules()
        _wasModified = True
    End Sub

    ''' <summary>
    ''' Normalizes ts to dow's day part the same way as AddDefaultOffTime, without dropping seconds,
    ''' so a ts carrying seconds matches nothing. The first entry with that EndTime is removed. The
    ''' ScheduleList is rebuilt and the flag set even when nothing matched.
    ''' </summary>
    Public Sub RemoveDefaultOffTime(ByVal dow As DayOfWeek, ByVal ts As TimeSpan)
        If Me.Equals(AllDay) Or Me.Equals(NotApplicable) OrElse Me.Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If ts.Days <> dow Then
            ts = ts.Subtract(New TimeSpan(ts.Days, 0, 0, 0, 0))
            ts = ts.Add(New TimeSpan(CInt(dow), 0, 0, 0, 0))
        End If
        For Each tp As TimePeriod In _defaultOffTimes
            If tp.EndTime = ts Then
                _defaultOffTimes.Remove(tp)
                ' Exit For is needed, since removing from an ObservableCollection while For Each
                ' walks it would throw on the next step.
                Exit For
            End If
        Next
        RefreshSchedules()
        _wasModified = True
    End Sub

    ''' <summary>
    ''' One-based holidayNumber, normalized to holidayNumber - 1 as in AddDefaultHolidayOffTime; the
    ''' first entry with that EndTime is removed, then the ScheduleList is rebuilt.
    ''' </summary>
    Public Sub RemoveDefaultHolidayOffTime(ByVal holidayNumber As Integer, ByVal ts As TimeSpan)
        If Me.Equals(AllDay) Or Me.Equals(NotApplicable) OrElse Me.Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If ts.Days <> holidayNumber - 1 Then
            ts = ts.Subtract(New TimeSpan(ts.Days, 0, 0, 0, 0))
            ts = ts.Add(New TimeSpan(holidayNumber - 1, 0, 0, 0, 0))
        End If
        For Each tp As TimePeriod In _defaultHolidayOffTimes
            If tp.EndTime = ts Then
                _defaultHolidayOffTimes.Remove(tp)
                Exit For
            End If
        Next
        RefreshSchedules()
        _wasModified = True
    End Sub

#End Region

#Region "Holiday Time Periods"

    ''' <summary>
    ''' holidayNumber is zero-based here, checked against HolidayTimePeriods.Count.
    ''' </summary>
    Public Sub AddHolidayTimePeriod(ByVal item As TimePeriod, ByVal holidayNumber As Integer)
        AddHolidayTimePeriod(item, holidayNumber, False)
    End Sub

    ''' <summary>
    ''' Adds a period to one holiday list. The item is first cut to fit a single holiday day and
    ''' rebased onto that holiday's day index. It is then merged with the overlapping entries in the
    ''' same list and stored under its start key with a reset handler.
    ''' </summary>
    Private Sub AddHolidayTimePeriod(ByVal item As TimePeriod, ByVal holidayNumber As Integer, ByVal surpressRefreshAndEvents As Boolean)
        If Me.Equals(AllDay) Or Me.Equals(NotApplicable) OrElse Me.Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        Dim firstOverlappingItemIndex As Integer
        ' HolidayTimePeriods builds copies only to read the count; numbers of MaxHolidays or more
        ' throw ArgumentException.
        If holidayNumber >= HolidayTimePeriods.Count Then
            Throw New ArgumentException("You have provided an invalid holiday number")
        End If
        _wasModified = True
        ' AndAlso binds tighter than OrElse. An item that begins on an earlier day than the
        ' holiday, or off day 0 for holiday 0, keeps only its part from 00:00 to its end on its
        ' end day.
        If holidayNumber = 0 AndAlso item.StartTime.Days <> 0 OrElse item.StartTime.Days < holidayNumber Then
            item = New TimePeriod(CType(item.EndTime.Days, DayOfWeek), New TimeSpan(0, 0, 0, 0, 0), item.EndTime, CType(item.EndTime.Days, DayOfWeek))
        ElseIf item.EndTime.Days > holidayNumber Then
            item = New TimePeriod(item.StartTime.Days, item.StartTime, New TimeSpan(0, 0, 0, 0, 0), CType(item.StartTime.Days + 1, DayOfWeek))
        ElseIf item.EndTime < item.StartTime Then
            item = New TimePeriod(item.StartTime.Days, item.StartTime, New TimeSpan(0, 0, 0, 0, 0), CType(item.StartTime.Days + 1, DayOfWeek))
        End If
        ' A period whose start and end days differ, such as one cut to end at midnight, keeps a
        ' one-day span. For example, holiday 1 with start 1.22:00 and end 0.00:00 becomes 1.22:00
        ' to 2.00:00. When none of the branches above created a new period, item is still the
        ' caller's object, so the caller sees these rebased times too.
        Dim daysBetweenStartAndEndDay As Integer = 0
        If item.StartTime.Days <> item.EndTime.Days Then
            daysBetweenStartAndEndDay += 1
        End If
        item.StartTime = item.StartTime.Subtract(New TimeSpan(item.StartTime.Days, 0, 0, 0))
        item.StartTime = item.StartTime.Add(New TimeSpan(holidayNumber, 0, 0, 0))
        item.EndTime = item.EndTime.Subtract(New TimeSpan(item.EndTime.Days, 0, 0, 0))
        item.EndTime = item.EndTime.Add(New TimeSpan(holidayNumber + daysBetweenStartAndEndDay, 0, 0, 0))

        ' Zero-based positions of the first and last overlapped entries in this holiday's sorted
        ' list, or -1 when there are none.
        firstOverlappingItemIndex = -1
        Dim lastOverlappingItemIndex As Integer = -1
        If _holidayTimePeriods(holidayNumber).Keys.Count > 0 Then
            firstOverlappingItemIndex = RetrieveFirstOverlappingKeyIndex(item, _holidayTimePeriods(holidayNumber))
            If firstOverlappingItemIndex >= 0 Then
                lastOverlappingItemIndex = RetrieveLastOverlappingKeyIndex(item, firstOverlappingItemIndex, _holidayTimePeriods(CInt(item.Day)))
            End If
        End If
        If firstOverlappingItemIndex >= 0 Then 'if item overlaps
            ' The item is merged with the last overlapped entry, then with the first one when it
            ' differs. For example, entries 08:00-10:00 and 12:00-14:00 and item 09:00-13:00 give
            ' 09:00-14:00 and then 08:00-14:00.
            Dim firstTimePeriod As TimePeriod = _holidayTimePeriods(holidayNumber).Values(firstOverlappingItemIndex)
            Dim secondTimePeriod As TimePeriod = _holidayTimePeriods(holidayNumber).Values(If(lastOverlappingItemIndex >= 0, lastOverlappingItemIndex, firstOverlappingItemIndex))
            Dim returnTimePeriod As TimePeriod = ResolveOverlap(secondTimePeriod, item)
            If firstTimePeriod.StartTime <> secondTimePeriod.StartTime Then
                returnTimePeriod = ResolveOverlap(firstTimePeriod, returnTimePeriod)
            End If
            'finally delete every overlapping initial timeSpan key
            Dim overlappingKeys As New List(Of TimeSpan)
            For i As Integer = firstOverlappingItemIndex To lastOverlappingItemIndex
                overlappingKeys.Add(_holidayTimePeriods(holidayNumber).Keys(i))
            Next
            For Each removeThis In overlappingKeys
                If _holidayTimePeriods(holidayNumber).ContainsKey(removeThis) Then
                    ' The ScheduleList entry goes too, with a Schedules notification, before the
                    ' key leaves the holiday list.
                    RemoveHolidayTimePeriodFromSchedule(_holidayTimePeriods(holidayNumber)(removeThis), False)
                    _holidayTimePeriods(holidayNumber).Remove(removeThis)
                End If
            Next
            item = returnTimePeriod
        Else
            ' With no overlap, this type allows one period per day in each holiday list.
            If Me.Type = ScheduleTypes.EPlexSchedule AndAlso _holidayTimePeriods(holidayNumber).Any(Function(x) x.Value.Day.Equals(item.Day)) Then
                Throw New ValidationException("?E-Plex schedules are only allowed 1 time period per day?")
            End If
        End If
        ' SortedList.Add throws on a duplicate key, so an entry already stored at this start is
        ' replaced first.
        If _holidayTimePeriods(holidayNumber).ContainsKey(item.StartTime) Then _holidayTimePeriods(holidayNumber).Remove(item.StartTime)
        _holidayTimePeriods(holidayNumber).Add(item.StartTime, item)
        ApplyEventHandlersToHolidayTimePeriod(item)
        If Not surpressRefreshAndEvents Then
            RefreshSchedules()
        End If
    End Sub

    ''' <summary>
    ''' Removes, then refreshes the ScheduleList and raises notifications.
    ''' </summary>
    Public Function RemoveHolidayTimePeriod(ByVal item As TimePeriod) As Boolean
        Return RemoveHolidayTimePeriod(item, False)
    End Function

    ''' <summary>
    ''' The holiday list is picked by the item's Day used as the holiday index, and the entry is
    ''' removed by StartTime. As with weekly periods, True needs both the list and the ScheduleList
    ''' removal to succeed. The count event is always raised.
    ''' </summary>
    Private Function RemoveHolidayTimePeriod(ByVal item As TimePeriod, ByVal surpressRefreshAndEvents As Boolean) As Boolean
        If Me.Equals(AllDay) Or Me.Equals(NotApplicable) OrElse Me.Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If item Is Nothing Then Exit Function
        _wasModified = True
        Dim schedCountBefore, schedCountAfter As Integer
        schedCountBefore = Schedules.Count
        Dim wasRemoved As Boolean = _holidayTimePeriods(CInt(item.Day)).Remove(item.StartTime)
        'Remove time period from schedule in case it wasn't removed
        wasRemoved = wasRemoved And RemoveHolidayTimePeriodFromSchedule(item, True)
        If Not surpressRefreshAndEvents Then RefreshSchedules(False)
        schedCountAfter = Schedules.Count
        If Not surpressRefreshAndEvents Then
            OnPropertyChanged(HolidayTimePeriodsEventArgs)
            OnPropertyChanged(SchedulesEventArgs)
        End If
        RaiseEvent SchedulesChanged(Me, New TScheduleCountChangeEventArgs(schedCountBefore, schedCountAfter))
        Return wasRemoved
    End Function

#End Region

    ''' <summary>
    ''' Only modified or new schedules are prepared. The ScheduleList is rebuilt only if it was ever
    ''' created, so an untouched schedule is not loaded just to be saved. The row is then passed to
    ''' the base PreSave and to DAL.TimeZone.Add.
    ''' </summary>
    Friend Overrides Sub PreSave()
        If _wasModified OrElse IsNew Then
            If _schedules IsNot Nothing Then RefreshSchedules()
            MyBase.PreSave()
            DAL.TimeZone.Add(_row)
        End If
    End Sub

    ''' <summary>
    ''' Prepares the schedule and collects its row into the caller's batch list, adding each row
    ''' once.
    ''' </summary>
    Friend Overloads Sub PreSave(ByVal rows As List(Of DataRow))
        If _wasModified OrElse IsNew Then
            PreSave()
            If Not rows.Contains(_row) Then rows.Add(_row)
        End If
    End Sub

    ''' <summary>
    ''' Saves the ScheduleList only when this schedule was modified and its schedules were loaded.
    ''' </summary>
    Friend Sub SaveSchedules(ByVal transaction As DbTransaction)
        If _wasModified AndAlso _schedules IsNot Nothing Then Schedules.Save(transaction)
    End Sub

    ''' <summary>
    ''' The thread principal must be a ValvivioPrincipal in the Delete-TimeZones role. OrElse
    ''' short-circuits, so the TryCast runs only after the type check passed. The special schedules
    ''' cannot be deleted.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        ' Requires the Delete-TimeZones role on the current principal, which must be a
        ' ValvivioPrincipal.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones") Then Throw New Security.SecurityException
        If Object.Equals(_row("ID"), DAL.TimeZone.AllDayTimeZoneID) OrElse Object.Equals(_row("ID"), DAL.TimeZone.NATimeZoneID) OrElse Object.Equals(_row("ID"), DAL.TimeZone.AlwaysTimeZoneID) Then
            Throw New InvalidOperationException("You are not permitted to delete the NA or 24hr schedules")
        End If
        ' Pending edits are undone first, so the ScheduleList deletion, the audit record and the
        ' DAL delete all work from the stored state.
        RejectChanges()
        If _schedules IsNot Nothing Then
            _schedules.Delete()
        End If
        _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.TimeZoneDeleted, New List(Of Object)(New Object() {Me}), Nothing, Nothing, "", "")
        DAL.TimeZone.Delete(_row)
        ' Marks the object modified so the next Save sends the deletion and its audit record.
        _wasModified = True
    End Sub

    ''' <summary>
    ''' Saves only when modified or new. It checks the role for the operation, rejects a pending
    ''' audit record from an earlier attempt, and fails if the row was deleted elsewhere. It then
    ''' writes a new audit record, and a pending deletion record, before saving the row and the
    ''' schedules in the caller's transaction.
    ''' </summary>
    Friend Shadows Sub Save(transaction As DbTransaction)
        If (WasModified OrElse IsNew) Then
            If _row.RowState = DataRowState.Deleted AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Delete-TimeZones") Then Throw New Security.SecurityException
            ' AndAlso binds tighter than OrElse: existing schedules need Edit-TimeZones and new
            ' ones need Add-TimeZones. Deleted rows were checked against Delete-TimeZones on the
            ' line above.
            If _row.RowState <> DataRowState.Deleted AndAlso (Not IsNew AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-TimeZones") OrElse IsNew AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Add-TimeZones")) Then Throw New Security.SecurityException
            ' Edits to the period collections do not touch the row's columns. SetModified marks
            ' the row so the DAL still sees a change; it is only valid on Unchanged rows, hence
            ' the state check.
            If WasModified And _row.RowState = DataRowState.Unchanged Then _row.SetModified()
            ' An audit record from an earlier Save whose changes were never accepted is rolled
            ' back and dropped, so only the record built below is written.
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.RejectChanges()
                _savedSystemTransaction = Nothing
            End If

            If DAL.TimeZone.TimeZoneHasBeenDeleted(ID) Then Throw New ItemAlreadyDeleted(Utils.GetDataValidationResource("TimeZoneWasDeleted"))
            ' For this type, a modified schedule that is referenced elsewhere has its pending
            ' edits undone before saving.
            If Type = ScheduleTypes.EPlexSchedule AndAlso WasModified AndAlso IsReferenced() Then
                RejectChanges()
            End If
            ' Built before the record so it shows the differences between the original snapshots
            ' and the current collections.
            Dim details As String = GetChangeDetails()
            Dim aryDays As Array = [Enum].GetValues(GetType(DayOfWeek))
            ' Existing rows get an edited record and new rows an added record. Deleted rows get
            ' neither here, since Delete already built their record.
            If Not IsNew AndAlso _row.RowState <> DataRowState.Deleted Then
                _savedSystemTransaction = New SystemTransaction(SystemTransactionType.TimeZoneEdited, details, New List(Of Object)(New Object() {Me}), Nothing, "", Nothing)
            ElseIf _row.RowState <> DataRowState.Deleted Then
                _savedSystemTransaction = New SystemTransaction(SystemTransactionType.TimeZoneAdded, details, New List(Of Object)(New Object() {Me}), Nothing, "", Nothing)
            End If
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.Save(transaction)
            End If
            If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.Save(transaction)
            If _row.RowState <> DataRowState.Deleted Then
                ' New schedules are registered in the application's list once, then PreSave
                ' rebuilds the ScheduleList and passes the row to the DAL before the save.
                If IsNew AndAlso Not ApplicationSettings.TimeZones.Contains(Me) Then ApplicationSettings.TimeZones.Add(Me)
                PreSave()
            End If
            DAL.TimeZone.Save(_row, transaction)
            If _schedules IsNot Nothing Then
                _schedules.Save(transaction)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for every bindable property, so views reload all their values after a
    ''' refresh or rollback.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(GlobalMessageEventArgs)
        OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
        OnPropertyChanged(SchedulesEventArgs)
        OnPropertyChanged(HolidayTimePeriodsEventArgs)
        OnPropertyChanged(ReferencesEventArgs)
        OnPropertyChanged(DefaultOffTimePeriodsEventArgs)
        OnPropertyChanged(DefaultHolidayOffTimesEventArgs)
    End Sub

    ''' <summary>
    ''' Commits the in-memory state after a successful save. The row is accepted only if it has
    ''' pending changes, and the schedules, history and audit records are accepted. The original
    ''' snapshots are then rebuilt from the ScheduleList, so the next audit text compares against
    ''' what was just saved.
    ''' </summary>
    Friend Sub AcceptChanges()
        If Not (_row.RowState = DataRowState.Unchanged Or _row.RowState = DataRowState.Detached) Then
            _row.AcceptChanges()
        End If

        Schedules.AcceptChanges()
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _originalTimePeriods.Clear()
        _originalHTimePeriods.Clear()
        _originalDefaultHolidayOffTimes.Clear()
        _originalDefaultOffTimes.Clear()
        ' MaxHolidays empty lists are recreated so the holiday index taken from each period's Day
        ' is valid below.
        For i As Integer = 0 To MaxHolidays - 1
            _originalHTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
        Next

        For Each s In Schedules
            If Not s.IsDefaultOffSchedule Then
                For Each tp In s.GetTimeZoneTimePeriods()
                    If Not TimePeriod.IsZero(tp) AndAlso Not _originalTimePeriods.ContainsKey(tp.StartTime) Then
                        ' Deep copies with milliseconds dropped, so later changes to the live
                        ' TimePeriod objects do not alter the snapshot. Zero periods are skipped,
                        ' and the first period seen for a start key wins.
                        _originalTimePeriods.Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                                   New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                                   tp.EndDay))
                    End If
                Next
                For Each tp In s.GetTimeZoneHolidayTimePeriods
                    If Not TimePeriod.IsZero(tp) AndAlso Not _originalHTimePeriods(CInt(tp.Day)).ContainsKey(tp.StartTime) Then
                        _originalHTimePeriods(CInt(tp.Day)).Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                                     New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                                     tp.EndDay))
                    End If
                Next
            Else
                For Each tp In s.GetDefaultOffTimePeriods
                    If Not TimePeriod.IsZero(tp) Then
                        _originalDefaultOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                           New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                           tp.EndDay))
                    End If
                Next
                For Each tp In s.GetDefaultOffHolidayTimePeriods
                    If Not TimePeriod.IsZero(tp) Then
                        _originalDefaultHolidayOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                                   New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                                   tp.EndDay))
                    End If
                Next
            End If
        Next
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Rolls back all the changes to the original date. THIS IS NOT an actual rollback of the database
    ''' </summary>
    Public Overrides Sub RejectChanges()
        ' Rolls back in memory: the ScheduleList, then the row, the history and both pending audit
        ' records. Finally the period collections are reloaded from the restored ScheduleList.
        Dim refreshTimePeriods As Boolean = True
        _wasModified = False
        Schedules.RejectChanges()
        ' An Unchanged row needs no rollback. For an Added row, the base rollback detaches it. A
        ' row already Detached was never stored. In both of those last cases TimeZoneRejected is
        ' raised and the reload below is skipped.
        If _row.RowState <> DataRowState.Unchanged Then
            If _row.RowState <> DataRowState.Detached Then
                MyBase.RejectChanges()
                If _row.RowState = DataRowState.Detached Then 'If it was added and then rejected
                    RaiseEvent TimeZoneRejected(Me)
                    refreshTimePeriods = False
                End If
            Else
                RaiseEvent TimeZoneRejected(Me)
                refreshTimePeriods = False
            End If
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        ' Reloads the weekly, default off and holiday collections from the rolled-back
        ' ScheduleList and tells views that every property changed.
        If refreshTimePeriods Then
            InitializeTimePeriods()
            InitializeHolidayTimePeriods()
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Raises every PropertyChanged only when OriginalRowVersion is greater than maxRowVersion.
    ''' IsRefreshing is set around the notifications.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then
            IsRefreshing = True
            RaisePropertyChangedEvents()
            IsRefreshing = False
        End If
    End Sub

    ''' <summary>
    ''' Reloads the row through the DAL, keeping local edits if keepChanges is set. The row version
    ''' is captured first so CheckForChanges can tell whether the reload moved it forward. The
    ''' schedules and reference texts are then refreshed. The modified flag is restored when changes
    ''' are kept and cleared otherwise.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        IsRefreshing = True
        Dim previousWasModified As Boolean = _wasModified
        Dim maxRowVersion As Long = OriginalRowVersion
        DAL.TimeZone.RefreshTimeZone(ID, keepChanges, _wasModified)
        CheckForChanges(maxRowVersion)
        Schedules.Refresh(keepChanges)

        If _references IsNot Nothing Then
            _references.Clear()
            Dim comments As ObservableCollection(Of String) = DAL.TimeZone.GetReferences(ID)
            For Each comment As String In comments
                _references.Add(comment)
            Next
            OnPropertyChanged(ReferencesEventArgs)
        End If
        If keepChanges Then
            _wasModified = previousWasModified
        Else
            _wasModified = False
        End If
        IsRefreshing = False
    End Sub

    ''' <summary>
    ''' Returns the number of time periods overlapping with what the user passed.
    ''' </summary>
    ''' <param name="item">The time period the user wants to check for overlaps.</param>
    ''' <param name="holidayNumber">(Optional) The holiday number where the time period is going to be checked in case we want to knwo if the user is trying to add an overlapping item to the current holiday tp's scheduled.</param>
    Public Function CheckTimePeriodOverlap(ByVal item As TimePeriod, Optional ByVal holidayNumber As Integer = -1) As Integer
        ' Counts the stored periods that overlap the item, in the weekly list or in the given
        ' zero-based holiday list. The count comes from the positions of the first and last
        ' overlapped keys. For keys at positions 0 to 2 it is 3. When first is after last because
        ' the span wraps past Saturday, it is the count from first to the end plus 0 to last; with
        ' 3 keys, first 2 and last 0 give 2. Equal non-negative positions give 1.
        Dim totalOverlaps As Integer = 0
        Dim listContainsEpElement As Boolean = False
        Dim firstOverlappingPosition As Integer = -1
        Dim lastOverlappingPosition As Integer = -1
        Dim sList As SortedList(Of TimeSpan, TimePeriod)
        Dim itemCrossesOverSaturday As Boolean = False
        If holidayNumber < 0 Then
            sList = _timeZoneTimePeriods
        Else
            sList = _holidayTimePeriods(holidayNumber)
        End If

        If sList.Keys.Count > 0 Then
            firstOverlappingPosition = RetrieveFirstOverlappingKeyIndex(item, sList)

            ' A wrapping item that matched nothing but whose end reaches the first key is still
            ' checked for a last overlapping position.
            If firstOverlappingPosition < 0 AndAlso item.CrossesOverSaturday AndAlso item.EndTime >= sList.Keys(0) Then itemCrossesOverSaturday = True

            If firstOverlappingPosition >= 0 Or itemCrossesOverSaturday Then
                lastOverlappingPosition = RetrieveLastOverlappingKeyIndex(item, firstOverlappingPosition, sList)
            End If
            'This is only necessary when the functions RetrieveFirstOverlappingKeyIndex and RetrieveLastOverlappingKeyIndex discriminate 1 case and one other discriminates the same case
            If holidayNumber = -1 Then
                ' Calls the last-element check with resolving off, so it only reads; the Count
                ' check above keeps its last-element lookup in range.
                listContainsEpElement = CheckIfItemOverlapsLastElement(item, False)
            End If
            Dim initialOverlapListSize As Integer = 0
            If firstOverlappingPosition <> lastOverlappingPosition Then
                If firstOverlappingPosition >= 0 And lastOverlappingPosition >= 0 Then ' A replacement of records.
                    If firstOverlappingPosition < lastOverlappingPosition Then
                        For i = firstOverlappingPosition To lastOverlappingPosition
                            initialOverlapListSize += 1
                        Next
                    Else
                        For i = firstOverlappingPosition To sList.Count - 1
                            initialOverlapListSize += 1
                        Next
                        For j = 0 To lastOverlappingPosition 'If it crosses to Saturdays and Sundays
                            initialOverlapListSize += 1
                        Next
                    End If
                ElseIf lastOverlappingPosition >= 0 Then ' This happens only when Sunday is involved.
                    For j = 0 To lastOverlappingPosition 'If it crosses to Saturdays and Sundays
                        initialOverlapListSize += 1
                    Next
                ElseIf firstOverlappingPosition >= 0 Then
                    For k = 0 To firstOverlappingPosition 'If it crosses to Saturdays and Sundays
                        initialOverlapListSize += 1
                    Next
                End If
                totalOverlaps = initialOverlapListSize
            ElseIf firstOverlappingPosition = lastOverlappingPosition AndAlso firstOverlappingPosition >= 0 Then
                totalOverlaps = 1
            End If
        End If
        Return totalOverlaps
    End Function

    Public Function ShouldBeOnInRegularHours() As Boolean
        ' Probes the current local moment as a zero-length period, with the weekday as the day
        ' part; for example, Wednesday 14:30 gives 3.14:30. Any overlap means the moment falls
        ' inside a weekly period.
        Dim current As DateTime = Now
        Dim probeTime As TimeSpan = current.TimeOfDay.Add(New TimeSpan(CInt(current.DayOfWeek), 0, 0, 0))
        Dim itemToCheck As New TimePeriod(current.DayOfWeek, probeTime, probeTime, current.DayOfWeek)
        Return CheckTimePeriodOverlap(itemToCheck) > 0
    End Function

    ''' <summary>
    ''' holidayType is one-based, from 1 to MaxHolidays. The probe uses the current time of day on
    ''' day holidayType - 1 and checks that holiday's list. Out-of-range numbers return False.
    ''' </summary>
    Public Function ShouldBeOnInHolidayHours(ByVal holidayType As Integer) As Boolean
        Dim returnBoolean As Boolean = False
        If holidayType >= 1 And holidayType <= MaxHolidays Then
            Dim itemToCheck As TimePeriod
            Dim probeTime As TimeSpan = Now.TimeOfDay.Add(New TimeSpan(holidayType - 1, 0, 0, 0))
            itemToCheck = New TimePeriod(CType(holidayType - 1, DayOfWeek), probeTime, probeTime, CType(holidayType - 1, DayOfWeek))
            returnBoolean = CheckTimePeriodOverlap(itemToCheck, holidayType - 1) > 0
        End If
        Return returnBoolean
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' A new schedule has not been stored, so it cannot have been deleted; for others the DAL is
    ''' asked.
    ''' </summary>
    Public Function WasDeleted() As Boolean
        Dim deleted As Boolean = False
        If Not IsNew Then
            deleted = DAL.TimeZone.TimeZoneHasBeenDeleted(ID)
        End If
        Return deleted
    End Function

    ''' <summary>
    ''' Replaces the schedules with copies owned by this object. It creates the ScheduleList and its
    ''' refresh hook if needed, copies each source schedule into a new Schedule through CopyFrom,
    ''' and then reloads every period collection from the copies. The modified flag is not changed.
    ''' </summary>
    Friend Sub SetSchedules(ByVal slist As ScheduleList)
        If _schedules Is Nothing Then
            _schedules = New ScheduleList(Me)
            AddHandler _schedules.SchedulesChangedDuringRefresh, AddressOf ReInitializeTimePeriods
        Else
            _schedules.Clear()
        End If
        Dim copySchedule As Schedule
        For Each copyThis In slist
            copySchedule = New Schedule(Me)
            copySchedule.CopyFrom(copyThis)
            _schedules.Add(copySchedule)
        Next
        InitializeTimePeriods()
        InitializeHolidayTimePeriods()
    End Sub

    ''' <summary>
    ''' Merges two overlapping periods into one that covers both. A period counts as multi-day when
    ''' its Day and EndDay differ or it crosses Saturday. With no multi-day period the result is the
    ''' earliest start to the latest end; for example, Monday 08:00-12:00 and Monday 10:00-15:00
    ''' give Monday 08:00-15:00. With one or two multi-day periods, the branches below decide which
    ''' ends to keep.
    ''' </summary>
    Private Function ResolveOverlap(ByVal tpA As TimePeriod, ByVal tpB As TimePeriod) As TimePeriod
        Dim firstTimePeriod As TimePeriod
        Dim secondTimePeriod As TimePeriod
        firstTimePeriod = Nothing
        secondTimePeriod = Nothing
        Dim lowestStartTime As TimeSpan
        Dim highestEndTime As TimeSpan
        If tpA.Day <> tpA.EndDay OrElse tpA.CrossesOverSaturday Then
            firstTimePeriod = tpA
            If tpB.Day <> tpB.EndDay OrElse tpB.CrossesOverSaturday Then
                secondTimePeriod = tpB
            End If
        ElseIf tpB.Day <> tpB.EndDay OrElse tpB.CrossesOverSaturday Then
            firstTimePeriod = tpB
        End If
        If firstTimePeriod Is Nothing Then
            ' If either argument is Nothing, both bounds stay TimeSpan.Zero and the result is
            ' Sunday 00:00 to 00:00.
            If tpA IsNot Nothing AndAlso tpB IsNot Nothing Then
                lowestStartTime = If(tpA.StartTime < tpB.StartTime, tpA.StartTime, tpB.StartTime)
                highestEndTime = If(tpA.EndTime > tpB.EndTime, tpA.EndTime, tpB.EndTime)
            End If
        Else
            If secondTimePeriod Is Nothing Then
                ' Exactly one period is multi-day here, and this picks the other, single-day one.
                Dim lastElementWithoutCrossingSaturday As TimePeriod = Nothing
                If tpA.Day = tpA.EndDay AndAlso Not tpA.CrossesOverSaturday Then
                    lastElementWithoutCrossingSaturday = tpA
                ElseIf tpB.Day = tpB.EndDay AndAlso Not tpB.CrossesOverSaturday Then
                    lastElementWithoutCrossingSaturday = tpB
                End If
                ' For a period spanning two days, a single-day period on its start day can only
                ' move the start earlier, and one on its end day can only move the end later. For
                ' example, Monday 22:00 to Tuesday 02:00 merged with Tuesday 01:00-03:00 gives
                ' Monday 22:00 to Tuesday 03:00. On any other day the multi-day period is kept
                ' unchanged.
                If firstTimePeriod.Day <> firstTimePeriod.EndDay Then
                    If lastElementWithoutCrossingSaturday.Day = firstTimePeriod.Day Then
                        lowestStartTime = If(lastElementWithoutCrossingSaturday.StartTime < firstTimePeriod.StartTime, lastElementWithoutCrossingSaturday.StartTime, firstTimePeriod.StartTime)
                        highestEndTime = firstTimePeriod.EndTime
                    ElseIf lastElementWithoutCrossingSaturday.Day = firstTimePeriod.EndDay Then
                        highestEndTime = If(lastElementWithoutCrossingSaturday.EndTime > firstTimePeriod.EndTime, lastElementWithoutCrossingSaturday.EndTime, firstTimePeriod.EndTime)
                        lowestStartTime = firstTimePeriod.StartTime
                    Else
                        lowestStartTime = firstTimePeriod.StartTime
                        highestEndTime = firstTimePeriod.EndTime
                    End If
                Else
                    ' The multi-day period starts and ends on the same day here but crosses
                    ' Saturday. The single-day period extends the end if it starts before that
                    ' end, and moves the start earlier if it ends after the start.
                    highestEndTime = firstTimePeriod.EndTime
                    If lastElementWithoutCrossingSaturday.StartTime <= firstTimePeriod.EndTime Then
                        highestEndTime = If(lastElementWithoutCrossingSaturday.EndTime > firstTimePeriod.EndTime, lastElementWithoutCrossingSaturday.EndTime, firstTimePeriod.EndTime)
                        lowestStartTime = firstTimePeriod.StartTime
                    End If
                    If lastElementWithoutCrossingSaturday.EndTime >= firstTimePeriod.StartTime Then
                        lowestStartTime = If(lastElementWithoutCrossingSaturday.StartTime < firstTimePeriod.StartTime, lastElementWithoutCrossingSaturday.StartTime, firstTimePeriod.StartTime)
                    End If
                End If
                ' A start that landed exactly on midnight of its day is replaced by the start of
                ' whichever period does not begin at its own day's midnight, checking the
                ' single-day period first.
                If lowestStartTime = New TimeSpan(lowestStartTime.Days, 0, 0, 0) AndAlso
                lastElementWithoutCrossingSaturday.StartTime <> New TimeSpan(CInt(lastElementWithoutCrossingSaturday.Day), 0, 0, 0) Then
                    lowestStartTime = lastElementWithoutCrossingSaturday.StartTime
                ElseIf lowestStartTime = New TimeSpan(lowestStartTime.Days, 0, 0, 0) AndAlso firstTimePeriod.StartTime <> New TimeSpan(CInt(firstTimePeriod.Day), 0, 0, 0) Then
                    lowestStartTime = firstTimePeriod.StartTime
                End If
                If highestEndTime = New TimeSpan(highestEndTime.Days, 0, 0, 0) Then '23:59:59 test. To solve the glitch that occurs when not resolving the elements to the current day only.
                    If lastElementWithoutCrossingSaturday.EndTime <> New TimeSpan(CInt(lastElementWithoutCrossingSaturday.EndDay), 0, 0, 0) Then
                        highestEndTime = lastElementWithoutCrossingSaturday.EndTime
                    ElseIf firstTimePeriod.EndTime <> New TimeSpan(CInt(firstTimePeriod.EndDay), 0, 0, 0) Then
                        highestEndTime = firstTimePeriod.EndTime
                    End If 'Just in case the item covers the whole day.
                End If
            Else
                'first item is "provably" Sunday
                If firstTimePeriod.Day < firstTimePeriod.EndDay Then
                    If secondTimePeriod.Day < secondTimePeriod.EndDay Then 'Item is "provably" Saturday
                        lowestStartTime = If(secondTimePeriod.StartTime < firstTimePeriod.StartTime, secondTimePeriod.StartTime, firstTimePeriod.StartTime)
                        highestEndTime = If(secondTimePeriod.EndTime > firstTimePeriod.EndTime, secondTimePeriod.EndTime, firstTimePeriod.EndTime)
                    ElseIf firstTimePeriod.EndTime >= secondTimePeriod.StartTime And firstTimePeriod.StartTime > secondTimePeriod.EndTime Then
                        lowestStartTime = If(firstTimePeriod.StartTime < secondTimePeriod.StartTime, firstTimePeriod.StartTime, secondTimePeriod.StartTime)
                        highestEndTime = secondTimePeriod.EndTime
                    Else
                        lowestStartTime = secondTimePeriod.StartTime
                        highestEndTime = If(firstTimePeriod.EndTime > secondTimePeriod.EndTime, firstTimePeriod.EndTime, secondTimePeriod.EndTime)
                    End If
                ElseIf secondTimePeriod.Day < secondTimePeriod.EndDay Then
                    If secondTimePeriod.EndTime >= firstTimePeriod.StartTime Then
                        lowestStartTime = If(firstTimePeriod.StartTime < secondTimePeriod.StartTime, firstTimePeriod.StartTime, secondTimePeriod.StartTime)
                        highestEndTime = firstTimePeriod.EndTime
                    Else
                        lowestStartTime = firstTimePeriod.StartTime
                        highestEndTime = If(firstTimePeriod.EndTime > secondTimePeriod.EndTime, firstTimePeriod.EndTime, secondTimePeriod.EndTime)
                    End If
                Else
                    'The user tries to add a TimePeriod of one day to an already existing one that crosses Saturday
                    lowestStartTime = If(secondTimePeriod.StartTime < firstTimePeriod.StartTime, secondTimePeriod.StartTime, firstTimePeriod.StartTime)
                    highestEndTime = If(secondTimePeriod.EndTime > firstTimePeriod.EndTime, secondTimePeriod.EndTime, firstTimePeriod.EndTime)
                End If
                ' Midnight guard for two multi-day periods. The second period's start replaces a
                ' midnight start only when that start is on a later day than the result's end;
                ' otherwise the first period's start is used if it is not at its day's midnight.
                If lowestStartTime = New TimeSpan(lowestStartTime.Days, 0, 0, 0) Then
                    If secondTimePeriod.StartTime <> New TimeSpan(CInt(secondTimePeriod.Day), 0, 0, 0) AndAlso secondTimePeriod.StartTime.Days > highestEndTime.Days Then
                        lowestStartTime = secondTimePeriod.StartTime
                    ElseIf firstTimePeriod.StartTime <> New TimeSpan(CInt(firstTimePeriod.Day), 0, 0, 0) Then
                        lowestStartTime = firstTimePeriod.StartTime
                    End If
                End If
                ' Same guard for the end: a result ending exactly at midnight takes the end of the
                ' second period, or else the first, when that end is not itself at its day's
                ' midnight.
                If highestEndTime = New TimeSpan(highestEndTime.Days, 0, 0, 0) Then
                    If secondTimePeriod.EndTime <> New TimeSpan(CInt(secondTimePeriod.EndDay), 0, 0, 0) Then
                        highestEndTime = secondTimePeriod.EndTime
                    ElseIf firstTimePeriod.EndTime <> New TimeSpan(CInt(firstTimePeriod.EndDay), 0, 0, 0) Then '23:59:59 test.
                        highestEndTime = firstTimePeriod.EndTime
                    End If
                End If
            End If
        End If
        ' Day and EndDay come from the Days part of the bounds; for example, 1.22:00 to 2.03:00
        ' gives Monday to Tuesday.
        Return New TimePeriod(CType(lowestStartTime.Days, DayOfWeek), lowestStartTime, highestEndTime, CType(highestEndTime.Days, DayOfWeek))
    End Function

    ''' <summary>
    ''' Returns the list position of the smallest overlapped key, or -1 when nothing overlaps.
    ''' </summary>
    Private Function RetrieveFirstOverlappingKeyIndex(ByVal item As TimePeriod, ByVal list As SortedList(Of TimeSpan, TimePeriod)) As Integer
        Dim index As Integer = -1
        Dim overlappingList As List(Of TimeSpan) = RetrieveOverlappingItems(item, list)
        overlappingList.Sort()
        If overlappingList.Count > 0 Then
            index = list.IndexOfKey(overlappingList(0))
        Else
            Return -1
        End If
        Return index
    End Function

    ''' <summary>
    ''' Returns the list position of the last overlapped key, or -1 when nothing overlaps. The
    ''' overlap query walks the sorted Values, so its last entry has the highest key.
    ''' </summary>
    Private Function RetrieveLastOverlappingKeyIndex(ByVal item As TimePeriod, ByVal firstOverlappingItemIndex As Integer, ByVal list As SortedList(Of TimeSpan, TimePeriod)) As Integer
        Dim index As Integer = -1
        Dim overlappingList As List(Of TimeSpan) = RetrieveOverlappingItems(item, list)
        If overlappingList.Count > 0 Then
            index = list.IndexOfKey(overlappingList(overlappingList.Count - 1))
        Else
            Return -1
        End If
        Return index
    End Function

    ''' <summary>
    ''' Start keys of every period in list that overlaps item, in the list's key order. AndAlso
    ''' binds tighter than OrElse, so the query is four cases, chosen by whether item and the stored
    ''' period cross Saturday. With neither crossing, bounds are inclusive: Monday 10:00-11:00
    ''' overlaps Monday 08:00-10:00. When only one side crosses, touching either end, in either
    ''' order, counts as overlap. When both cross, they always overlap.
    ''' </summary>
    Private Function RetrieveOverlappingItems(ByVal item As TimePeriod, ByVal list As SortedList(Of TimeSpan, TimePeriod)) As List(Of TimeSpan)
        Dim index As Integer = -1
        'loop the sorted list searching for items that overlap
        Dim projectionList As IEnumerable(Of TimeSpan) = From currentItem In list.Values Where Not item.CrossesOverSaturday AndAlso Not currentItem.CrossesOverSaturday AndAlso _
                                                          Not item.StartTime > currentItem.EndTime AndAlso Not (item.StartTime < currentItem.StartTime AndAlso item.EndTime < currentItem.StartTime) _
                                                          OrElse Not item.CrossesOverSaturday AndAlso currentItem.CrossesOverSaturday AndAlso item.Day = currentItem.Day AndAlso (item.StartTime <= currentItem.StartTime And item.EndTime >= currentItem.StartTime) _
                                                          OrElse Not item.CrossesOverSaturday AndAlso currentItem.CrossesOverSaturday AndAlso (currentItem.StartTime <= item.EndTime _
                                                          OrElse currentItem.EndTime >= item.StartTime _
                                                          OrElse item.EndTime > currentItem.StartTime) _
                                                          OrElse item.CrossesOverSaturday AndAlso Not currentItem.CrossesOverSaturday AndAlso (item.StartTime <= currentItem.EndTime _
                                                          OrElse item.EndTime >= currentItem.StartTime _
                                                          OrElse currentItem.EndTime > item.StartTime) _
                                                          OrElse item.CrossesOverSaturday AndAlso currentItem.CrossesOverSaturday Select currentItem.StartTime

        If projectionList Is Nothing Then
            Return New List(Of TimeSpan)
        Else
            Return projectionList.ToList
        End If
    End Function

    ''' <summary>
    ''' Thin wrappers over the ScheduleList; the flag lets batch callers skip the Schedules
    ''' notification.
    ''' </summary>
    Private Sub AddTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod, ByVal surpressEventRaising As Boolean)
        Schedules.AddTimePeriodToSchedule(timePeriodToAdd)
        If Not surpressEventRaising Then OnPropertyChanged(SchedulesEventArgs)
    End Sub

    Private Function RemoveTimePeriodFromSchedule(ByVal oldTimePeriod As TimePeriod) As Boolean
        Return RemoveTimePeriodFromSchedule(oldTimePeriod, False)
    End Function

    ''' <summary>
    ''' When the ScheduleList cannot remove the period, a full RefreshSchedules rebuilds it from the
    ''' in-memory lists, unless the caller suppressed refreshing.
    ''' </summary>
    Private Function RemoveTimePeriodFromSchedule(ByVal oldTimePeriod As TimePeriod, ByVal surpressRefresh As Boolean) As Boolean
        Dim successfulOperation As Boolean = Schedules.RemoveTimePeriodFromSchedule(oldTimePeriod)
        If Not successfulOperation AndAlso Not surpressRefresh Then RefreshSchedules()
        Return successfulOperation
    End Function

    Private Sub AddHolidayTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod, ByVal surpressEventRaising As Boolean)
        Schedules.AddHolidayTimePeriodToSchedule(timePeriodToAdd)
        If Not surpressEventRaising Then OnPropertyChanged(SchedulesEventArgs)
    End Sub

    Private Sub AddDefaultOffTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod, ByVal surpressEventRaising As Boolean)
        Schedules.AddDefaultOffTimePeriodToSchedule(timePeriodToAdd)
        If Not surpressEventRaising Then OnPropertyChanged(SchedulesEventArgs)
    End Sub

    Private Sub AddDefaultOffHolidayTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod, ByVal surpressEventRaising As Boolean)
        Schedules.AddHolidayDefaultOffTimePeriodToSchedule(CInt(timePeriodToAdd.Day), timePeriodToAdd)
        If Not surpressEventRaising Then OnPropertyChanged(SchedulesEventArgs)
    End Sub

    ''' <summary>
    ''' Removes a holiday period from the ScheduleList and optionally raises a Schedules change; no
    ''' fallback refresh is done on failure.
    ''' </summary>
    Private Function RemoveHolidayTimePeriodFromSchedule(ByVal oldTimePeriod As TimePeriod, ByVal surpressEventRaising As Boolean) As Boolean
        Dim successfulOperation As Boolean = Schedules.RemoveHolidayTimePeriodFromSchedule(oldTimePeriod)
        If Not surpressEventRaising Then OnPropertyChanged(SchedulesEventArgs)
        Return successfulOperation
    End Function

    ''' <summary>
    ''' When a period's start moves, a period at the old start is built so RemoveTimePeriod, which
    ''' matches by StartTime, drops the old key. The moved period is then added again so it is
    ''' re-merged.
    ''' </summary>
    Private Sub TimePeriodStartTimePropertyChanged(ByVal sender As Object, ByVal e As TTimePeriodChangedEventArgs)
        Dim currentTp As TimePeriod = CType(sender, TimePeriod)
        If currentTp.StartTime <> e.OldValue And _timeZoneTimePeriods.ContainsKey(e.OldValue) Then
            'Data Validation should ensure that the TP being tested has the same day as the dictionary key that it's coming from.
            Dim currentItem As TimePeriod = New TimePeriod(CType(e.OldValue.Days, DayOfWeek), e.OldValue, currentTp.EndTime, currentTp.EndDay)
            RemoveTimePeriod(currentItem)
            AddTimePeriod(currentTp)
        End If
    End Sub
    ''' <summary>
    ''' Routes an end change through the reset path. The new value keeps the day fields but uses the
    ''' clock times alone, with no day part, for start and end.
    ''' </summary>
    Private Sub TimePeriodEndTimePropertyChanged(ByVal sender As Object, ByVal e As TTimePeriodChangedEventArgs)
        Dim currentTp As TimePeriod = CType(sender, TimePeriod)
        TimePeriodReset(currentTp, New TTimePeriodResetEventArgs(New TimePeriod(currentTp.Day, New TimeSpan(currentTp.StartTime.Hours, currentTp.StartTime.Minutes, currentTp.StartTime.Seconds), New TimeSpan(currentTp.EndTime.Hours, currentTp.EndTime.Minutes, currentTp.EndTime.Seconds), currentTp.EndDay)))
    End Sub
    ''' <summary>
    ''' Removes a period that is being deleted if it is still stored, then notifies views of both
    ''' changed collections.
    ''' </summary>
    Private Sub TimePeriodDeleting(ByVal sender As Object, ByVal e As EventArgs)
        If _timeZoneTimePeriods.ContainsKey(CType(sender, TimePeriod).StartTime) Then
            RemoveTimePeriod(CType(sender, TimePeriod))
            OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
            OnPropertyChanged(SchedulesEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Replaces a reset period. The old entry is removed silently and the new value is added with
    ''' Resized set, so a ScheduleList.EPlexSchedule-type schedule pushes the new times to every
    ''' block. RefreshSchedules then runs once for the whole change.
    ''' </summary>
    Private Sub TimePeriodReset(ByVal sender As Object, ByVal e As TTimePeriodResetEventArgs)
        If _timeZoneTimePeriods.ContainsKey(CType(sender, TimePeriod).StartTime) Then
            RemoveTimePeriod(CType(sender, TimePeriod), True)
            AddTimePeriod(e.NewValue, True, True)
            RefreshSchedules()
        End If
    End Sub

    ''' <summary>
    ''' The holiday index comes from the old period's Day, and the new value is re-added into the
    ''' holiday given by its own Day, with one refresh at the end.
    ''' </summary>
    Private Sub HolidayTimePeriodReset(ByVal sender As Object, ByVal e As TTimePeriodResetEventArgs)
        Dim tp As TimePeriod = CType(sender, TimePeriod)
        If _holidayTimePeriods(CInt(tp.Day)).ContainsKey(tp.StartTime) Then
            RemoveHolidayTimePeriod(tp, True)
            AddHolidayTimePeriod(e.NewValue, CInt(e.NewValue.Day), True)
            RefreshSchedules()
        End If
    End Sub

    ''' <summary>
    ''' One reset handler per stored period; the Initialize methods unhook it before clearing, so
    ''' periods dropped from the lists no longer call back, and reloaded periods are not subscribed
    ''' twice.
    ''' </summary>
    Private Sub ApplyEventHandlersToTimePeriod(ByVal item As TimePeriod)
        AddHandler item.TimePeriodReset, AddressOf TimePeriodReset
    End Sub

    Private Sub ApplyEventHandlersToHolidayTimePeriod(ByVal item As TimePeriod)
        AddHandler item.TimePeriodReset, AddressOf HolidayTimePeriodReset
    End Sub

    ''' <summary>
    ''' Tests the item against the stored period with the highest start key, and acts only when that
    ''' period crosses Saturday. With shouldResolveOverlap on, an overlap is merged and written back
    ''' through ResolveLastItemOverlap. The list must not be empty, since the last value is read by
    ''' index.
    ''' </summary>
    Private Function CheckIfItemOverlapsLastElement(ByVal item As TimePeriod, Optional ByVal shouldResolveOverlap As Boolean = True) As Boolean
        Dim lastElement As TimePeriod = _timeZoneTimePeriods.Values(_timeZoneTimePeriods.Keys.Count - 1)
        Dim itemOverlapsLastElement As Boolean = False
        If lastElement.CrossesOverSaturday Then
            If item.CrossesOverSaturday Then
                If shouldResolveOverlap Then
                    Dim resolvedTP As TimePeriod = ResolveOverlap(item, lastElement)
                    ResolveLastItemOverlap(lastElement, item, resolvedTP)
                End If
                itemOverlapsLastElement = True
            ElseIf lastElement.Day <> lastElement.EndDay Then
                ' Walks the days from the last period's start day up to, but not including, its
                ' end day, wrapping from Saturday to Sunday. For example, Friday to Monday visits
                ' Friday, Saturday and Sunday. The first day that matches the item's start or end
                ' day decides the result.
                Dim i As Integer = CInt(lastElement.Day)
                Do While i <> CInt(lastElement.EndDay)
                    If item.Day = CType(i, DayOfWeek) Or item.EndDay = CType(i, DayOfWeek) Then
                        If Not (i = CInt(lastElement.Day) AndAlso (i <> CInt(lastElement.Day) OrElse item.EndTime < lastElement.StartTime)) Then
                            If shouldResolveOverlap Then
                                Dim resolvedTP As TimePeriod = ResolveOverlap(item, lastElement)
                                ResolveLastItemOverlap(lastElement, item, resolvedTP)
                            End If
                            itemOverlapsLastElement = True
                        End If
                        Exit Do
                    End If
                    i = If(i = CInt(DayOfWeek.Saturday), CInt(DayOfWeek.Sunday), i + 1)
                Loop
                ' If the walk found nothing, an item that starts on the last period's end day, no
                ' later than its end, still overlaps.
                If Not itemOverlapsLastElement Then
                    If item.Day = lastElement.EndDay AndAlso item.StartTime <= lastElement.EndTime Then
                        If shouldResolveOverlap Then
                            Dim resolvedTP As TimePeriod = ResolveOverlap(item, lastElement)
                            ResolveLastItemOverlap(lastElement, item, resolvedTP)
                        End If
                        itemOverlapsLastElement = True
                    End If
                End If
            Else
                ' On the shared day, an item that lies entirely before or after the last period
                ' does not overlap.
                If item.Day = lastElement.EndDay AndAlso (item.StartTime > lastElement.EndTime Or item.EndTime < lastElement.StartTime) Then
                    Exit Function
                Else
                    If shouldResolveOverlap Then
                        Dim resolvedTP As TimePeriod = ResolveOverlap(item, lastElement)
                        ResolveLastItemOverlap(lastElement, item, resolvedTP)
                    End If
                    itemOverlapsLastElement = True
                End If
            End If
        End If
        Return itemOverlapsLastElement
    End Function

    ''' <summary>
    ''' Replaces the last period, and the item if it is already stored, by the merged period in both
    ''' the weekly list and the ScheduleList.
    ''' </summary>
    Private Sub ResolveLastItemOverlap(ByVal lastElement As TimePeriod, ByVal item As TimePeriod, ByVal resolvedTP As TimePeriod)
        RemoveTimePeriodFromSchedule(lastElement)
        _timeZoneTimePeriods.Remove(lastElement.StartTime)
        If _timeZoneTimePeriods.ContainsKey(item.StartTime) Then
            RemoveTimePeriodFromSchedule(item)
            _timeZoneTimePeriods.Remove(item.StartTime)
        End If
        _timeZoneTimePeriods.Add(resolvedTP.StartTime, resolvedTP)
        AddTimePeriodToSchedule(resolvedTP, False)
    End Sub

    ''' <summary>
    ''' Loads weekly periods and default off times from the ScheduleList, the opposite direction
    ''' from RefreshSchedules. Old periods are unhooked and cleared first. Periods from regular
    ''' schedules are keyed by StartTime, with the first one per key kept, and get a reset handler.
    ''' Default off schedules fill the default off list. Zero periods are skipped, and each kept
    ''' period is deep-copied into its snapshot.
    ''' </summary>
    Private Sub InitializeTimePeriods() 'Used in RefreshSchedules
        If _timePeriods IsNot Nothing Then
            For Each key In _timePeriods.Keys
                RemoveHandler _timePeriods(key).TimePeriodReset, AddressOf TimePeriodReset
            Next
            _timePeriods.Clear()
        Else
            _timePeriods = New SortedList(Of TimeSpan, TimePeriod)
        End If
        'Reinitialize the default off times
        If _defaultOffTimes IsNot Nothing Then
            _defaultOffTimes.Clear()
        Else
            _defaultOffTimes = New ObservableCollection(Of TimePeriod)
        End If
        If _originalDefaultOffTimes IsNot Nothing Then
            _originalDefaultOffTimes.Clear()
        Else
            _originalDefaultOffTimes = New List(Of TimePeriod)
        End If
        'Reinitialize the original time periods list
        If _originalTimePeriods IsNot Nothing Then
            _originalTimePeriods.Clear()
        Else
            _originalTimePeriods = New SortedList(Of TimeSpan, TimePeriod)
        End If
        For Each s As Schedule In Schedules
            If Not s.IsDefaultOffSchedule Then
                For Each tp As TimePeriod In s.GetTimeZoneTimePeriods()
                    If Not TimePeriod.IsZero(tp) AndAlso Not _timePeriods.ContainsKey(tp.StartTime) Then
                        _timePeriods.Add(tp.StartTime, tp)
                        AddHandler tp.TimePeriodReset, AddressOf TimePeriodReset
                        _originalTimePeriods.Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                      New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                      tp.EndDay))
                    End If
                Next
            Else
                For Each tp As TimePeriod In s.GetDefaultOffTimePeriods
                    If Not TimePeriod.IsZero(tp) Then
                        _defaultOffTimes.Add(tp)
                        _originalDefaultOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                            New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                            tp.EndDay))
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the holiday lists and holiday default off times from the ScheduleList. MaxHolidays
    ''' empty lists are created first, and each period goes into the list at its Day index. Old
    ''' handlers are removed before clearing, and snapshots are deep copies, as for weekly periods.
    ''' </summary>
    Private Sub InitializeHolidayTimePeriods() 'Used in RefreshSchedules
        If _hTimePeriods IsNot Nothing Then
            For I As Integer = 0 To _holidayTimePeriods.Count - 1
                For Each key In _holidayTimePeriods(I).Keys
                    RemoveHandler _holidayTimePeriods(I)(key).TimePeriodReset, AddressOf HolidayTimePeriodReset
                Next
            Next
            _hTimePeriods.Clear()
        Else
            _hTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        End If
        'Reinitialize the original time periods list
        If _originalHTimePeriods IsNot Nothing Then
            _originalHTimePeriods.Clear()
        Else
            _originalHTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        End If

        ' This snapshot list is created by its field initializer and never set to Nothing, so it
        ' needs no null check.
        _originalDefaultHolidayOffTimes.Clear()
        'Reinitialize the default off times
        If _defaultHolidayOffTimes IsNot Nothing Then
            _defaultHolidayOffTimes.Clear()
        Else
            _defaultHolidayOffTimes = New ObservableCollection(Of TimePeriod)
        End If
        For I As Integer = 0 To MaxHolidays - 1
            _hTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
            _originalHTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
        Next
        For Each s As Schedule In Schedules
            If Not s.IsDefaultOffSchedule Then
                For Each tp As TimePeriod In s.GetTimeZoneHolidayTimePeriods
                    If Not TimePeriod.IsZero(tp) AndAlso Not _hTimePeriods(CInt(tp.Day)).ContainsKey(tp.StartTime) Then
                        _hTimePeriods(CInt(tp.Day)).Add(tp.StartTime, tp)
                        AddHandler tp.TimePeriodReset, AddressOf HolidayTimePeriodReset
                        _originalHTimePeriods(CInt(tp.Day)).Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                                         New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                                         tp.EndDay))
                    End If
                Next
            Else
                For Each tp As TimePeriod In s.GetDefaultOffHolidayTimePeriods
                    If Not TimePeriod.IsZero(tp) Then
                        _defaultHolidayOffTimes.Add(tp)
                        _originalDefaultHolidayOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                                   New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                                   tp.EndDay))
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs when the ScheduleList reports changes during a refresh. In one pass it rebuilds weekly,
    ''' holiday, default off and holiday default off collections and their snapshots from the
    ''' schedules. Then it notifies views of the four collections.
    ''' </summary>
    Private Sub ReInitializeTimePeriods()
        If _timePeriods IsNot Nothing Then
            For Each key In _timePeriods.Keys
                RemoveHandler _timePeriods(key).TimePeriodReset, AddressOf TimePeriodReset
            Next
        Else
            _timePeriods = New SortedList(Of TimeSpan, TimePeriod)
        End If
        If _hTimePeriods IsNot Nothing Then
            For I As Integer = 0 To _holidayTimePeriods.Count - 1
                For Each key In _holidayTimePeriods(I).Keys
                    RemoveHandler _holidayTimePeriods(I)(key).TimePeriodReset, AddressOf HolidayTimePeriodReset
                Next
            Next
        Else
            _hTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        End If
        If _defaultOffTimes IsNot Nothing Then
            _defaultOffTimes.Clear()
        Else
            _defaultOffTimes = New ObservableCollection(Of TimePeriod)
        End If
        If _defaultHolidayOffTimes IsNot Nothing Then
            _defaultHolidayOffTimes.Clear()
        Else
            _defaultHolidayOffTimes = New ObservableCollection(Of TimePeriod)
        End If

        _timePeriods.Clear()
        _originalTimePeriods.Clear()
        ' _hTimePeriods is non-null by this point, so _holidayTimePeriods returns it directly and
        ' no lazy load runs before the lists are recreated.
        _holidayTimePeriods.Clear()
        _originalHTimePeriods.Clear()
        _originalDefaultOffTimes.Clear()
        _originalDefaultHolidayOffTimes.Clear()
        For I As Integer = 0 To MaxHolidays - 1
            _hTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
            _originalHTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
        Next
        For Each s As Schedule In Schedules
            If Not s.IsDefaultOffSchedule Then
                For Each tp As TimePeriod In s.GetTimeZoneTimePeriods()
                    If Not TimePeriod.IsZero(tp) AndAlso Not _timePeriods.ContainsKey(tp.StartTime) Then
                        _timePeriods.Add(tp.StartTime, tp)
                        AddHandler tp.TimePeriodReset, AddressOf TimePeriodReset
                        _originalTimePeriods.Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                          New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                          tp.EndDay))
                    End If
                Next
                For Each tp As TimePeriod In s.GetTimeZoneHolidayTimePeriods
                    If Not TimePeriod.IsZero(tp) AndAlso Not _holidayTimePeriods(CInt(tp.Day)).ContainsKey(tp.StartTime) Then
                        _holidayTimePeriods(CInt(tp.Day)).Add(tp.StartTime, tp)
                        AddHandler tp.TimePeriodReset, AddressOf HolidayTimePeriodReset
                        _originalHTimePeriods(CInt(tp.Day)).Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                                         New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                                         tp.EndDay))
                    End If
                Next
            Else
                For Each tp As TimePeriod In s.GetDefaultOffTimePeriods
                    If Not TimePeriod.IsZero(tp) Then
                        _defaultOffTimes.Add(tp)
                        _originalDefaultOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                           New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                           tp.EndDay))
                    End If
                Next
                For Each tp As TimePeriod In s.GetDefaultOffHolidayTimePeriods
                    If Not TimePeriod.IsZero(tp) Then
                        _defaultHolidayOffTimes.Add(tp)
                        _originalDefaultHolidayOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), _
                                                                                                   New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), _
                                                                                                   tp.EndDay))
                    End If
                Next
            End If
        Next
        OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
        OnPropertyChanged(HolidayTimePeriodsEventArgs)
        OnPropertyChanged(DefaultOffTimePeriodsEventArgs)
        OnPropertyChanged(DefaultHolidayOffTimesEventArgs)
    End Sub

    ''' <summary>
    ''' Builds the audit text. Property history lines come first. For existing rows, "From" and "To"
    ''' lines follow for each weekday, each holiday, each weekday's default off times and each
    ''' holiday's default off times. New rows list only their current state, and deleted rows only
    ''' the history. A From line looks like "From Monday [ 08:00-17:00  ]", with the end day added
    ''' when a period ends on another day.
    ''' </summary>
    Private Function GetChangeDetails() As String
        Dim strBuilder As New System.Text.StringBuilder 'StringBuilder object used as it is more efficient for concatenating multiple strings
        Dim timeZoneDetails As String
        Dim aryDays As Array = [Enum].GetValues(GetType(DayOfWeek))
        For Each history In _propertyHistory
            timeZoneDetails = history.ToString
            If Not String.IsNullOrEmpty(timeZoneDetails) Then
                strBuilder.AppendLine(timeZoneDetails)
            End If
        Next
        Dim aDay As Object
        If Not IsNew AndAlso _row.RowState <> DataRowState.Deleted Then
            ' Compares the original snapshot with the current weekly periods for each day of
            ' DayOfWeek; day matches are on the period's start Day.
            For Each aDay In aryDays 'To Account for changes in the time period collection of the parent timezone.
                Dim dayLinq = From tp In _originalTimePeriods.Values Where tp.Day = aDay
                Dim dayLinq2 = From tp In TimeZoneTimePeriods Where tp.Day = aDay
                Dim elementInCurrentDayOriginal As TimePeriod
                Dim elementInCurrentDayEdited As TimePeriod
                strBuilder.Append($"From {aDay.ToString} [")
                For Each elementInCurrentDayOriginal In dayLinq
                    strBuilder.Append($" {elementInCurrentDayOriginal.StartTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentDayOriginal.StartTime.Minutes.ToString.PadLeft(2, "0"c)}-{elementInCurrentDayOriginal.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentDayOriginal.EndTime.Minutes.ToString.PadLeft(2, "0"c)}{IIf(elementInCurrentDayOriginal.EndDay <> aDay, $" {elementInCurrentDayOriginal.EndDay}", "")} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
                strBuilder.Append($"To      {aDay.ToString} [")
                For Each elementInCurrentDayEdited In dayLinq2
                    strBuilder.Append($" {elementInCurrentDayEdited.StartTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentDayEdited.StartTime.Minutes.ToString.PadLeft(2, "0"c)}-{elementInCurrentDayEdited.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentDayEdited.EndTime.Minutes.ToString.PadLeft(2, "0"c)}{IIf(elementInCurrentDayEdited.EndDay <> aDay, $"-{elementInCurrentDayEdited.EndDay}", "")} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
            Next
            ' Holidays are shown one-based, so list 0 prints as Holiday 1.
            For I As Integer = 0 To _hTimePeriods.Count - 1 'To Account for changes in the holiday time period collection of the parent timezone.
                Dim currentHoliday = I
                strBuilder.Append($"From Holiday {(currentHoliday + 1).ToString} [")
                Dim elementInCurrentHolidayOriginal As TimePeriod
                Dim elementInCurrentHolidayEdited As TimePeriod
                For Each elementInCurrentHolidayOriginal In _originalHTimePeriods(currentHoliday).Values
                    strBuilder.Append($" {elementInCurrentHolidayOriginal.StartTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentHolidayOriginal.StartTime.Minutes.ToString.PadLeft(2, "0"c)}-{elementInCurrentHolidayOriginal.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentHolidayOriginal.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
                strBuilder.Append($"To      Holiday {(currentHoliday + 1).ToString} [")
                For Each elementInCurrentHolidayEdited In _hTimePeriods(currentHoliday).Values
                    strBuilder.Append($" {elementInCurrentHolidayEdited.StartTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentHolidayEdited.StartTime.Minutes.ToString.PadLeft(2, "0"c)}-{elementInCurrentHolidayEdited.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentHolidayEdited.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
            Next
            ' Default off entries print only their end time, since they always start at 00:00.
            strBuilder.AppendLine("Default Off Time Changes:")
            For Each offDay As Object In aryDays 'To Account for changes in the regular time period collection of the parents schedules' DOT collection.
                Dim dayLinq = From tp In _originalDefaultOffTimes Where tp.Day = offDay
                Dim dayLinq2 = From tp In DefaultOffTimes Where tp.Day = offDay
                Dim elementInCurrentDayInCurrentCollection As TimePeriod
                Dim elementInOtherDayInCurrentCollection As TimePeriod
                strBuilder.Append($"From {offDay.ToString} [")
                For Each elementInCurrentDayInCurrentCollection In dayLinq
                    strBuilder.Append($" {elementInCurrentDayInCurrentCollection.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentDayInCurrentCollection.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
                strBuilder.Append($"To      {offDay.ToString} [")
                For Each elementInOtherDayInCurrentCollection In dayLinq2
                    strBuilder.Append($" {elementInOtherDayInCurrentCollection.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInOtherDayInCurrentCollection.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
            Next
            For I As Integer = 0 To _hTimePeriods.Count - 1 'To Account for changes in the holiday time period collection of the parents schedules' DOT collection.
                Dim currentHoliday = I
                Dim holidayDot = From tp In _originalDefaultHolidayOffTimes Where tp.Day = currentHoliday
                Dim holidayDot2 = From tp In _defaultHolidayOffTimes Where tp.Day = currentHoliday
                Dim elementInCurrentHolidayInCurrentCollection As TimePeriod
                Dim elementInOtherHolidayInCurrentCollection As TimePeriod
                strBuilder.Append($"From Holiday {(currentHoliday + 1).ToString} [")
                For Each elementInCurrentHolidayInCurrentCollection In holidayDot
                    strBuilder.Append($" {elementInCurrentHolidayInCurrentCollection.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentHolidayInCurrentCollection.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
                strBuilder.Append($"To      Holiday {(currentHoliday + 1).ToString} [")
                For Each elementInOtherHolidayInCurrentCollection In holidayDot2
                    strBuilder.Append($" {elementInOtherHolidayInCurrentCollection.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInOtherHolidayInCurrentCollection.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
            Next
        ElseIf _row.RowState <> DataRowState.Deleted Then
            ' New rows have no original snapshot worth comparing, so only the current periods are
            ' listed.
            For Each aDay In aryDays 'To Account for changes in the time period collection of the parent timezone.
                Dim dayLinq = From tp In TimeZoneTimePeriods Where tp.Day = aDay
                Dim elementInCurrentDay As TimePeriod
                strBuilder.Append($"{aDay.ToString} [")
                For Each elementInCurrentDay In dayLinq
                    strBuilder.Append($" {elementInCurrentDay.StartTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentDay.StartTime.Minutes.ToString.PadLeft(2, "0"c)}-{elementInCurrentDay.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentDay.EndTime.Minutes.ToString.PadLeft(2, "0"c)}{IIf(elementInCurrentDay.EndDay <> aDay, $"-{elementInCurrentDay.EndDay}", "")} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
            Next
            For I As Integer = 0 To _hTimePeriods.Count - 1 'To Account for changes in the holiday time period collection of the parent timezone.
                Dim currentHoliday = I
                strBuilder.Append($"Holiday {(currentHoliday + 1).ToString} [")
                Dim elementInCurrentHoliday As TimePeriod
                For Each elementInCurrentHoliday In _hTimePeriods(currentHoliday).Values
                    strBuilder.Append($" {elementInCurrentHoliday.StartTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentHoliday.StartTime.Minutes.ToString.PadLeft(2, "0"c)}-{elementInCurrentHoliday.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentHoliday.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
            Next
            strBuilder.AppendLine("Default Off Times:")
            For Each offDay As Object In aryDays 'To Account for changes in the regular time period collection of the parents schedules' DOT collection.
                Dim dayLinq = From tp In _defaultOffTimes Where tp.Day = offDay
                Dim elementInCurrentDay As TimePeriod
                strBuilder.Append($"{offDay.ToString} [")
                For Each elementInCurrentDay In dayLinq
                    strBuilder.Append($" {elementInCurrentDay.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentDay.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
            Next
            For I As Integer = 0 To _hTimePeriods.Count - 1 'To Account for changes in the regular time period collection of the parents schedules' DOT collection.
                Dim currentHoliday = I
                Dim holidayLinq = From tp In _defaultHolidayOffTimes Where tp.Day = currentHoliday
                Dim elementInCurrentHoliday As TimePeriod
                strBuilder.Append($"Holiday {(currentHoliday + 1).ToString} [")
                For Each elementInCurrentHoliday In holidayLinq
                    strBuilder.Append($" {elementInCurrentHoliday.EndTime.Hours.ToString.PadLeft(2, "0"c)}:{elementInCurrentHoliday.EndTime.Minutes.ToString.PadLeft(2, "0"c)} ")
                Next
                strBuilder.Append($" ]{Environment.NewLine}")
            Next
        End If
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Orders schedules by Name with the culture-sensitive String.Compare, so special schedules
    ''' sort by their display names. Nothing sorts first, and any other type throws
    ''' ArgumentException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If obj Is Nothing Then Return 1
        Dim somethingElse As TimeZone = TryCast(obj, TimeZone)
        If somethingElse IsNot Nothing Then
            Return String.Compare(Name, somethingElse.Name)
        Else
            Throw New ArgumentException("Object is not a schedule")
        End If
    End Function

#End Region

End Class
