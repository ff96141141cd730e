Imports System.ComponentModel
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Reporting
Imports System.Data.SqlTypes
Imports System.Collections.Generic
Imports System.Text

Public Class PeopleInOutReport
    Implements INotifyPropertyChanged

    Private IsLoading As Boolean
    Protected WithEvents WaitTimer As Global.System.Timers.Timer

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        'change criteria
        Dim searchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria IsNot Nothing Then
            ' This is the same SearchCriteria instance the XAML binds to, so edits to the bound
            ' filters arrive here.
            AddHandler searchCriteria.PropertyChanged, AddressOf FilterPropertyChanged
        End If
    End Sub

    Private Sub PeopleInOutReport_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        'filter by here and now
        ReportTabControl.SelectedIndex = 0

        'select all the sites by default
        SiteGridView.SelectAll()

        'set the default dates
        FromDate.SelectedValue = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0).AddDays(-7)
        ' The default range runs from midnight seven days ago to 23:59:59 today, which is eight
        ' calendar days.
        ToDate.SelectedValue = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 23, 59, 59)

        'set the direction to show everyone who came in or left (faster to run the report)
        DirectionComboBox.SelectedIndex = 0

        'check the all people check box
        IncludeAllPeopleCheckBox.IsChecked = True

        'uncheck show photos
        ShowPhotosCheckBox.IsChecked = False

        'set the focus
        RunReportButton.Focus()
    End Sub

    Private Sub IncludeAllPeopleCheckBox_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles IncludeAllPeopleCheckBox.Checked
        ClearFilters()

        If PeopleGridView IsNot Nothing Then
            PeopleGridView.UnselectAll()

            'detach the data source in case of grouping to improve performance
            PeopleGridView.ItemsSource = Nothing
            PeopleGridView.Items.Clear()
        End If
    End Sub

    Private Sub IncludeAllPeopleCheckBox_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles IncludeAllPeopleCheckBox.Unchecked
        SearchPeople()
    End Sub

    Private Sub SiteGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        ' The people list is only re-queried when people are being chosen one by one.
        If (IncludeAllPeopleCheckBox.IsChecked = False) Then
            If PeopleGridView IsNot Nothing Then
                SearchPeople()
            End If
        End If
    End Sub

    Private Sub PeopleGridView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles PeopleGridView.Loaded
        'set the selection to nothing to start
        PeopleGridView.UnselectAll()
    End Sub

    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If IsLoading = True Then Exit Sub

        If WaitTimer Is Nothing Then
            ' Debounces typing in the filters: the search runs once, 400 ms after the last change,
            ' not on every keystroke. AutoReset False makes the timer fire only once.
            WaitTimer = New Timers.Timer(400)

            AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed

            CType(WaitTimer, System.ComponentModel.ISupportInitialize).BeginInit()
            WaitTimer.AutoReset = False
            WaitTimer.Enabled = True
            CType(WaitTimer, System.ComponentModel.ISupportInitialize).EndInit()
        Else
            'reset timer
            WaitTimer.Stop()
            WaitTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread. The timer is torn down and set
    ''' to Nothing so the next filter change creates a new one.
    ''' </summary>
    Private Sub WaitTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' SearchPeople reads and writes WPF controls, so it must run on the UI thread through the
        ' Dispatcher. The timer is torn down there too, on the same thread that restarts it.
        Dispatcher.BeginInvoke(Sub()
                                   If WaitTimer Is Nothing OrElse WaitTimer IsNot sender Then Exit Sub
                                   WaitTimer.Stop()
                                   RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
                                   WaitTimer.Close()
                                   WaitTimer.Dispose()
                                   WaitTimer = Nothing

                                   SearchPeople()
                               End Sub)
    End Sub

    Private Sub SearchPeople()
        'check if we need to populate all the people
        If IncludeAllPeopleCheckBox.IsChecked = True Then Exit Sub

        ' With no sites selected, the list is emptied without running a query.
        If SiteGridView.SelectedItems.Count = 0 Then
            PeopleGridView.ItemsSource = Nothing
            Exit Sub
        End If

        Dim searchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria Is Nothing Then Exit Sub

        'show a wait cursor
        Using New WaitCursor
            'clear the list incase the selected items have changed
            searchCriteria.SiteIDs.Clear()

            For Each Site As Site In SiteGridView.SelectedItems
                searchCriteria.SiteIDs.Add(Site.ID)
            Next

            ' The query runs synchronously on the UI thread, so the wait cursor stays up until it
            ' returns.
            Dim personList As List(Of Person) = CreateReport.GetPeople(searchCriteria)

            PeopleGridView.ItemsSource = personList
        End Using
    End Sub

    Private Sub ClearSearchButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ClearSearchButton.Click
        ClearFilters()
    End Sub

    Private Sub ClearFilters()
        Dim searchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria Is Nothing Then Exit Sub

        searchCriteria.ClearSearchCriteria()

        ' This also clears the Person Type combo, which is bound two-way to this property.
        searchCriteria.PersonType = Nothing
    End Sub

    'Visitor PersonType filter
    Private Sub PersonType_Filter(sender As Object, e As FilterEventArgs)
        'if the user is in the "ViewVisitorsOnly" role only allow visitor types to be returned
        Dim kp As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

        ' If the current principal is not a ValvivioPrincipal, no visitor restriction applies. The
        ' cast below assumes PersonTypesSource holds only PersonType items.
        If kp IsNot Nothing AndAlso kp.IsInRole("ViewVisitorsOnly") Then
            If CType(e.Item, PersonType).IsVisitor = False Then
                e.Accepted = False
                Exit Sub
            End If
        End If

        'no filter
        e.Accepted = True
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        If DAL.DbExtensions.DatabaseState.CanConnect = False Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        ' Holding any one of these roles is enough.
        If ValvivioPrincipal.IsInAnyRole("CanRunReports", "View-People", "View-Credentials") = False Then
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        'check for completed data
        If FromDate.SelectedValue Is Nothing OrElse ToDate.SelectedValue Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), Me.Title)
            Exit Sub
        End If

        'make sure the from date is less than the to date to avoid errors
        If FromDate.SelectedValue IsNot Nothing AndAlso ToDate.SelectedValue IsNot Nothing AndAlso (FromDate.SelectedValue > ToDate.SelectedValue) Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Me.Title)

            Exit Sub
        End If

        'check for selected site
        If SiteGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
            Exit Sub
        End If

        'check for selected people (event check all box not checked and people in grid not selected) 
        'OR there are more than 2000 people selected
        If IncludeAllPeopleCheckBox.IsChecked = False Then
            'try to prevent cases of super reports from being run
            Const maxPeopleReportItems As Integer = 2000

            If PeopleGridView.SelectedItems.Count = 0 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectPeople"), Me.Title)
                Exit Sub
            ElseIf PeopleGridView.SelectedItems.Count >= maxPeopleReportItems Then
                HelperFunctions.DisplayErrorMessage(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("PeopleReportParametersWarning", Nothing)), PeopleGridView.SelectedItems.Count), Me.Title)
                Exit Sub
            End If
        End If

        Try
            'create a list of site ids
            Dim siteIds As New List(Of Guid)
            Dim siteNames As New List(Of String)

            'populate ids
            For Each site As Site In SiteGridView.SelectedItems
                siteIds.Add(site.ID)
                siteNames.Add(site.Name)
            Next

            'create a list of person ids or names if all is selected
            Dim personIds As New List(Of Guid)
            Dim personNames As New List(Of String)

            ' In this case personIds stays empty, and only the localized "All" goes into the
            ' settings text.
            If IncludeAllPeopleCheckBox.IsChecked = True Then
                personNames.Add(Utils.GetResource("All"))
            Else
                For Each person As Person In PeopleGridView.SelectedItems
                    ' Duplicates are skipped by ID, which keeps personIds and personNames the same
                    ' length and in the same order.
                    If personIds.Contains(person.ID) = False Then
                        personIds.Add(person.ID)
                        personNames.Add(person.Name)
                    End If
                Next
            End If

            Dim sb As New StringBuilder

            ' When this box is unticked, the description passed to the viewer is an empty string.
            If IncludeReportSettingsCheckBox.IsChecked = True Then
                sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Sites"), String.Join(", ", siteNames)))
                sb.AppendLine(String.Format("{0}: {1} {2} {3}", Utils.GetResource("DateRange"), FromDate.SelectedValue, Utils.GetResource("To1").ToLower, ToDate.SelectedValue))
                sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Direction"), DirectionComboBox.SelectedItem.Content))
                sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedPeople"), String.Join(", ", personNames)))
            End If

            Dim description As String = sb.ToString

            'create the people in/out report page
            Dim reportDialog As New ValvivioDialogWindow
            reportDialog.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))

            ' The nulls were rejected above, so CDate always gets a value here. The direction
            ' index follows the combo order: 0 = In or Out, 1 = In, 2 = Out.
            reportDialog.Content = New ReportViewerPage(siteIds, personIds, CDate(FromDate.SelectedValue), CDate(ToDate.SelectedValue), DirectionComboBox.SelectedIndex, IncludeReportSettingsCheckBox.IsChecked, description)
            reportDialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            reportDialog.WindowState = System.Windows.WindowState.Maximized
            ' This blocks until the viewer window is closed.
            reportDialog.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End Try
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
