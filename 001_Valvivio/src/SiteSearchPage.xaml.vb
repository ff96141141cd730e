' Lists the signed-in principal's sites, narrows them with text, combo-box, check-box, time and
' date filters, and hands the chosen site to a setup control. Initialize may skip the list and go
' straight to that control: it does so when a current site is set, or when the user has exactly
' one site and the control is not SiteInformation. When the list is shown, MatchSearchToControl
' rebuilds the shared ComplexFilter with the predicates that suit the control's type. The grid's
' Loaded handler then wraps the principal's Sites in a private ListCollectionView whose Filter is
' that ComplexFilter, and every filter change ends in RefreshFilter. Double-clicks initialize the
' stored control with the picked site and navigate to it, while add and delete first check the
' database connection and the Master role.
Imports System.DirectoryServices.AccountManagement
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media.Effects
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.ResourceTools.LocalizationExtension
Imports System.ComponentModel
Partial Public Class SiteSearchPage
    Implements ComponentModel.INotifyPropertyChanged
#Region "Private Attributes"
    ''' <summary>
    ''' The control a picked site is handed to; its runtime type also decides which predicates
    ''' MatchSearchToControl registers.
    ''' </summary>
    Private _setupControl As IAuroraSetupControl
    ''' <summary>
    ''' The view's Filter points at this object, so clearing and re-adding its predicates changes
    ''' what the next Refresh keeps without building a new view.
    ''' </summary>
    Private _complexFilter As New ComplexFilter
    ''' <summary>
    ''' One-shot request read by the grid's Loaded handler, which resets it to False after use.
    ''' </summary>
    Private _InactivePanelsOnly As Boolean
    ''' <summary>
    ''' Stays Nothing until the grid's Loaded handler builds it, so callers must allow for that.
    ''' </summary>
    Private _siteView As ListCollectionView

#End Region

#Region "Public Properties"
    Public ReadOnly Property SetupControl() As IAuroraSetupControl
        Get
            Return Me._setupControl
        End Get
    End Property
    ''' <summary>
    ''' UpdateBinding raises PropertyChanged for this name after each Initialize, so bindings
    ''' re-read it when the control changes.
    ''' </summary>
    Public ReadOnly Property ManagingSiteInformation() As Boolean
        Get
            Return TypeOf (Me._setupControl) Is SiteInformation
        End Get
    End Property
    ''' <summary>
    ''' Whether the signed-in user may delete sites: DeleteButton_Click asks for the Master role.
    ''' </summary>
    Public ReadOnly Property CanDeleteSites() As Boolean
        Get
            Dim currentPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            Return currentPrincipal IsNot Nothing AndAlso currentPrincipal.IsInRole("Master")
        End Get
    End Property
    ''' <summary>
    ''' Only has an effect if set before the grid's Loaded handler runs.
    ''' </summary>
    Public Property InactivePanelsOnly() As Boolean
        Get
            Return Me._InactivePanelsOnly
        End Get
        Set(ByVal value As Boolean)
            Me._InactivePanelsOnly = value
        End Set
    End Property
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Matches the routed-event handler signature so XAML events can share the refresh; both
    ''' arguments are ignored.
    ''' </summary>
    Private Sub RefreshFilter(ByVal s As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.RefreshFilter()
    End Sub
    Private Sub RefreshFilter()
        ' Refresh re-runs every filter over every site, once per keystroke in the text boxes. The
        ' view is the list's own view of the user's sites, made once loaded.
        Using New WaitCursor()
            ' Refresh runs synchronously, so the wait cursor lasts for the whole pass; the
            ' null-conditional call skips it before the view exists.
            Me._siteView?.Refresh()
        End Using
    End Sub
    ''' <summary>
    ''' A non-Site falls through to False, and the custom ID box is only consulted while the setting
    ''' is enabled.
    ''' </summary>
    Private Function CustomIDFilter(ByVal obj As Object) As Boolean
        'Return True if there is no custom identifier setting or if the custom identifier setting for the site contains the text in the custom ID field.
        Dim candidateSite = TryCast(obj, Site)

        If candidateSite IsNot Nothing Then
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
                ' Both sides are lower-cased, so a site identifier "AB-12" matches box text "b-1"
                ' because "ab-12" contains "b-1".
                If String.IsNullOrWhiteSpace(Me.CustomSiteIDFilterText.Text) OrElse candidateSite.CustomUniqueIdentifier.ToLower.Contains(Me.CustomSiteIDFilterText.Text.ToLower) Then
                    Return True
                End If
            Else
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Blank or whitespace text accepts every Site; otherwise the lower-cased name must contain the
    ''' lower-cased text, so "North Gate" matches "gate".
    ''' </summary>
    Private Function NameFilter(ByVal obj As Object) As Boolean
        Dim candidate = TryCast(obj, Site)
        If candidate IsNot Nothing Then
            If String.IsNullOrWhiteSpace(Me.NameFilterText.Text) OrElse candidate.Name.ToLower.Contains(Me.NameFilterText.Text.ToLower) Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same rule as NameFilter, applied to the site's Description.
    ''' </summary>
    Private Function DescriptionFilter(ByVal obj As Object) As Boolean
        Dim candidate = TryCast(obj, Site)
        If candidate IsNot Nothing Then
            If String.IsNullOrWhiteSpace(Me.DescriptionFilterText.Text) OrElse candidate.Description.ToLower.Contains(Me.DescriptionFilterText.Text.ToLower) Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' A site matches when any panel name contains the text or, only if no panel matched, any video
    ''' device name does.
    ''' </summary>
    Private Function PanelNameFilter(ByVal obj As Object) As Boolean
        Dim selectedSite = TryCast(obj, Site)
        If selectedSite IsNot Nothing Then
            If String.IsNullOrWhiteSpace(Me.PanelNameFilterText.Text) Then
                Return True
            Else
                Dim sitePanelNames = selectedSite.Panels
                Dim siteVideoDeviceNames = selectedSite.VideoDevices
                ' Shared by all parallel iterations, which only ever set it to True, so the result
                ' is True if any iteration finds a match; Stop ends further iterations once one
                ' hits.
                Dim flag As Boolean = False
                ' Lowered once outside the loops so each iteration compares against the same
                ' string.
                Dim panelFilterText As String = Me.PanelNameFilterText.Text.ToLower
                'build async query based on number of panels and filter on those async
                Parallel.ForEach(sitePanelNames,
                Sub(currentPanel, [loop])
                    If currentPanel.Name.ToLower.Contains(panelFilterText) Then
                        flag = True
                        [loop].Stop()
                    End If
                End Sub
                )
                If Not flag Then
                    Parallel.ForEach(siteVideoDeviceNames,
                    Sub(nvt, [loop])
                        If nvt.Name.ToLower.Contains(panelFilterText) Then
                            flag = True
                            [loop].Stop()
                        End If
                    End Sub
                    )
                End If
                Return flag
            End If
        End If
        ' Nothing converts to False for a Boolean, so a non-Site is rejected.
        Return Nothing
    End Function
    Private Function PanelTypeFilter(ByVal obj As Object) As Boolean
        ' A ComboBoxItem is not an enum value, so the selection is cleared and treated as no type
        ' filter; this also changes the combo box itself while filtering runs.
        If TypeOf (Me.PanelTypeFilterSelection.SelectedItem) Is ComboBoxItem Then Me.PanelTypeFilterSelection.SelectedItem = Nothing
        Dim selectedSite = TryCast(obj, Site)
        If selectedSite IsNot Nothing Then
            If Me.PanelTypeFilterSelection.SelectedItem Is Nothing Then
                Return True
            Else
                Dim sitePanels = selectedSite.Panels
                Dim selectedPanelType = CType(Me.PanelTypeFilterSelection.SelectedItem, PanelType)
                ' Gates the panel comparison so that only a PanelType selection is tested against
                ' panel types.
                Dim isPanelTypeSelected As Boolean = TypeOf Me.PanelTypeFilterSelection.SelectedItem Is PanelType
                Dim flag As Boolean = False
                'build async query based on number of panels matching a filter
                Parallel.ForEach(sitePanels,
                    Sub(currentPanel, [loop])
                        If isPanelTypeSelected AndAlso currentPanel.PanelType = selectedPanelType Then
                            flag = True
                            [loop].Stop()
                        End If
                    End Sub
                )
                If Not flag AndAlso TypeOf Me.PanelTypeFilterSelection.SelectedItem Is VideoDeviceManufacturerEnum Then
                    ' A manufacturer selection is tested against video devices, so a site matches
                    ' through a panel or a video device according to the kind of choice.
                    Dim selectedManufacturer = CType(Me.PanelTypeFilterSelection.SelectedItem, VideoDeviceManufacturerEnum)
                    Dim siteNVTs = selectedSite.VideoDevices
                    'build async query based on number of nvt's matching a filter
                    Parallel.ForEach(siteNVTs,
                        Sub(nvt, [loop])
                            If nvt.Type = selectedManufacturer Then
                                flag = True
                                [loop].Stop()
                            End If
                        End Sub
                    )
                End If
                Return flag
            End If
        End If
        ' Nothing converts to False for a Boolean, so a non-Site is rejected.
        Return Nothing
    End Function
    ''' <summary>
    ''' With no usable selection every Site passes; otherwise a site needs at least one panel whose
    ''' Status equals the choice, so a site with no panels returns False.
    ''' </summary>
    Private Function PanelStatusFilter(ByVal obj As Object) As Boolean
        If TypeOf (Me.PanelStatusFilterSelection.SelectedItem) Is ComboBoxItem Then Me.PanelStatusFilterSelection.SelectedItem = Nothing
        Dim flag As Boolean = False
        Dim selectedSite = TryCast(obj, Site)
        If selectedSite IsNot Nothing Then
            If Me.PanelStatusFilterSelection.SelectedItem Is Nothing Then
                Return True
            Else

                ' Assigned without a cast; by this point any ComboBoxItem selection has already
                ' been cleared above.
                Dim selectedOption As PanelStatus = Me.PanelStatusFilterSelection.SelectedItem
                For Each currentPanel In selectedSite.Panels
                    If currentPanel.Status.Equals(selectedOption) Then
                        flag = True
                        Exit For
                    End If
                Next
                Return flag
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Searches panel sub-devices first, then bank floors, then video-device cameras, and stops at
    ''' the first stage that finds a lower-cased substring match.
    ''' </summary>
    Private Function DeviceNameFilter(ByVal obj As Object) As Boolean
        Dim flag = False
        Dim selectedSite = TryCast(obj, Site)
        If selectedSite Is Nothing Then
            Return False
        Else
            If String.IsNullOrWhiteSpace(Me.DeviceNameFilterText.Text) Then
                Return True
            Else
                Dim deviceFilterText = Me.DeviceNameFilterText.Text.ToLower()
                'Get all the subentities in all the possible panels.
                For Each currentPanel In selectedSite.Panels
                    ' A fresh list for each panel, so each parallel scan covers only that panel's
                    ' devices.
                    Dim subentities As New List(Of Device)
                    ' ACUR2 and ACU4500 add IOCB inputs and outputs on top of the lists that ACUR3
                    ' and ACUXR2 add. ECU and ECU2 add only doors and are cast with DirectCast to
                    ' ACU. A type that no Case names leaves the list empty, so that panel cannot
                    ' match.
                    Select Case currentPanel.PanelType
                        Case PanelType.ACUR2, PanelType.ACU4500
                            subentities.AddRange(DirectCast(currentPanel, ACU).Doors)
                            subentities.AddRange(DirectCast(currentPanel, ACU).Inputs)
                            subentities.AddRange(DirectCast(currentPanel, ACU).AuxiliaryOutputs)
                            subentities.AddRange(DirectCast(currentPanel, ACU).IOCBInputs)
                            subentities.AddRange(DirectCast(currentPanel, ACU).IOCBOutputs)
                        Case PanelType.ACUR3, PanelType.ACUXR2
                            subentities.AddRange(DirectCast(currentPanel, ACU).Doors)
                            subentities.AddRange(DirectCast(currentPanel, ACU).Inputs)
                            subentities.AddRange(DirectCast(currentPanel, ACU).AuxiliaryOutputs)
                        Case PanelType.ECU, PanelType.ECU2
                            subentities.AddRange(DirectCast(currentPanel, ACU).Doors)
                        ' A range over the enum's underlying values, so every PanelType whose
                        ' value lies between ICU6 and ICU16 takes this branch and is cast to ICU.
                        Case PanelType.ICU6 To PanelType.ICU16
                            subentities.AddRange(DirectCast(currentPanel, ICU).Zones)
                            subentities.AddRange(DirectCast(currentPanel, ICU).Partitions)
                    End Select

                    'Find out if this element matches using parallel loop.
                    Parallel.ForEach(subentities,
                    Sub(currentDevice, [loop])
                        If currentDevice.Name.ToLower.Contains(deviceFilterText) Then
                            flag = True
                            [loop].Stop()
                        End If
                    End Sub
                    )

                    'If we've found a match, stop browsing elements.
                    If flag Then Exit For
                Next
                'continue looking for a match if there are banks and floors present
                If Not flag Then
                    ' Reached only when no panel device matched; for example, text "lift 2"
                    ' matches a floor named "Lift 2 - Upper" once both are lowered.
                    For Each currentBank In selectedSite.Banks
                        Parallel.ForEach(currentBank.Floors,
                        Sub(currentFloor, [loop])
                            If currentFloor.Name.ToLower.Contains(deviceFilterText) Then
                                flag = True
                                [loop].Stop()
                            End If
                        End Sub)
                        If flag Then Exit For
                    Next
                End If
                'continue looking for a match if there are nvt's present
                If Not flag Then
                    ' Last stage, reached only when neither devices nor floors matched; each video
                    ' device's cameras are scanned in parallel.
                    For Each nvt In selectedSite.VideoDevices
                        Parallel.ForEach(nvt.Cameras,
                        Sub(currentCamera, [loop])
                            If currentCamera.Name.ToLower.Contains(deviceFilterText) Then
                                flag = True
                                [loop].Stop()
                            End If
                        End Sub)
                        If flag Then Exit For
                    Next
                End If
                'finished - have all possible entities been searched?
                Return flag
            End If
        End If
    End Function
    ''' <summary>
    ''' Blank text accepts every Site; otherwise any group name containing the lowered text is
    ''' enough, so a site with no groups returns False.
    ''' </summary>
    Private Function GroupNameFilter(ByVal obj As Object) As Boolean
        Dim target As Site = TryCast(obj, Site)
        If target IsNot Nothing Then
            Dim flag As Boolean = False
            Dim nameFilterText As String
            If String.IsNullOrWhiteSpace(Me.GroupNameFilterText.Text) Then
                Return True
            Else
                nameFilterText = Me.GroupNameFilterText.Text.ToLower
                Parallel.ForEach(target.Groups,
                                 Sub(currentGroup, [loop])
                                     If currentGroup.Name.ToLower.Contains(nameFilterText) Then
                                         flag = True
                                         [loop].Stop()
                                     End If
                                 End Sub)
                Return flag
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same rule as GroupNameFilter, applied to the names of the site's optional fields.
    ''' </summary>
    Private Function OptionalFieldNameFilter(ByVal obj As Object) As Boolean
        Dim target As Site = TryCast(obj, Site)
        If target IsNot Nothing Then
            Dim flag As Boolean = False
            Dim nameFilterText As String
            If String.IsNullOrWhiteSpace(Me.OptionalFieldFilterText.Text) Then
                Return True
            Else
                nameFilterText = Me.OptionalFieldFilterText.Text.ToLower
                Parallel.ForEach(target.OptionalFields,
                                 Sub(field, [loop])
                                     If field.Name.ToLower.Contains(nameFilterText) Then
                                         flag = True
                                         [loop].Stop()
                                     End If
                                 End Sub)
                Return flag
            End If
        Else
            Return False
        End If
    End Function
    Private Function ScheduleNameFilter(ByVal obj As Object) As Boolean
        ' The blank check comes before the type test, so a blank box accepts any object, not only
        ' Sites.
        If String.IsNullOrWhiteSpace(Me.ScheduleNameFilterText.Text) Then Return True
        Dim target As Site = TryCast(obj, Site)
        If target IsNot Nothing Then
            Dim flag As Boolean = False
            Dim nameFilterText As String = Me.ScheduleNameFilterText.Text.ToLower

            ' A site matches when the name of any assigned time zone contains the text.
            Parallel.ForEach(target.TimeZones,
                             Sub(timezoneSettings, [loop])
                                 If timezoneSettings.TimeZone.Name.ToLower.Contains(nameFilterText) Then
                                     flag = True
                                     [loop].Stop()
                                 End If
                             End Sub)
            Return flag
        Else
            ' Nothing converts to False for a Boolean, so a non-Site is rejected.
            Return Nothing
        End If
    End Function
    Private Function ScheduleOnDuringFilter(ByVal obj As Object) As Boolean
        ' A ComboBoxItem selection is cleared and treated as no day chosen, which accepts every
        ' Site.
        If TypeOf (Me.ScheduleOnDuringDayFilter.SelectedItem) Is ComboBoxItem Then Me.ScheduleOnDuringDayFilter.SelectedItem = Nothing
        Dim target As Site = TryCast(obj, Site)
        If target IsNot Nothing Then
            If Me.ScheduleOnDuringDayFilter.SelectedItem Is Nothing Then
                Return True
            Else
                Dim selectedDay As DayOfWeek = Me.ScheduleOnDuringDayFilter.SelectedItem
                ' DayOfWeek counts from Sunday as 0, so Tuesday (2) with 08:30 picked gives the
                ' TimeSpan 2.08:30:00, a point within the week.
                Dim selectedTime As TimeSpan = New TimeSpan(selectedDay, 0, 0, 0) + Me.ScheduleOnDuringTimeFilter.SelectedTime
                ' A zero-length period at the time on the day; its Days part is the day, as in the
                ' schedule's periods.
                Dim applicableTimes As New TimePeriod(selectedDay, selectedTime, selectedTime)
                For Each timeZoneSetting In target.TimeZones
                    ' NotApplicable, AllDay and Always are skipped, so a site that has only those
                    ' zones never matches a chosen time; the first other zone overlapping the
                    ' instant returns True.
                    If timeZoneSetting.TimeZone.Equals(TimeZone.NotApplicable) OrElse timeZoneSetting.TimeZone.Equals(TimeZone.AllDay) OrElse timeZoneSetting.TimeZone.Equals(TimeZone.Always) Then
                        Continue For
                    Else
                        If timeZoneSetting.TimeZone.CheckTimePeriodOverlap(applicableTimes) Then
                            Return True
                        End If
                    End If
                Next
            End If
        End If
        Return False
    End Function
    Private Function HasP3SettingsFilter(ByVal obj As Object) As Boolean
        Dim target As Site = TryCast(obj, Site)
        ' IsChecked is a nullable Boolean; for an indeterminate box Not gives Nothing, which If
        ' treats as False, so filtering continues instead of accepting everything.
        If Not Me.HasP3SettingsFilterCheckBox.IsChecked Then Return True
        If target IsNot Nothing Then
            ' Only ACU panels are inspected; a site matches when any of their readers has a
            ' Present3 mode other than NotSet.
            For Each currentPanel In target.Panels
                If TypeOf currentPanel Is ACU Then
                    For Each currentReader In CType(currentPanel, ACU).Readers
                        If currentReader.Present3.Mode <> Present3Mode.NotSet Then
                            Return True
                        End If
                    Next
                End If
            Next
        End If
        Return False
    End Function
    Private Function HolidayNameFilter(ByVal obj As Object) As Boolean
        ' Same shape as ScheduleNameFilter: a blank box accepts any object before the type test.
        If String.IsNullOrWhiteSpace(Me.HolidayNameFilterText.Text) Then Return True
        Dim target As Site = TryCast(obj, Site)
        If target IsNot Nothing Then
            Dim flag As Boolean = False
            Dim nameFilterText As String = Me.HolidayNameFilterText.Text.ToLower

            Parallel.ForEach(target.Holidays,
                             Sub(holidaySetting, [loop])
                                 If holidaySetting.Holiday.Name.ToLower.Contains(nameFilterText) Then
                                     flag = True
                                     [loop].Stop()
                                 End If
                             End Sub)
            Return flag
        Else
            ' Nothing converts to False for a Boolean, so a non-Site is rejected.
            Return Nothing
        End If
    End Function
    Private Function HolidayNextOccursOnFilter(ByVal obj As Object) As Boolean
        ' No date picked accepts any object.
        If Me.HolidayOccursOnFilterDate.SelectedDate Is Nothing Then Return True
        Dim target As Site = TryCast(obj, Site)
        Dim flag As Boolean = False
        ' The Nothing case returned above, so this conversion always has a value.
        Dim filterDate As Date = Me.HolidayOccursOnFilterDate.SelectedDate
        If target IsNot Nothing Then
            Parallel.ForEach(target.Holidays,
                             Sub(holidaySetting, [loop])
                                 ' A site matches when any holiday's UpcomingDate equals the
                                 ' picked date; a non-Site leaves flag False.
                                 If holidaySetting.Holiday.UpcomingDate = filterDate Then
                                     flag = True
                                     [loop].Stop()
                                 End If
                             End Sub)
        End If
        Return flag
    End Function
    ''' <summary>
    ''' Name and Description filters are always registered, and CustomID only while the setting is
    ''' enabled. Select Case compares Type objects by equality, so a subclass of a listed control
    ''' gets only these base filters. Boxes that belong to unregistered predicates have no effect on
    ''' the list.
    ''' </summary>
    Private Sub MatchSearchToControl(ByVal controlType As Type)
        _complexFilter.ClearFilters()
        _complexFilter.AddFilter(AddressOf NameFilter)
        _complexFilter.AddFilter(AddressOf DescriptionFilter)
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
            _complexFilter.AddFilter(AddressOf CustomIDFilter)
        End If

        Select Case controlType
            Case GetType(HardwareSetup)
                _complexFilter.AddFilter(AddressOf PanelNameFilter)
                _complexFilter.AddFilter(AddressOf PanelTypeFilter)
                _complexFilter.AddFilter(AddressOf DeviceNameFilter)
                _complexFilter.AddFilter(AddressOf PanelStatusFilter)
            Case GetType(TimeZoneSetup), GetType(AssignTimeZones)
                _complexFilter.AddFilter(AddressOf ScheduleNameFilter)
                _complexFilter.AddFilter(AddressOf ScheduleOnDuringFilter)
            Case GetType(GroupAccessLevelsSetup), GetType(GroupSetup)
                _complexFilter.AddFilter(AddressOf GroupNameFilter)
            Case GetType(Present3Setup)
                _complexFilter.AddFilter(AddressOf HasP3SettingsFilter)
            Case GetType(SiteHolidaySetup)
                _complexFilter.AddFilter(AddressOf HolidayNameFilter)
                _complexFilter.AddFilter(AddressOf HolidayNextOccursOnFilter)
            Case GetType(SiteOptionalFieldAssignment)
                _complexFilter.AddFilter(AddressOf OptionalFieldNameFilter)
        End Select

    End Sub
    Private Sub UpdateBinding()
        ' Lets bindings on ManagingSiteInformation re-evaluate after _setupControl changes.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("ManagingSiteInformation"))
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' In both single-site paths the control is initialized only if Navigate returns True, and
    ''' InSingleSiteMode is set before Initialize runs.
    ''' </summary>
    Public Sub Initialize(ByVal setupControl As IAuroraSetupControl, ByVal contentFrame As Frame)
        If PersistantData.CurrentSite IsNot Nothing Then
            If contentFrame.Navigate(setupControl) Then
                setupControl.PageManager.InSingleSiteMode = True
                setupControl.Initialize(PersistantData.CurrentSite)
            End If
        ElseIf DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Count = 1 AndAlso Not TypeOf (setupControl) Is SiteInformation Then
            If contentFrame.Navigate(setupControl) Then
                setupControl.PageManager.InSingleSiteMode = True
                setupControl.Initialize(DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites(0))
            End If
        Else
            ' Compares the old control's type before it is replaced below, so predicates are
            ' rebuilt only when the kind of control changes.
            If Me._setupControl Is Nothing OrElse Not Me._setupControl.GetType().Equals(setupControl.GetType) Then MatchSearchToControl(setupControl.GetType)
            Me._setupControl = setupControl
            If contentFrame.Navigate(Me) Then
                ' Raised only after navigation succeeds; the refresh that follows re-applies the
                ' possibly rebuilt filter set.
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("SetupControl"))
                setupControl.PageManager.InSingleSiteMode = False
                Me.RefreshFilter()
            End If
        End If
        UpdateBinding()


        ' Runs after whichever path was taken, so the message appears over the page that was just
        ' shown.
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
        End If
    End Sub

#End Region


#Region "Events"
    Private Sub AddSiteButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles AddSiteButton.Click
        ' The connection is checked before the role, so an unreachable database is reported even
        ' to users who lack Master.
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim noPermissionToAdd As String = String.Format(GetResource("NoPermissionToAdd"), GetResource("Site"))
        Dim currentPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not currentPrincipal.IsInRole("Master") Then
            MessageBox.Show(noPermissionToAdd, GetResource("Site"), MessageBoxButton.OK, MessageBoxImage.Stop)
        Else
            Try
                ' Create is called only after navigation succeeds; a SecurityException or lost
                ' connection from either call is reported with the same texts as the checks above.
                If NavigationService.Navigate(Me._setupControl) Then
                    'Add site to the user's Enrolled site list, then add the same site (without a channel) to the user's worksite list for persistant storage
                    Me._setupControl.Initialize(currentPrincipal.EnrolledSites.Create)
                End If
            Catch ex As System.Security.SecurityException
                MessageBox.Show(noPermissionToAdd, GetResource("Site"), MessageBoxButton.OK, MessageBoxImage.Hand)
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Hand)
            End Try
        End If
    End Sub
    Private Sub SiteSearchRadGridView_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SiteSearchRadGridView.Loaded
        ' Clears any selection left over from an earlier visit.
        Me.SiteSearchRadGridView.SelectedItem = Nothing
        Dim principalSites = DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
        ' With no sites the ItemsSource is left as it was. The list filters a view of its own: the
        ' default view of the user's sites is shared by every page bound to them.
        If principalSites.Count > 0 Then
            ' A new view is made only when none exists or the principal's Sites is a different
            ' collection instance; otherwise the existing view is reused, and its Filter delegate
            ' sees later predicate changes.
            If Me._siteView Is Nothing OrElse Me._siteView.SourceCollection IsNot principalSites Then Me._siteView = New ListCollectionView(principalSites) With {.Filter = AddressOf Me._complexFilter.Filter}
            Me.SiteSearchRadGridView.ItemsSource = Me._siteView
        End If
        If Me.InactivePanelsOnly Then
            ' Preselects the Inactive status and opens the expander so that status filter is
            ' visible.
            Me.PanelStatusFilterSelection.SelectedItem = Enums.PanelStatus.Inactive
            Me.AdvancedFilterExpander.IsExpanded = True
        Else
            ' If entry 0 is a ComboBoxItem, PanelStatusFilter clears it and accepts every site.
            Me.PanelStatusFilterSelection.SelectedIndex = 0
        End If
        ' Consumed, so the next load starts without the Inactive preset.
        Me.InactivePanelsOnly = False
    End Sub
    Private Sub SiteSearchRadGridView_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles SiteSearchRadGridView.LostFocus
        ' Clears the selection whenever the grid loses focus.
        Me.SiteSearchRadGridView.SelectedItem = Nothing
    End Sub
    Private Sub PanelGrid_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' The sender supplies two things: its DataContext gives the site and, as a Selector, its
        ' SelectedItem gives the clicked panel.
        Dim selectedSite As Site = TryCast(DirectCast(sender, FrameworkElement).DataContext, Site)
        If selectedSite IsNot Nothing Then
            Dim clickedItem = DirectCast(sender, Selector).SelectedItem
            ' Only a HardwareSetup control reacts. It is initialized before navigating, and
            ' ShowHardware is called only when navigation succeeds and an item was selected.
            If TypeOf (Me._setupControl) Is HardwareSetup Then
                'Set up control for context and send user to panel setup
                DirectCast(Me._setupControl, HardwareSetup).Initialize(selectedSite)
                'navigate to ACU configuration page
                If NavigationService.Navigate(CType(Me._setupControl, HardwareSetup)) AndAlso clickedItem IsNot Nothing Then
                    'Select the appropriate element in the entity list
                    DirectCast(Me._setupControl, HardwareSetup).ShowHardware(clickedItem)
                End If
            End If
        End If
    End Sub
    Private Sub DeleteButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim caption As String = GetResource("DeleteSite")
        Dim noPermissionToDelete As String = String.Format(GetResource("NoPermissionToDelete"), caption)
        Dim currentPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' The same Master role check as adding; CanDeleteSites exposes it for bindings.
        If Not currentPrincipal.IsInRole("Master") Then
            MessageBox.Show(noPermissionToDelete, caption, MessageBoxButton.OK, MessageBoxImage.Stop)
        Else
            Dim selectedSite = TryCast(TryCast(sender, FrameworkElement).DataContext, Site)
            If selectedSite IsNot Nothing Then

                Dim message As String = String.Format(GetResource("ConfirmSiteDeletion"), selectedSite.Name)

                ' No is the default result, so pressing Enter does not confirm the deletion.
                Dim result = MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Stop, MessageBoxResult.No)

                If result = System.Windows.MessageBoxResult.Yes Then
                    Try
                        Using New WaitCursor()
                            currentPrincipal.EnrolledSites.Delete(selectedSite)
                            ' After the delete, the main window refreshes its working-site list.
                            DirectCast(Application.Current.MainWindow, MainWindow).UpdateWorkingSites()
                        End Using
                    Catch ex As System.Security.SecurityException
                        message = String.Format(GetResource("NoPermissionToDelete"), caption)
                        MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Hand)
                    Catch ex As ValvivioDatabaseConnectionLostException
                        MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As ArgumentException
                        MessageBox.Show(ex.Message, GetResource("DeleteSite"), MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As Exception
                        ' Only the general case rolls back both the enrolled-site collection and
                        ' the site before logging.
                        currentPrincipal.EnrolledSites.RejectChanges()
                        selectedSite.RejectChanges()
                        message = GetResource("DeleteError")
                        ' The log text is "Delete Error", a newline, ex.ToString(), a newline,
                        ' then the stack trace.
                        ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
                        MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Stop)
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub SiteSearchRadGridView_MouseDoubleClick1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles SiteSearchRadGridView.MouseDoubleClick
        Using New WaitCursor()
            ' OriginalSource is the element under the pointer; when its DataContext is not a Site,
            ' nothing happens.
            Dim selectedSite = TryCast((TryCast(e.OriginalSource, FrameworkElement)).DataContext, Site)
            If selectedSite IsNot Nothing Then
                If TypeOf (Me._setupControl) Is HardwareSetup Then
                    'Set up control for context and send user to panel setup
                    DirectCast(Me._setupControl, HardwareSetup).Initialize(selectedSite)
                    NavigationService.Navigate(CType(Me._setupControl, HardwareSetup))
                ElseIf TypeOf (Me._setupControl) Is SiteInformation Then
                    ' SiteInformation opens for holders of View-SiteInformation, or for Master
                    ' users when the site IsNew; anyone else stays on this page.
                    If Thread.CurrentPrincipal.IsInRole("View-SiteInformation") OrElse (Thread.CurrentPrincipal.IsInRole("Master") AndAlso selectedSite.IsNew) Then
                        DirectCast(Me._setupControl, SiteInformation).Initialize(selectedSite)
                        NavigationService.Navigate(CType(Me._setupControl, SiteInformation))
                    Else
                        Exit Sub
                    End If
                Else
                    ' Any other control gets the site before navigation, unlike
                    ' AddSiteButton_Click, which navigates first.
                    Me._setupControl.Initialize(selectedSite)
                    NavigationService.Navigate(Me._setupControl)
                End If
            End If
        End Using
    End Sub
#End Region
    Private Sub DeselectItemWhenLostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clears a ListBox selection when it loses focus.
        DirectCast(sender, ListBox).SelectedItem = Nothing
    End Sub
    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Decides which panels or video devices appear inside the lists. GetType is matched exactly,
    ''' so a subclass of ACU, ECU or ICU falls to Case Else and is hidden. When both name and type
    ''' are empty, Accepted is left at its default. Otherwise any one matching criterion is enough,
    ''' whereas the site predicates must all pass.
    ''' </summary>
    Private Sub CollectionViewSource_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        Select Case e.Item.GetType
            Case GetType(ACU), GetType(ECU), GetType(ICU)
                Dim currentPanel = DirectCast(e.Item, Panel)
                ' Status is only consulted when a name or type is also set, because an empty name
                ' and type leave Accepted untouched.
                If String.IsNullOrWhiteSpace(Me.PanelNameFilterText.Text) AndAlso Me.PanelTypeFilterSelection.SelectedItem Is Nothing Then
                    'no filtering required
                ElseIf (Not String.IsNullOrWhiteSpace(Me.PanelNameFilterText.Text) AndAlso currentPanel.Name.ToLower.Contains(Me.PanelNameFilterText.Text.ToLower)) OrElse
                    (Me.PanelTypeFilterSelection.SelectedItem IsNot Nothing AndAlso currentPanel.PanelType.Equals(DirectCast(Me.PanelTypeFilterSelection.SelectedItem, PanelType))) OrElse
                    (Me.PanelStatusFilterSelection.SelectedItem IsNot Nothing AndAlso currentPanel.Status.Equals(DirectCast(Me.PanelStatusFilterSelection.SelectedItem, PanelStatus))) Then
                    'matches filter
                    e.Accepted = True
                Else
                    'did not find match
                    e.Accepted = False
                End If
            Case GetType(VideoDevice)
                Dim nvt = DirectCast(e.Item, VideoDevice)
                If String.IsNullOrWhiteSpace(Me.PanelNameFilterText.Text) AndAlso Me.PanelTypeFilterSelection.SelectedItem Is Nothing Then
                    'no filtering required
                ElseIf (Not String.IsNullOrWhiteSpace(Me.PanelNameFilterText.Text) AndAlso nvt.Name.ToLower.Contains(Me.PanelNameFilterText.Text.ToLower)) OrElse
                    (Me.PanelTypeFilterSelection.SelectedItem IsNot Nothing AndAlso nvt.Type.Equals(Me.PanelTypeFilterSelection.SelectedItem)) Then
                    'matches filter
                    e.Accepted = True
                Else
                    'did not find match
                    e.Accepted = False
                End If
            Case Else
                e.Accepted = False
        End Select
    End Sub
    Private Sub ScheduleOnDuringTimeFilter_SelectedTimeChanged(ByVal sender As System.Object, ByVal e As TimeSelectedChangedRoutedEventArgs)
        ' The time picker raises its own event type, so it needs a handler separate from the
        ' shared RefreshFilter overload.
        RefreshFilter()
    End Sub
    Private Sub SiteSearchPage_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' Focuses the grid, then shows the custom ID filter with the configured name as its label
        ' only while that setting is enabled.
        Me.SiteSearchRadGridView.Focus()
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
            Me.CustomIDFields.Visibility = Windows.Visibility.Visible
            Me.CustomSiteIDLabel.Content = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
        Else
            Me.CustomIDFields.Visibility = Visibility.Collapsed
        End If
    End Sub
    Friend Sub Refresh()
        ' Reloads the enrolled sites, passing False, before re-running the filters over the
        ' reloaded list.
        DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.Refresh(False)
        Me.RefreshFilter()
    End Sub
End Class
