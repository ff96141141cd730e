' Edits the default off times of a TimeZone that arrives as the control's DataContext. Seven
' weekday lists and three holiday lists are exposed as sorted, filtered collection views for
' binding, and button handlers add or remove entries on the TimeZone itself. Adding reads the
' chosen day or group from daySelector and the hour and minute from endTimeSelector, then calls
' the TimeZone's add methods. The views wrap LINQ queries rather than the live collections, so the
' control listens to both collections' CollectionChanged events and raises PropertyChanged for the
' affected views, which makes bindings run the getters again. Holiday entries reuse the Day field
' as a holiday index: Sunday, Monday and Tuesday stand for holidays 1, 2 and 3.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.ResourceTools

''' <summary>
''' Implements INotifyPropertyChanged because its view properties are plain computed properties, not
''' dependency properties, so change notification has to be raised by hand.
''' </summary>
Public Class TimeZoneDefaultOffSetup
    Inherits UserControl
    Implements INotifyPropertyChanged


#Region "Events"
    ''' <summary>
    ''' Event args are cached, one per view property, so each refresh reuses the same objects. Each
    ''' string must equal its property name exactly, or the binding will not read that property
    ''' again.
    ''' </summary>
    Private Shared SundayDefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SundayDefaultOffTimes")
    Private Shared MondayDefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("MondayDefaultOffTimes")
    Private Shared TuesdayDefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TuesdayDefaultOffTimes")
    Private Shared WednesdayDefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("WednesdayDefaultOffTimes")
    Private Shared ThursdayDefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("ThursdayDefaultOffTimes")
    Private Shared FridayDefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FridayDefaultOffTimes")
    Private Shared SaturdayDefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SaturdayDefaultOffTimes")

    ''' <summary>
    ''' Holiday args are raised separately from the weekday ones, so a change to one collection
    ''' refreshes only its own group of views.
    ''' </summary>
    Private Shared Holiday1DefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Holiday1DefaultOffTimes")
    Private Shared Holiday2DefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Holiday2DefaultOffTimes")
    Private Shared Holiday3DefaultOffTimesPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Holiday3DefaultOffTimes")

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns Nothing when the DataContext is not a TimeZone, which a bound list shows as no
    ''' items. Where yields a new enumerable on every call, so GetDefaultView builds a fresh view
    ''' each time, and the single sort added below does not pile up across calls.
    ''' </summary>
    Public ReadOnly Property SundayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)

                ' The view wraps a query, not the collection, so it does not see later adds or
                ' removes on its own. The PropertyChanged events raised on CollectionChanged are
                ' what make the binding fetch a new view.
                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Sunday))
                ' Sorting uses the EndTime property name, so entries appear earliest end time
                ' first, regardless of the order they were added.
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as SundayDefaultOffTimes, keeping only entries whose Day is Monday (value 1).
    ''' </summary>
    Public ReadOnly Property MondayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)

                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Monday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TuesdayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)


                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Tuesday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property WednesdayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)

                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Wednesday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ThursdayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)


                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Thursday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property FridayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)

                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Friday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Saturday is DayOfWeek value 6, the largest day count the weekday add methods put into the
    ''' TimeSpan.
    ''' </summary>
    Public ReadOnly Property SaturdayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)

                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Saturday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads DefaultHolidayOffTimes, not DefaultOffTimes. The filter on Sunday (value 0) pairs with
    ''' the holidayType - 1 day count used when adding and with the Day + 1 used when removing.
    ''' </summary>
    Public ReadOnly Property Holiday1DefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)

                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultHolidayOffTimes.Where(
                                                                Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Sunday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Holiday 2 pairs with Day Monday (value 1): it is added with TimeSpan(1, h, m, 0) and removed
    ''' by passing Day + 1 = 2.
    ''' </summary>
    Public ReadOnly Property Holiday2DefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)

                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultHolidayOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Monday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Holiday 3 pairs with Day Tuesday (value 2), the day count produced by holidayType - 1 for
    ''' holidayType 3.
    ''' </summary>
    Public ReadOnly Property Holiday3DefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
                Dim tz As TimeZone = CType(DataContext, TimeZone)

                Dim offTimeView As ICollectionView = CollectionViewSource.GetDefaultView(tz.DefaultHolidayOffTimes.Where(
                                                            Function(offTime As TimePeriod) offTime.Day = DayOfWeek.Tuesday))
                offTimeView.SortDescriptions.Add(New SortDescription("EndTime", ListSortDirection.Ascending))
                Return offTimeView
            End If
            Return Nothing
        End Get
    End Property


#End Region

#Region "Methods"

    ''' <summary>
    ''' Dispatches on what daySelector holds. A DayOfWeek value adds a single weekday entry. A
    ''' ComboBoxItem is identified by its text, compared case-insensitively with localized resource
    ''' strings, so the match follows the current language. An empty selection, or text that matches
    ''' none of the six resources, adds nothing.
    ''' </summary>
    Private Sub AddDefaultOffTime_Click(sender As Object, e As RoutedEventArgs)

        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then

            If TypeOf (daySelector.SelectedValue) Is DayOfWeek Then

                Dim selectedBlock As DayOfWeek = daySelector.SelectedValue

                AddDefaultOffTime(selectedBlock)
            ElseIf daySelector.SelectedValue IsNot Nothing Then
                Dim comboBoxItem As ComboBoxItem = daySelector.SelectedValue
                ' String.Compare returns 0 when the texts are equal; the third argument makes the
                ' comparison ignore case.
                If String.Compare(comboBoxItem.Content, LocalizationExtension.GetResource("Holiday1OffTime", Nothing), True) = 0 Then
                    AddDefaultHolidayOffTime(1)
                ElseIf String.Compare(comboBoxItem.Content, LocalizationExtension.GetResource("Holiday2OffTime", Nothing), True) = 0 Then
                    AddDefaultHolidayOffTime(2)
                ElseIf String.Compare(comboBoxItem.Content, LocalizationExtension.GetResource("Holiday3OffTime", Nothing), True) = 0 Then
                    AddDefaultHolidayOffTime(3)
                ElseIf String.Compare(comboBoxItem.Content, LocalizationExtension.GetResource("OffTimeMonToFri", Nothing), True) = 0 Then
                    AddDefaultOffTimeMondayToFriday()
                ElseIf String.Compare(comboBoxItem.Content, LocalizationExtension.GetResource("OffTimeMonToSun", Nothing), True) = 0 Then
                    AddDefaultOffTimeMondayToSunday()
                ElseIf String.Compare(comboBoxItem.Content, LocalizationExtension.GetResource("OffTimeAll", Nothing), True) = 0 Then
                    AddDefaultOffTimeToAll()
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' The TimeSpan day count is the DayOfWeek's integer value, and seconds are fixed at 0. For
    ''' example, Wednesday with 17:45 selected gives TimeSpan(3, 17, 45, 0).
    ''' </summary>
    Private Sub AddDefaultOffTime(ByVal dow As DayOfWeek)
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            Dim tz As TimeZone = CType(DataContext, TimeZone)
            If tz IsNot Nothing Then
                tz.AddDefaultOffTime(dow, New TimeSpan(dow, endTimeSelector.Value.Value.Hour, endTimeSelector.Value.Value.Minute, 0))
            End If
        End If

    End Sub

    ''' <summary>
    ''' holidayType is 1 to 3 when called from the click handler. The day count is holidayType - 1,
    ''' so holiday 3 at 22:00 becomes TimeSpan(2, 22, 0, 0).
    ''' </summary>
    Private Sub AddDefaultHolidayOffTime(ByVal holidayType As Integer)
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            Dim tz As TimeZone = CType(DataContext, TimeZone)
            If tz IsNot Nothing Then
                tz.AddDefaultHolidayOffTime(holidayType, New TimeSpan(holidayType - 1, endTimeSelector.Value.Value.Hour, endTimeSelector.Value.Value.Minute, 0))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds the same end time to each of the five days Monday through Friday, one AddDefaultOffTime
    ''' call per day. Each call uses that day's value as the TimeSpan day count.
    ''' </summary>
    Private Sub AddDefaultOffTimeMondayToFriday()
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            Dim tz As TimeZone = CType(DataContext, TimeZone)
            If tz IsNot Nothing Then
                Dim weekEnds = New List(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday}
                For Each Day As DayOfWeek In weekEnds
                    tz.AddDefaultOffTime(Day, New TimeSpan(Day, endTimeSelector.Value.Value.Hour, endTimeSelector.Value.Value.Minute, 0))
                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Same as the Monday-to-Friday case, but over all seven days. Sunday is added last and gets
    ''' day count 0.
    ''' </summary>
    Private Sub AddDefaultOffTimeMondayToSunday()
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            Dim tz As TimeZone = CType(DataContext, TimeZone)
            If tz IsNot Nothing Then
                Dim weekEnds = New List(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday}
                For Each Day As DayOfWeek In weekEnds
                    tz.AddDefaultOffTime(Day, New TimeSpan(Day, endTimeSelector.Value.Value.Hour, endTimeSelector.Value.Value.Minute, 0))
                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds the selected end time to all seven weekdays and then to holidays 1, 2 and 3.
    ''' </summary>
    Private Sub AddDefaultOffTimeToAll()
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            Dim tz As TimeZone = CType(DataContext, TimeZone)
            If tz IsNot Nothing Then
                Dim weekEnds = New List(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday}
                For Each Day As DayOfWeek In weekEnds
                    tz.AddDefaultOffTime(Day, New TimeSpan(Day, endTimeSelector.Value.Value.Hour, endTimeSelector.Value.Value.Minute, 0))
                Next
                ' The day counts 0, 1 and 2 are written out directly and match the holidayType - 1
                ' rule in AddDefaultHolidayOffTime.
                tz.AddDefaultHolidayOffTime(1, New TimeSpan(0, endTimeSelector.Value.Value.Hour, endTimeSelector.Value.Value.Minute, 0))
                tz.AddDefaultHolidayOffTime(2, New TimeSpan(1, endTimeSelector.Value.Value.Hour, endTimeSelector.Value.Value.Minute, 0))
                tz.AddDefaultHolidayOffTime(3, New TimeSpan(2, endTimeSelector.Value.Value.Hour, endTimeSelector.Value.Value.Minute, 0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every weekday and holiday entry. ToList copies each collection first, because
    ''' removing items while enumerating the live collection would invalidate the enumerator.
    ''' </summary>
    Private Sub ClearOffTimes_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            Dim tz As TimeZone = CType(DataContext, TimeZone)
            If tz IsNot Nothing Then
                For Each timePeriod In tz.DefaultOffTimes.ToList
                    tz.RemoveDefaultOffTime(timePeriod.Day, timePeriod.EndTime)
                Next
                For Each timePeriod In tz.DefaultHolidayOffTimes.ToList
                    ' Day + 1 turns the stored Day back into the holiday number, the reverse of
                    ' the holidayType - 1 used when adding. For example, Day Tuesday (2) removes
                    ' from holiday 3.
                    tz.RemoveDefaultHolidayOffTime(timePeriod.Day + 1, timePeriod.EndTime)
                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles the per-entry remove buttons. The clicked Button's DataContext is the TimePeriod
    ''' shown in that row, and its Day and EndTime identify the entry to remove. A button whose
    ''' DataContext is not a TimePeriod does nothing.
    ''' </summary>
    Private Sub RemoveDefaultEndTime_Click(sender As Object, e As RoutedEventArgs)

        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            Dim btn As Button = sender
            Dim offTime As TimePeriod = TryCast(btn.DataContext, TimePeriod)
            If offTime IsNot Nothing Then
                Dim tz As TimeZone = DataContext
                If tz IsNot Nothing Then
                    tz.RemoveDefaultOffTime(offTime.Day, offTime.EndTime)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Holiday counterpart of RemoveDefaultEndTime_Click: Day + 1 maps the entry back to its
    ''' holiday number before removal.
    ''' </summary>
    Private Sub RemoveHolidayEndTime_Click(sender As Object, e As RoutedEventArgs)

        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            Dim btn As Button = sender
            Dim offTime As TimePeriod = TryCast(btn.DataContext, TimePeriod)
            If offTime IsNot Nothing Then
                Dim tz As TimeZone = DataContext
                If tz IsNot Nothing Then
                    tz.RemoveDefaultHolidayOffTime(offTime.Day + 1, offTime.EndTime)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Subscribes to both collections of the new TimeZone, then raises all ten property
    ''' notifications so bindings read the views for the new context. Handlers attached to an
    ''' earlier TimeZone are not removed here; RemoveListener removes them when given that TimeZone.
    ''' </summary>
    Private Sub TimeZoneDefaultOffSetup_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TimeZone Then
            AddHandler CType(DataContext, TimeZone).DefaultOffTimes.CollectionChanged, New NotifyCollectionChangedEventHandler(AddressOf DefaultOffTimesCollectionChanged)
            AddHandler CType(DataContext, TimeZone).DefaultHolidayOffTimes.CollectionChanged, New NotifyCollectionChangedEventHandler(AddressOf HolidayOffTimesCollectionChanged)
            RaiseDefaultOffTimePropertyChangedEvents()
            RaiseHolidayOffTimePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Any change to DefaultOffTimes refreshes all seven weekday views, not only the view for the
    ''' day that changed.
    ''' </summary>
    Private Sub DefaultOffTimesCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        RaiseDefaultOffTimePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Any change to DefaultHolidayOffTimes refreshes the three holiday views.
    ''' </summary>
    Private Sub HolidayOffTimesCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        RaiseHolidayOffTimePropertyChangedEvents()
    End Sub


    ''' <summary>
    ''' Detaches the two handlers that the DataContextChanged handler attaches. A Nothing argument
    ''' is ignored.
    ''' </summary>
    Friend Sub RemoveListener(ByVal tz As TimeZone)
        If tz IsNot Nothing Then
            RemoveHandler tz.DefaultOffTimes.CollectionChanged, AddressOf DefaultOffTimesCollectionChanged
            RemoveHandler tz.DefaultHolidayOffTimes.CollectionChanged, AddressOf HolidayOffTimesCollectionChanged
        End If
    End Sub

    ''' <summary>
    ''' Each notification makes the binding call the matching getter again, which builds a new
    ''' filtered and sorted view.
    ''' </summary>
    Private Sub RaiseDefaultOffTimePropertyChangedEvents()
        RaiseEvent PropertyChanged(Me, SundayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, MondayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, TuesdayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, WednesdayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, ThursdayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, FridayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, SaturdayDefaultOffTimesPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Refreshes only the three holiday views and leaves the weekday bindings untouched.
    ''' </summary>
    Private Sub RaiseHolidayOffTimePropertyChangedEvents()
        RaiseEvent PropertyChanged(Me, Holiday1DefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, Holiday2DefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, Holiday3DefaultOffTimesPropertyChangedEventArgs)

    End Sub

#End Region

End Class
