Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows

''' <summary>
''' Edits one TimeZone. TimeZoneTimePeriods are shown as regular Appointments, and each
''' HolidayTimePeriods entry becomes one HolidayAppointmentViewModel. Changes raised by the
''' TimeZone are merged back into these collections.
''' </summary>
Friend Class TimeZoneViewModel
    Inherits ViewModelBase
    Private _timeZone As TimeZone
    Private _timeZoneSettingsBySite As TimeZoneSettingsBySite

    Public TimeZonePropertyChangedEventArgs As New PropertyChangedEventArgs("TimeZone")
    Public TimeZoneSettingsBySitePropertyChangedEventArgs As New PropertyChangedEventArgs("TimeZoneSettingsBySite")
    Public Holiday1PropertyChangedEventArgs As New PropertyChangedEventArgs("Holiday1")
    Public Holiday2PropertyChangedEventArgs As New PropertyChangedEventArgs("Holiday2")
    Public Holiday3PropertyChangedEventArgs As New PropertyChangedEventArgs("Holiday3")

    ''' <summary>
    ''' Undo and redo both route into RestoreState with the direction flag.
    ''' </summary>
    Protected stateWatcher As New StateManager(AddressOf Undoer, AddressOf Redoer)
    Private _selectedItemPrestates As List(Of PropertyStateMomento)

    Property Appointments As TimeZoneAppointmentsList
    Property HolidayAppointments As ObservableCollection(Of HolidayAppointmentViewModel) = New ObservableCollection(Of HolidayAppointmentViewModel)
    'Holiday List
    ReadOnly Property Holiday1 As HolidayAppointmentViewModel
        Get
            ' Holidays are exposed by position. A missing entry returns Nothing, and entries
            ' beyond the third stay in HolidayAppointments without a property of their own.
            If HolidayAppointments.Count > 0 Then
                Return HolidayAppointments.Item(0)
            End If
            Return Nothing
        End Get
    End Property
    ReadOnly Property Holiday2 As HolidayAppointmentViewModel
        Get
            If HolidayAppointments.Count > 1 Then
                Return HolidayAppointments.Item(1)
            End If
            Return Nothing
        End Get
    End Property
    ReadOnly Property Holiday3 As HolidayAppointmentViewModel
        Get
            If HolidayAppointments.Count > 2 Then
                Return HolidayAppointments.Item(2)
            End If
            Return Nothing
        End Get
    End Property


    ReadOnly Property Today As Date
        Get
            Return DateAndTime.Now
        End Get
    End Property

    ''' <summary>
    ''' This timezone represents settings for all days of the week that are not Holidays.  All dates that are not selected as holidays are represented by this TimeZone.
    ''' </summary>
    ''' <value></value>
    Property TimeZone() As TimeZone
        Get
            Return _timeZone
        End Get
        Set(ByVal value As TimeZone)
            If _timeZone IsNot Nothing Then
                RemoveHandler DirectCast(_timeZone, UniqueBase).PropertyChanged, AddressOf SynchronizeTimePeriodsAndAppointments
            End If
            _timeZone = value
            ' Both collections are cleared before rebuilding so appointments from the
            ' previous time zone do not remain on the calendar.
            _HolidayAppointments.Clear()
            _Appointments.Clear()
            If _timeZone IsNot Nothing Then
                Me.ID = _timeZone.ID
                'add days regular time Periods 
                For Each TimeRange In _timeZone.TimeZoneTimePeriods
                    Appointments.Add(New TimeZoneAppointment(TimeRange, _timeZone, False))
                Next
                Dim holidays = _timeZone.HolidayTimePeriods
                'add selected holiday times to the calendar
                Dim i As Integer = 0
                ' i is the holiday's position in HolidayTimePeriods. Holiday1 to Holiday3 and
                ' the holiday synchronization all rely on HolidayAppointments keeping that
                ' order, index for index.
                For Each holiday In holidays
                    Dim newTimeZoneAppointmentCollection As New ObservableCollection(Of TimeZoneAppointment)
                    For Each TimeRange In holiday
                        Dim newtza As New TimeZoneAppointment(TimeRange, _timeZone, True)
                        newTimeZoneAppointmentCollection.Add(newtza)
                    Next
                    HolidayAppointments.Add(New HolidayAppointmentViewModel(i, newTimeZoneAppointmentCollection, _timeZoneSettingsBySite))
                    i += 1
                Next
                ' The handler is attached only after both collections are rebuilt, so it never
                ' runs against partly filled lists.
                AddHandler DirectCast(_timeZone, UniqueBase).PropertyChanged, AddressOf SynchronizeTimePeriodsAndAppointments
            End If

            ' Holiday1 to Holiday3 are raised on every assignment because they read from
            ' HolidayAppointments, which may have just been rebuilt.
            RaisePropertyChangedEvent(Me, TimeZonePropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, Holiday1PropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, Holiday2PropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, Holiday3PropertyChangedEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' All settings applied to this Viewmodel pertain to all of the sites in this collection. All methods that are called on this ViewModel pass any arguments to each site and return the result of all method calls.
    ''' </summary>
    ''' <value>The TImeZoneSettingsBySiteCollection is a collection of TimeZoneSettingsBySite objects.  This collection of objects represents the settings for each of the sites that have been selected for editing.</value>
    ''' <remarks></remarks>
    Property TimeZoneSettingsBySite As TimeZoneSettingsBySite
        Get
            Return _timeZoneSettingsBySite
        End Get
        Set(ByVal value As TimeZoneSettingsBySite)
            ' The settings field is set before TimeZone is assigned so that the holiday view
            ' models built in the TimeZone setter receive this settings object and not the
            ' previous one.
            _timeZoneSettingsBySite = value
            If value IsNot Nothing Then
                TimeZone = _timeZoneSettingsBySite.TimeZone
            Else
                TimeZone = Nothing
            End If
            RaisePropertyChangedEvent(Me, TimeZoneSettingsBySitePropertyChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Here _timeZoneSettingsBySite is still Nothing, so the holiday view models built in this
    ''' constructor receive Nothing as their settings.
    ''' </summary>
    Public Sub New(timeZone As TimeZone)
        ' Me.New() creates Appointments and HolidayAppointments before they are filled.
        Me.New()
        Me._timeZone = timeZone
        If Me._timeZone IsNot Nothing Then
            Me.ID = Me._timeZone.ID
            'add day's regular time Periods 
            For Each TimeRange In _timeZone.TimeZoneTimePeriods
                Appointments.Add(New TimeZoneAppointment(TimeRange, _timeZone, False))
            Next
            Dim holidays = _timeZone.HolidayTimePeriods
            'add selected holiday times to the calendar
            Dim i As Integer = 0
            For Each holiday In holidays
                Dim nht As New ObservableCollection(Of TimeZoneAppointment)
                For Each TimeRange In holiday
                    nht.Add(New TimeZoneAppointment(TimeRange, _timeZone, True))
                Next
                HolidayAppointments.Add(New HolidayAppointmentViewModel(i, nht, _timeZoneSettingsBySite))
                i += 1
            Next
            AddHandler CType(Me._timeZone, UniqueBase).PropertyChanged, AddressOf SynchronizeTimePeriodsAndAppointments
        End If
    End Sub
    Public Sub New()
        MyBase.New()
        Appointments = New TimeZoneAppointmentsList
        HolidayAppointments = New ObservableCollection(Of HolidayAppointmentViewModel)
    End Sub


    Public Overrides Function Validate(propertyName As String) As Boolean
        Dim valid As Boolean = True

        Return valid
    End Function

#Region "Synchronize Schedules"

    ''' <summary>
    ''' Only "TimeZoneTimePeriods" and "HolidayTimePeriods" are handled; changes to any other
    ''' property are ignored.
    ''' </summary>
    Private Sub SynchronizeTimePeriodsAndAppointments(sender As Object, e As PropertyChangedEventArgs)
        'synchornize the timePeriods with the Appointments
        If e.PropertyName = "TimeZoneTimePeriods" Then
            If _timeZone Is Nothing Then 'if the timezone is unassigned delete all obsolete appointments
                Appointments.Clear()
            Else 'else create an appointment for each schedule that doesn't yet exist 
                'Find all appointments with no timePeriod and delete them
                Dim zombieAppointments As New List(Of TimeZoneAppointment)
                For Each tza In Appointments
                    If Not _timeZone.TimeZoneTimePeriods.Contains(tza.TimePeriod) Then
                        zombieAppointments.Add(tza)
                    End If
                Next
                ' For DisplayColor time zones, an appointment whose hour or minute no longer
                ' agrees with its period is also dropped, so the loop below recreates it from
                ' the period.
                If _timeZone.Type = Enums.ScheduleTypes.DisplayColor Then
                    For Each Appointment In Appointments.ToList.FindAll(AddressOf ValueMatchesTimePeriod)
                        If Not zombieAppointments.Contains(Appointment) Then
                            zombieAppointments.Add(Appointment)
                        End If
                    Next
                End If
                For Each zombieAppointment In zombieAppointments
                    If Appointments.Contains(zombieAppointment) Then
                        Appointments.Remove(zombieAppointment)
                    End If
                Next

                For Each period In _timeZone.TimeZoneTimePeriods
                    Dim currentAttachedAppointment As TimeZoneAppointment = Nothing
                    'wich appointments have this timePeriod?
                    Dim associatedPriorAppointments As List(Of TimeZoneAppointment) = Appointments.ToList.FindAll(Function(tza) tza.TimePeriod IsNot Nothing AndAlso tza.TimePeriod.Equals(period))
                    ' When several appointments share one period, all of them are removed and
                    ' a single new one is added below. This leaves exactly one appointment per
                    ' period.
                    If associatedPriorAppointments IsNot Nothing AndAlso associatedPriorAppointments.Count > 0 Then
                        If associatedPriorAppointments.Count = 1 Then
                            If associatedPriorAppointments(0).TimePeriod IsNot Nothing Then
                                currentAttachedAppointment = associatedPriorAppointments(0) ' the current associatedPriorAppointments = the appointment we want to keep
                            Else
                                Appointments.Remove(currentAttachedAppointment)
                            End If
                        Else
                            For Each associatedAppointment In associatedPriorAppointments
                                Appointments.Remove(associatedAppointment)
                            Next
                        End If
                    End If
                    'no appointments are associated with this schedule, add it to the ui
                    If currentAttachedAppointment Is Nothing Then
                        Appointments.Add(New TimeZoneAppointment(period, _timeZone, False))
                    Else
                        currentAttachedAppointment.TimePeriod = period
                    End If
                Next
            End If
        ElseIf e.PropertyName = "HolidayTimePeriods" Then
            If _timeZone IsNot Nothing Then
                'remove any appointments from the holiday in the ui if they are removed from the holiday in the model
                If HolidayAppointments IsNot Nothing Then
                    ' One list per HolidayAppointments entry is built before anything is
                    ' removed, for the same enumeration reason as the regular periods.
                    Dim holidayAppointmentsNotAssociatedWithTimePeriod As New List(Of List(Of TimeZoneAppointment))
                    For index As Integer = 0 To HolidayAppointments.Count - 1
                        holidayAppointmentsNotAssociatedWithTimePeriod.Add(New List(Of TimeZoneAppointment))
                        For Each holidayAppointment In HolidayAppointments.Item(index).Appointments
                            Dim associatedPriorAppointment = _timeZone.HolidayTimePeriods(index).Find(Function(x) x.Equals(holidayAppointment.TimePeriod))
                            If associatedPriorAppointment Is Nothing Then
                                holidayAppointmentsNotAssociatedWithTimePeriod(index).Add(holidayAppointment)
                            End If
                        Next
                    Next
                    ' Both loops index HolidayAppointments by holiday position, so it must
                    ' hold at least as many entries as HolidayTimePeriods.
                    For holidayIndex As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
                        For Each holidayAppointment In holidayAppointmentsNotAssociatedWithTimePeriod(holidayIndex)
                            Dim matchingAppointment = HolidayAppointments.Item(holidayIndex).Appointments.FirstOrDefault(Function(x) x.Equals(holidayAppointment))
                            If matchingAppointment IsNot Nothing Then
                                HolidayAppointments.Item(holidayIndex).Appointments.Remove(holidayAppointment)
                            End If
                        Next
                    Next
                    'add any timePeriods that aren't already rendered.
                    For i As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
                        For Each period In _timeZone.HolidayTimePeriods(i)
                            ' A holiday appointment is matched when its TimePeriod equals the
                            ' period. A match keeps the appointment and refreshes its
                            ' TimePeriod; otherwise a holiday appointment is added.
                            Dim matchingAppointment = HolidayAppointments.Item(i).Appointments.FirstOrDefault(Function(tza) tza.TimePeriod IsNot Nothing AndAlso tza.TimePeriod.Equals(period))
                            If matchingAppointment Is Nothing Then
                                HolidayAppointments.Item(i).Appointments.Add(New TimeZoneAppointment(period, _timeZone, True))
                            Else
                                matchingAppointment.TimePeriod = period
                            End If
                        Next
                    Next
                End If
            Else
                If HolidayAppointments IsNot Nothing Then
                    HolidayAppointments.Clear()
                End If
            End If
        End If
    End Sub

#End Region

#Region "State Tracking"

    Private Sub Undoer(ByVal e As StateMomentoEventArgs)
        RestoreState(e.StateMomento.PropertyStates, True)
    End Sub

    Private Sub Redoer(ByVal e As StateMomentoEventArgs)
        RestoreState(e.StateMomento.PropertyStates, False)
    End Sub

#End Region

    ''' <summary>
    ''' Undo restores OriginalValues and redo restores NewValues. Swapping the pair lets one
    ''' loop serve both directions.
    ''' </summary>
    Private Sub RestoreState(propertyStates As PropertyStateMomento(), undo As Boolean)
        Dim originalValues As Object()
        Dim newValues As Object()
        For Each state In propertyStates
            If undo Then
                originalValues = state.OriginalValues
                newValues = state.NewValues
            Else
                originalValues = state.NewValues
                newValues = state.OriginalValues
            End If
            If state IsNot Nothing AndAlso state.ObjectEffected IsNot Nothing Then
                Dim valueIndex As Integer
                For valueIndex = 0 To state.PropertyNames.Length - 1
                    'each state could conceivably effect more than one property on a given objectEffected.  Each entry in the propertyStates collection should only effect one property on an objectEffected. Loop through state.PropertyNames as well as state.originalValues and state.NewValues (if necessary) if more than one state could be updated at once. 
                    Dim propertyName As String = state.PropertyNames(valueIndex)
                    ' ObjectEffected is cast to TimeZone for every property name, so each
                    ' state handled here must target a TimeZone.
                    Dim affectedTimeZone As TimeZone = DirectCast(state.ObjectEffected, TimeZone)
                    Select Case propertyName
                        Case "TimeZoneTimePeriods"
                            ' The only action taken is for TimeZoneTimePeriods with no
                            ' original values, which clears the periods. "Deleted" and all
                            ' other names leave the object unchanged.
                            If originalValues Is Nothing Then
                                affectedTimeZone.TimeZoneTimePeriods.Clear()
                            End If

                        Case "Deleted"
                        Case Else
                            ' the case else catches all properties for which there is no action.
                    End Select
                Next

                If TypeOf state.ObjectEffected Is FrameworkElement Then
                    CType(state.ObjectEffected, FrameworkElement).InvalidateVisual()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True when the start or end hour or minute differs from the period. Seconds are
    ''' ignored, and an appointment without a period returns False. For example, 08:00-17:00
    ''' against a period of 08:00-16:30 returns True.
    ''' </summary>
    Private Shared Function ValueMatchesTimePeriod(ByVal x As TimeZoneAppointment) As Boolean
        If x.TimePeriod IsNot Nothing _
            AndAlso (x.StartTime.Hour <> x.TimePeriod.StartTime.Hours OrElse _
                     x.StartTime.Minute <> x.TimePeriod.StartTime.Minutes OrElse _
                     x.EndTime.Hour <> x.TimePeriod.EndTime.Hours OrElse _
                     x.EndTime.Minute <> x.TimePeriod.EndTime.Minutes) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
