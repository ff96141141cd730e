' Wraps one holiday DataRow as a bindable object: each property reads or writes a column of _row,
' checks its data-annotation rules through a cached ValidationContext, records the old value in
' _propertyHistory and raises PropertyChanged. RecurrenceMode decides which columns carry meaning:
' Once and Annually use HolidayDate, while AnnuallyBasedOnPattern uses week, day and month and
' clears the date. Duplicate checks run only through two delegates installed with
' SetDateValidationDelegate and SetPatternValidationDelegate; while they are unset, no duplicate
' check is made. Saving, deleting and accepting go to DAL.Holiday, and the shared DAL events are
' filtered by ID to report deletion of this item.
Imports Valvivio.Enums
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Utils
Imports Valvivio.DAL
Imports Valvivio.DAL.TypeDescriptors
Imports Telerik.Reporting.Expressions
Imports System.Data.Common

''' <summary>
''' Represents a PublicHoliday in the database.
''' </summary>
Public Class Holiday
    Inherits UniqueBase

#Region "Private Members"

    ''' <summary>
    ''' One ValidationContext per validated property, built once per instance and reused by every
    ''' setter call; each is stored as Object and cast back to ValidationContext where it is used.
    ''' </summary>
    Private IsMasterValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsMaster"}
    Private HolidayDateValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "HolidayDate"}
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private RecurrenceDayValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RecurrenceDay"}
    Private RecurrenceModeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RecurrenceMode"}
    Private RecurrenceMonthValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RecurrenceMonth"}
    Private RecurrenceWeekValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RecurrenceWeek"}

    ''' <summary>
    ''' Shared, immutable argument objects, so raising PropertyChanged allocates nothing; every
    ''' instance reuses the same seven.
    ''' </summary>
    Protected Shared ReadOnly IsMasterEventArgs As New PropertyChangedEventArgs("IsMaster")
    Protected Shared ReadOnly HolidayDateEventArgs As New PropertyChangedEventArgs("HolidayDate")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly RecurrenceDayEventArgs As New PropertyChangedEventArgs("RecurrenceDay")
    Protected Shared ReadOnly RecurrenceModeEventArgs As New PropertyChangedEventArgs("RecurrenceMode")
    Protected Shared ReadOnly RecurrenceMonthEventArgs As New PropertyChangedEventArgs("RecurrenceMonth")
    Protected Shared ReadOnly RecurrenceWeekEventArgs As New PropertyChangedEventArgs("RecurrenceWeek")

#End Region

#Region "Events"

#Region "HolidayRejectedEvent"
    ''' <summary>
    ''' Raised by RejectChanges when rejecting leaves the row detached, so a holder of this item can
    ''' drop it.
    ''' </summary>
    Friend Event HolidayRejected(ByVal item As Holiday)
#End Region

#Region "HolidayDeletedEvent"
    ''' <summary>
    ''' Raised when the DAL reports that the holiday with this ID was deleted.
    ''' </summary>
    Friend Event HolidayDeleted(ByVal item As Holiday)
#End Region

#End Region

#Region "Properties"

#Region "IsMaster"
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredIsMaster")> _
Public Property IsMaster() As Boolean
        Get
            Return _isMaster
        End Get
        Set(ByVal value As Boolean)
            ' The value is validated before anything is written, so a failing value throws
            ' ValidationException and leaves both the row and the cached field unchanged.
            Validator.ValidateProperty(value, CType(IsMasterValidationContext, ValidationContext))
            ' IsMaster is kept both in the row and in _isMaster; the getter reads only the field,
            ' so every path that changes the row (constructors, RejectChanges, CheckForChanges)
            ' must refresh the field too.
            _row.Item("IsMaster") = value
            _isMaster = value
            OnPropertyChanged(IsMasterEventArgs)
        End Set
    End Property
    Private _isMaster As Boolean
#End Region

#Region "HolidayDate"
    <DataTypeAttribute(DataType.Date, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="TypeDate")> _
Public Property HolidayDate() As Nullable(Of Date)
        Get
            Return CType(If(IsDBNull(_row.Item("HolidayDate")), Nothing, _row.Item("HolidayDate")), Nullable(Of Date))
        End Get
        Set(ByVal value As Nullable(Of Date))
            Validator.ValidateProperty(value, CType(HolidayDateValidationContext, ValidationContext))

            ' The date delegate can veto a value that clashes with another holiday; it runs before
            ' the row changes, so a rejected date leaves the old one in place.
            If _dateValidationDelegate IsNot Nothing AndAlso Not _dateValidationDelegate(value) Then
                Throw New ArgumentException(GetResource("HolidayWithThisDateExists"))
            End If

            ' And binds tighter than OrElse, so history is recorded when a new date differs from
            ' an existing one, or when there was no previous date; the old value is stored as
            ' dd/MM/yyyy, or as a single space when it was empty.
            If value.HasValue AndAlso value <> HolidayDate OrElse HolidayDate Is Nothing Then
                _propertyHistory.Add("HolidayDate", If(HolidayDate.HasValue, Format(HolidayDate, "dd/MM/yyyy"), " "), Me)
            End If
            _row.Item("HolidayDate") = value
            OnPropertyChanged(HolidayDateEventArgs)
        End Set
    End Property
#End Region

#Region "Name"
    ''' <summary>
    ''' Name of the holiday.
    ''' </summary>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")> _
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredName")> _
    Public Property Name() As String
        Get
            ' A DBNull name comes back as an empty string, because DBNull.ToString returns one.
            Return _row.Item("Name").ToString()
        End Get

        Set(ByVal value As String)

            Validator.ValidateProperty(value, CType(NameValidationContext, ValidationContext))

            ' The old name is recorded before the row is overwritten, so the history holds the
            ' previous value.
            _propertyHistory.Add("Name", Me.Name, Me)
            _row.Item("Name") = value
            OnPropertyChanged(NameEventArgs)

        End Set
    End Property
#End Region

#Region "RecurrenceMode"
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredRecurrenceMode")> _
    <EnumDataType(GetType(HolidayRecurrenceMode), ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredRecurrenceMode")> _
    Public Property RecurrenceMode() As HolidayRecurrenceMode
        Get

            ' A null mode is written back to the row as Once, so this getter can itself change the
            ' row and its state.
            If IsDBNull(_row.Item("RecurrenceMode")) Then
                _row.Item("RecurrenceMode") = HolidayRecurrenceMode.Once
            End If

            Return CType(_row.Item("RecurrenceMode"), HolidayRecurrenceMode)
        End Get
        Set(ByVal value As HolidayRecurrenceMode)
            Validator.ValidateProperty(value, CType(RecurrenceModeValidationContext, ValidationContext))

            ' Reading Me.RecurrenceMode here yields the value before the change and may first
            ' default a null mode to Once.
            _propertyHistory.Add("RecurrenceMode", Me.RecurrenceMode, Me)
            _row.Item("RecurrenceMode") = value
            ' Switching to a pattern clears the date and seeds a valid pattern of the first Monday
            ' of January; any other mode clears the three pattern columns but keeps HolidayDate.
            ' These writes bypass the individual setters, so they add no history entries and skip
            ' the pattern delegate.
            If value = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                _row.Item("HolidayDate") = DBNull.Value
                _row.Item("RecurrenceMonth") = 1
                _row.Item("RecurrenceWeek") = 1
                _row.Item("RecurrenceDay") = DayOfWeek.Monday
                OnPropertyChanged(HolidayDateEventArgs)
                OnPropertyChanged(RecurrenceMonthEventArgs)
                OnPropertyChanged(RecurrenceDayEventArgs)
                OnPropertyChanged(RecurrenceWeekEventArgs)

            Else
                _row.Item("RecurrenceMonth") = DBNull.Value
                _row.Item("RecurrenceWeek") = DBNull.Value
                _row.Item("RecurrenceDay") = DBNull.Value
                OnPropertyChanged(HolidayDateEventArgs)
                OnPropertyChanged(RecurrenceMonthEventArgs)
                OnPropertyChanged(RecurrenceDayEventArgs)
                OnPropertyChanged(RecurrenceWeekEventArgs)
            End If
            ' The mode change is announced last, after all dependent columns already hold their
            ' new values.
            OnPropertyChanged(RecurrenceModeEventArgs)
        End Set
    End Property
#End Region

#Region "RecurrenceWeek"
    ''' <summary>
    ''' Week 1 to 4 means the nth occurrence of the weekday in the month; 5 means the last
    ''' occurrence, as the date calculations below fall back a week when a fifth one does not exist.
    ''' </summary>
    <Range(1, 5, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RangeWeek")> _
    Public Property RecurrenceWeek() As Nullable(Of Integer)
        Get
            Return CType(If(IsDBNull(_row.Item("RecurrenceWeek")), Nothing, _row.Item("RecurrenceWeek")), Nullable(Of Integer))
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Validator.ValidateProperty(value, CType(RecurrenceWeekValidationContext, ValidationContext))
            ' Pattern columns may be set only in pattern mode; in any other mode the setter throws
            ' before touching the row.
            If _row.Item("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                Throw New ArgumentException(GetResource("RecurrenceWeekError"))
            Else
                ' The pattern delegate is asked about the full pattern the row would hold after
                ' the change: the new week together with the current day and month.
                If _patternValidationDelegate IsNot Nothing AndAlso Not _patternValidationDelegate(value, CType(RecurrenceDay, Integer), CType(RecurrenceMonth, Integer)) Then
                    Throw New ArgumentException(GetResource("HolidayWithThisDateExists"))
                Else
                    _propertyHistory.Add("RecurrenceWeek", Me.RecurrenceWeek, Me)
                    _row.Item("RecurrenceWeek") = value
                    OnPropertyChanged(RecurrenceWeekEventArgs)
                End If
            End If
        End Set
    End Property
#End Region

#Region "RecurrenceDay"
    <EnumDataType(GetType(DayOfWeek), ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="EnumDay")> _
    Public Property RecurrenceDay() As Nullable(Of DayOfWeek)
        Get
            ' A stored day number is cast to DayOfWeek, where 0 is Sunday and 6 is Saturday.
            If IsDBNull(_row.Item("RecurrenceDay")) Then
                Return Nothing
            Else
                Dim m As DayOfWeek = CType(_row.Item("RecurrenceDay"), DayOfWeek)
                Return m
            End If
        End Get
        Set(ByVal value As Nullable(Of DayOfWeek))
            Validator.ValidateProperty(value, CType(RecurrenceDayValidationContext, ValidationContext))
            If _row.Item("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                Throw New ArgumentException(GetResource("RecurrenceDayError"))
            Else

                ' Same check as the week setter, here with the new day in the day position.
                If _patternValidationDelegate IsNot Nothing AndAlso Not _patternValidationDelegate(CType(RecurrenceWeek, Integer), CType(value, Integer), CType(RecurrenceMonth, Integer)) Then
                    Throw New ArgumentException(GetResource("HolidayWithThisDateExists"))
                Else

                    _propertyHistory.Add("RecurrenceDay", Me.RecurrenceDay, Me)
                    _row.Item("RecurrenceDay") = value
                    OnPropertyChanged(RecurrenceDayEventArgs)
                End If
            End If
        End Set
    End Property
#End Region

#Region "RecurrenceMonth"
    <Range(1, 12, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RangeMonth")> _
    Public Property RecurrenceMonth() As Nullable(Of Integer)
        Get
            Return CType(If(IsDBNull(_row.Item("RecurrenceMonth")), Nothing, _row.Item("RecurrenceMonth")), Nullable(Of Integer))
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Validator.ValidateProperty(value, CType(RecurrenceMonthValidationContext, ValidationContext))
            If _row.Item("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                Throw New ArgumentException(GetResource("RecurrenceMonthError"))
            Else

                ' Same check again, with the new month in the month position.
                If _patternValidationDelegate IsNot Nothing AndAlso Not _patternValidationDelegate(CType(RecurrenceWeek, Integer), CType(RecurrenceDay, Integer), CType(value, Integer)) Then
                    Throw New ArgumentException(GetResource("HolidayWithThisDateExists"))
                Else

                    ' The old month is recorded by its name rather than its number.
                    _propertyHistory.Add("RecurrenceMonth", MonthName(CType(Me.RecurrenceMonth, Integer)), Me)
                    _row.Item("RecurrenceMonth") = value
                    OnPropertyChanged(RecurrenceMonthEventArgs)

                End If
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Next occurrence on or after today at midnight, or Nothing for a one-off holiday that has
    ''' passed or for an unknown mode.
    ''' </summary>
    Public ReadOnly Property UpcomingDate() As Nullable(Of Date)
        Get
            Dim d As New Date()
            Dim loop_counter As Date
            Dim ts As Nullable(Of Integer)

            ' Clock today at 00:00:00
            Dim today As New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
            Select Case RecurrenceMode
                Case HolidayRecurrenceMode.Once
                    d = Date.Parse(HolidayDate)

                    If d >= today Then
                        Return d
                    Else
                        Return Nothing
                    End If
                Case HolidayRecurrenceMode.Annually
                    ' One year holiday
                    ' annually recurring : holiday date with this year
                    Dim recurrDate As Date = Date.Parse(HolidayDate)
                    ' Moves the stored date into the current year; for example, 15 March of an
                    ' earlier year becomes 15 March this year, and if that has passed, 15 March
                    ' next year. AddYears turns 29 February into 28 February in a non-leap year.
                    d = recurrDate.AddYears(Now().Year - recurrDate.Year)

                    If d >= today Then
                        Return d
                    Else
                        Return recurrDate.AddYears(Now().Year + 1 - recurrDate.Year)
                    End If

                Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                    ' Steps from the 1st of the month to the first matching weekday, which takes
                    ' at most six steps.
                    loop_counter = New Date(Now().Year, CType(RecurrenceMonth, Integer), 1)
                    While loop_counter.DayOfWeek <> RecurrenceDay
                        loop_counter = loop_counter.AddDays(1)
                    End While

                    ' Adds whole weeks to reach the requested occurrence: week 3 adds 14 days to
                    ' the first match.
                    ts = 7 * (RecurrenceWeek - 1)

                    loop_counter = loop_counter.AddDays(CType(ts, Double))

                    ' Fallback for the last occurrence: in a May whose 1st is a Wednesday, the
                    ' first Monday is the 6th, and adding 28 days lands on 3 June, so stepping
                    ' back 7 days gives 27 May.
                    If RecurrenceWeek = 5 AndAlso loop_counter.Month <> RecurrenceMonth Then
                        loop_counter = loop_counter.AddDays(-7)
                    End If

                    If loop_counter >= today Then
                        Return loop_counter
                    Else
                        ' When this year's occurrence has passed, the same computation is repeated
                        ' for next year, reusing the week offset already computed.
                        loop_counter = New Date(Now().Year + 1, CType(RecurrenceMonth, Integer), 1)
                        While loop_counter.DayOfWeek <> RecurrenceDay
                            loop_counter = loop_counter.AddDays(1)
                        End While

                        loop_counter = loop_counter.AddDays(CType(ts, Double))

                        If RecurrenceWeek = 5 AndAlso loop_counter.Month <> RecurrenceMonth Then
                            loop_counter = loop_counter.AddDays(-7)
                        End If

                        Return loop_counter
                    End If

                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Per-property error text for binding: a data-annotation error from the base indexer takes
    ''' priority, and only when it is empty are the cross-column checks against RecurrenceMode
    ''' applied.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Item = MyBase.Item(propertyName)

            If String.IsNullOrEmpty(Item) Then
                Select Case propertyName
                    Case "HolidayDate", "RecurrenceDay", "RecurrenceMode", "RecurrenceMonth", "RecurrenceWeek"
                        Select Case propertyName
                            Case "HolidayDate"
                                ' A date is required in Once and Annually modes; an empty date in
                                ' pattern mode is not an error.
                                If (_row.Item("RecurrenceMode") = HolidayRecurrenceMode.Annually Or _row.Item("RecurrenceMode") = HolidayRecurrenceMode.Once) And Not HolidayDate.HasValue Then
                                    Item = GetResource("PleaseProvideDate")
                                End If
                            Case "RecurrenceDay"
                                ' A pattern column that holds a value while the mode is not
                                ' pattern is reported as an error; an empty one is accepted.
                                If _row.Item("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern And Not IsDBNull(_row.Item("RecurrenceDay")) Then
                                    Item = GetResource("RecurrenceDayError")
                                End If
                            Case "RecurrenceMonth"
                                If _row.Item("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern And Not IsDBNull(_row.Item("RecurrenceMonth")) Then
                                    Item = GetResource("RecurrenceMonthError")
                                End If
                            Case "RecurrenceWeek"
                                If _row.Item("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern And Not IsDBNull(_row.Item("RecurrenceWeek")) Then
                                    Item = GetResource("RecurrenceWeekError")
                                End If
                        End Select
                End Select
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' Any state other than Unchanged counts as modified, including Added, Deleted and
            ' Detached.
            Return Not (_row.RowState = DataRowState.Unchanged)
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Wraps an existing row and caches its IsMaster value, which must therefore be non-null.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        _isMaster = CBool(row("IsMaster"))

        ' These DAL events are shared, so every instance receives every holiday's notification,
        ' and the handlers filter by ID. Dispose removes them.
        AddHandler Valvivio.DAL.Holiday.ModifiedHolidayRemoved, AddressOf ModifiedRowDeleted
        ' The handlers hold this instance alive through the shared events until Dispose removes
        ' them.
        AddHandler Valvivio.DAL.Holiday.HolidayDeleted, AddressOf HolidayDeletedHandler

    End Sub

    Protected Friend Sub New(ByVal isMaster As Boolean)
        ' Builds a fresh row from the DAL and defaults it to a one-off holiday.
        MyBase.New(DAL.Holiday.Create())

        _row.Item("IsMaster") = isMaster
        ' The mode is written before Name is set, so the row is already in a consistent state when
        ' the Name setter validates and records history.
        _row.Item("RecurrenceMode") = HolidayRecurrenceMode.Once
        If Not isMaster Then
            ' Non-master holidays get a default name from resources; going through the setter
            ' means it is validated and recorded in history.
            Name = GetResource("SiteHoliday")
        End If
        _isMaster = isMaster

        AddHandler Valvivio.DAL.Holiday.ModifiedHolidayRemoved, AddressOf ModifiedRowDeleted
        AddHandler Valvivio.DAL.Holiday.HolidayDeleted, AddressOf HolidayDeletedHandler
    End Sub

    Protected Friend Sub New(ByVal isMaster As Boolean, ByVal name As String)
        Me.New(isMaster)
        ' The name is written straight to the row, skipping length validation, history and change
        ' notification.
        _row.Item("Name") = name
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Retrieves calculaed date.
    ''' </summary>
    Public Function CalculatedDate() As Date
        ' Unlike UpcomingDate, this picks the year by month alone: when the current month is the
        ' recurrence month, this year's occurrence is returned even if its day has already passed,
        ' and only a later month moves to next year.
        If RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
            Dim d As Date
            Dim loop_counter As Date

            Dim j As Nullable(Of Integer)
            If DateTime.Now.Month > RecurrenceMonth Then
                loop_counter = New Date(Now().Year + 1, CType(RecurrenceMonth, Integer), 1)
            Else : loop_counter = New Date(Now().Year, CType(RecurrenceMonth, Integer), 1)
            End If


            While loop_counter.DayOfWeek <> RecurrenceDay
                loop_counter = loop_counter.AddDays(1)
            End While

            ' The week offset and the week-5 fallback work as in UpcomingDate.
            j = 7 * (RecurrenceWeek - 1)

            loop_counter = loop_counter.AddDays(CType(j, Double))

            If RecurrenceWeek = 5 AndAlso loop_counter.Month <> RecurrenceMonth Then
                loop_counter = loop_counter.AddDays(-7)
            End If
            d = loop_counter
            ' Outside pattern mode the stored date is returned as is, so HolidayDate must have a
            ' value or the conversion throws.
            Return d
        Else : Return CType(HolidayDate, Date)

        End If
    End Function

    ''' <summary>
    ''' Evaluates and sets the recurrence pattern properties.
    ''' </summary>
    Public Function SetRecurrencePattern(ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean
        Dim result As Boolean = True
        ' Accepts week 1 to 5, day 0 (Sunday) to 6 (Saturday) and month 1 to 12 before asking the
        ' pattern delegate.
        If week <= 0 Or week > 5 OrElse day < 0 OrElse day > 6 OrElse month <= 0 OrElse month > 12 Then
            result = False
        End If
        If result Then
            If _patternValidationDelegate IsNot Nothing Then
                result = _patternValidationDelegate(week, day, month)
            End If
        End If
        ' The columns are written only in pattern mode, so the method can return True without
        ' changing anything when the mode is different. These writes bypass the property setters
        ' and add no history.
        If result And RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then

            _row.Item("RecurrenceWeek") = week
            _row.Item("RecurrenceDay") = day
            _row.Item("RecurrenceMonth") = month

            OnPropertyChanged(RecurrenceMonthEventArgs)
            OnPropertyChanged(RecurrenceDayEventArgs)
            OnPropertyChanged(RecurrenceWeekEventArgs)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Validates if a holiday already has the passed in recurrence pattern.
    ''' </summary>
    Public Function ValidateRecurrencePattern(ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean

        ' Same range and delegate checks as SetRecurrencePattern, without writing to the row.
        Dim result As Boolean = True
        If week <= 0 Or week > 5 OrElse day < 0 OrElse day > 6 OrElse month <= 0 OrElse month > 12 Then
            result = False
        End If

        If result Then
            If _patternValidationDelegate IsNot Nothing Then
                result = _patternValidationDelegate(week, day, month)
            End If
        End If
        Return result
    End Function

#Region "ValvivioBaseBusinessObject "
    Protected Friend Overrides Sub Delete()
        DAL.Holiday.Delete(_row)
    End Sub

    Friend Overrides Sub PreSave()
        ' The base PreSave runs first, and then the row is handed to the DAL to be added.
        MyBase.PreSave()
        DAL.Holiday.Add(_row)
    End Sub

    Friend Overridable Sub Save(ByVal transaction As DbTransaction)
        DAL.Holiday.Save(_row, transaction)
    End Sub

    Friend Overridable Sub AcceptChanges()
        DAL.Holiday.AcceptChanges(_row)
    End Sub

    Public Overrides Sub RejectChanges()
        ' Nothing to undo on an unchanged row, and returning early keeps property change events
        ' from firing needlessly.
        If _row.RowState = DataRowState.Unchanged Then Return
        MyBase.RejectChanges()
        'if the row was deleted (state is detached), then raise an event so the list containing this item can remove it
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent HolidayRejected(Me)
        Else
            ' The cached IsMaster must be refreshed from the restored row, and then every property
            ' is announced so bound views reread the old values.
            _isMaster = CBool(_row.Item("IsMaster"))
            RaisePropertyChangedEvents()
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        'don't raise PropertyChanged events if the item hasn't yet been added to the DB cause the UI already refelects these changes
        If IsNew Then Return

        'if OriginalRowVersion <= maxDbVersion then the row was changed locally, so the UI already displays the changes in the DB
        If OriginalRowVersion > maxRowVersion Then
            'changes were made to the row in the DB so raise PropertyChanged events
            _isMaster = CBool(_row.Item("IsMaster"))
            ' IsMaster is refreshed here for the same reason as in RejectChanges, since its getter
            ' reads only the cached field.
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        Dim p As String
        ' Only one cross-column message is checked: the date message for Once and Annually, or the
        ' RecurrenceDay message in pattern mode. That second message only fires outside pattern
        ' mode, so in pattern mode p can hold only a data-annotation error.
        If RecurrenceMode <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
            p = Item("HolidayDate")
        Else : p = Item("RecurrenceDay")
        End If

        Dim v As ValvivioValidationError = Nothing
        If Not String.IsNullOrEmpty(p) Then
            If RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                ' A pattern error is attached to all four schedule properties so every related
                ' editor shows it.
                v = New ValvivioValidationError(Me, New String() {"RecurrenceDay", "RecurrenceMonth", "RecurrenceWeek", "HolidayDate"}, p)
            Else : v = New ValvivioValidationError(Me, New String() {"HolidayDate"}, p)
            End If
        Else : Dim txt As String
            If RecurrenceMode <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                'If HolidayDate has a delegate registered, check if the holiday date is valid.

                If _dateValidationDelegate IsNot Nothing Then
                    ' For Once and Annually, CalculatedDate returns HolidayDate itself, so this
                    ' asks the delegate about the stored date.
                    If Not _dateValidationDelegate(CalculatedDate()) Then
                        txt = GetResource("HolidayWithThisDateExists")
                        v = New ValvivioValidationError(Me, New String() {"RecurrenceDay", "RecurrenceMonth", "RecurrenceWeek", "HolidayDate"}, txt)
                    End If
                End If
            Else : If _patternValidationDelegate IsNot Nothing Then
                    ' In pattern mode the stored week, day and month are checked together; this
                    ' needs all three to be set.
                    If Not _patternValidationDelegate(CType(RecurrenceWeek, Integer), CType(RecurrenceDay, Integer), CType(RecurrenceMonth, Integer)) Then
                        txt = GetResource("HolidayWithThisDateExists")
                        v = New ValvivioValidationError(Me, New String() {"RecurrenceDay", "RecurrenceMonth", "RecurrenceWeek", "HolidayDate"}, txt)
                    End If
                End If
            End If
        End If

        'Call  base  for  the  DataAnnotation  validation
        MyBase.Validate(validationErrors)

        'Add  any    error   to  the  list
        If v IsNot Nothing Then
            ' Cross-column errors are added after the base data-annotation errors.
            validationErrors.Add(v)
        End If

        ' The result also counts any errors that were already in the list when it was passed in.
        Return (validationErrors.Count = 0)
    End Function

#End Region

    Friend Sub SetDateValidationDelegate(ByVal del As HolidayDateValidationDelegate)
        ' Installs the duplicate check for dates; passing Nothing turns the check off.
        _dateValidationDelegate = del
    End Sub

    Friend Sub SetPatternValidationDelegate(ByVal del As HolidayPatternValidationDelegate)
        _patternValidationDelegate = del
    End Sub

#End Region

#Region "Delegates"
    ''' <summary>
    ''' Delegates return True when the value may be used and False when another holiday already has
    ''' it.
    ''' </summary>
    Public Delegate Function HolidayDateValidationDelegate(ByVal d As Nullable(Of Date)) As Boolean
    Public Delegate Function HolidayPatternValidationDelegate(ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean
#End Region

#Region "Data"

    Private _dateValidationDelegate As HolidayDateValidationDelegate
    Private _patternValidationDelegate As HolidayPatternValidationDelegate

#End Region

#Region "Methods"

    Public Overrides Function tostring() As String
        ' A null name gives an empty string, so bound lists never show the type name.
        Return Name
    End Function


    ''' <summary>
    ''' Static form of UpcomingDate for raw column values; a passed one-off date or an unknown mode
    ''' returns Date.MinValue instead of Nothing.
    ''' </summary>
    Public Shared Function GetUpcomingDate(ByVal recurMode As Integer, ByVal recurDay As _
 Integer, ByVal recurWeek As Integer, ByVal recurMonth As Integer, _
 Optional ByVal holidayDay As Date = Nothing) As Date
        ' New Date() is Date.MinValue, which serves as the "no upcoming date" result when no case
        ' assigns d.
        Dim d As New Date()
        Dim loop_counter As Date
        Dim ts As Integer
        Dim start_of_month As Date

        ' Clock today at 00:00:00
        Dim today As New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
        Select Case recurMode
            Case HolidayRecurrenceMode.Once

                ' One year holiday
                Dim onceDate As Date = Date.Parse(holidayDay)

                If onceDate >= today Then d = onceDate
            Case HolidayRecurrenceMode.Annually
                ' One year holiday
                ' annually recurring : holiday date with this year
                Dim recurrDate As Date = Date.Parse(holidayDay)
                d = recurrDate.AddYears(Now().Year - recurrDate.Year)
                If d < today Then
                    d = recurrDate.AddYears(Now().Year + 1 - recurrDate.Year)
                End If

            Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                start_of_month = New Date(Now().Year, recurMonth, 1)

                loop_counter = start_of_month
                While loop_counter.DayOfWeek <> recurDay
                    loop_counter = loop_counter.AddDays(1)
                End While

                ts = 7 * (recurWeek - 1)

                loop_counter = loop_counter.AddDays(ts)

                ' Week 5 means the last occurrence, as in UpcomingDate.
                If recurWeek = 5 Then
                    If loop_counter.Month <> recurMonth Then
                        loop_counter = loop_counter.AddDays(-7)
                    End If
                End If

                If loop_counter >= today Then
                    d = loop_counter

                Else
                    ' Next year's occurrence is found the same way, reusing the day offset already
                    ' computed.
                    start_of_month = New Date(Now().Year + 1, _
                     recurMonth, 1)
                    loop_counter = start_of_month
                    While loop_counter.DayOfWeek <> recurDay
                        loop_counter = loop_counter.AddDays(1)
                    End While

                    loop_counter = loop_counter.AddDays(ts)

                    If recurWeek = 5 Then
                        If loop_counter.Month <> recurMonth Then
                            loop_counter = loop_counter.AddDays(-7)
                        End If
                    End If
                    d = loop_counter
                End If

        End Select
        If d = Date.MinValue Then Return Date.MinValue
        ' Formatting and reparsing with the current culture keeps only the calendar date and drops
        ' any time part.
        Return CDate(d.ToString("dd MMM yyyy"))

    End Function

    ''' <summary>
    ''' Builds display text: the date for a one-off holiday, this year's date for an annual one
    ''' (without rolling forward to next year), or an ordinal, weekday and month phrase for a
    ''' pattern.
    ''' </summary>
    Public Shared Function GetHolidayDescription(ByVal recurMode As Integer, ByVal recurDay As _
Integer, ByVal recurWeek As Integer, ByVal recurMonth As Integer, _
Optional ByVal holidayDay As Date = Nothing) As String
        Select Case recurMode
            Case HolidayRecurrenceMode.Once
                Return holidayDay.ToString("dd MMM yyyy")
            Case HolidayRecurrenceMode.Annually
                Dim recurrDate As Date = Date.Parse(holidayDay)
                Dim showDate As Date = recurrDate.AddYears(Now().Year - recurrDate.Year)
                Return showDate.ToString("dd MMM yyyy")
            Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                Dim weekinmonth As String = String.Empty
                Select Case recurWeek
                    Case 1
                        ' Week 5 maps to the "Last" text, matching the fallback the date
                        ' calculations use for week 5.
                        weekinmonth = GetResource("First")
                    Case 2
                        weekinmonth = GetResource("Second")
                    Case 3
                        weekinmonth = GetResource("Third")
                    Case 4
                        weekinmonth = GetResource("Fourth")
                    Case 5
                        weekinmonth = GetResource("Last")
                End Select
                ' The day name comes from the current thread culture and the month name from
                ' MonthName, so the text follows the user's locale; a week outside 1 to 5 leaves
                ' the ordinal empty.
                Return (weekinmonth & " " & _
                 Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.GetDayName( _
                 CType(recurDay, DayOfWeek)) & " " & GetResource("In1") & " " & MonthName(recurMonth))
            Case Else
                Return String.Empty
        End Select
    End Function

#Region "Private Methods"

    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        ' The shared event fires for every holiday, so only the row with a matching ID is changed,
        ' with its Deleted column reset to 0.
        If Object.Equals(r("ID"), Me.ID) Then
            _row.Item("Deleted") = 0
        End If
    End Sub

    Private Sub HolidayDeletedHandler(ByVal id As Guid, ByVal e As EventArgs)
        ' Forwards the shared DAL deletion to this instance's own event only when the ID matches.
        If Object.Equals(id, Me.ID) Then
            RaiseEvent HolidayDeleted(Me)
        End If
    End Sub

#End Region

#Region "Overrides"

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        ' Every property is announced after a bulk row change, because any column may have
        ' changed.
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(IsMasterEventArgs)
        OnPropertyChanged(HolidayDateEventArgs)
        OnPropertyChanged(RecurrenceDayEventArgs)
        OnPropertyChanged(RecurrenceModeEventArgs)
        OnPropertyChanged(RecurrenceMonthEventArgs)
        OnPropertyChanged(RecurrenceWeekEventArgs)

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not disposedValue Then
            ' The handlers are removed only once and only on explicit disposal; without this the
            ' shared DAL events would keep every instance alive.
            RemoveHandler Valvivio.DAL.Holiday.ModifiedHolidayRemoved, AddressOf ModifiedRowDeleted
            RemoveHandler Valvivio.DAL.Holiday.HolidayDeleted, AddressOf HolidayDeletedHandler
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#End Region


End Class
