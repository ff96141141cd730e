' A page lets the user pick sites, lists the people at those sites that match a shared
' search-criteria resource, and opens a report viewer for one chosen person. Any change to the
' criteria restarts a 400 ms one-shot timer, so a burst of edits leads to a single search. The
' timer raises Elapsed on a thread-pool thread, so its handler tears the timer down under a lock
' and sends the search back to the dispatcher. Changing the site selection searches at once.
' Running the report checks database connectivity, roles and selection counts before it shows a
' maximized modal dialog.
Imports System.ComponentModel
Imports Telerik.Windows.Controls
Imports System.Windows.Controls
Imports System.Windows
Imports System.Timers
Imports System.Windows.Data
Imports System.Threading
Imports Telerik.Windows.Controls.Docking
Imports Telerik.Windows.Controls.GridView

Public Class PersonReaderAccessReport
    Inherits System.Windows.Controls.Page
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' When True, FilterPropertyChanged ignores criteria changes instead of scheduling a search.
    ''' </summary>
    Private IsLoading As Boolean

    ''' <summary>
    ''' Debounce timer: Nothing while no search is pending, created by FilterPropertyChanged and
    ''' disposed by WaitTimerElapsed.
    ''' </summary>
    Protected WithEvents WaitTimer As System.Timers.Timer

    ''' <summary>
    ''' Guards creating, restarting and disposing WaitTimer, because Elapsed runs on a different
    ''' thread from the property-change notifications.
    ''' </summary>
    Private ReadOnly WaitTimerLock As New Object

    Private Sub PersonReaderAccessReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Clear the selected items to force the prompt to appear for selection
        SiteGridView.UnselectAll()

        ' clear search critera
        ClearFilters()

        '  init criteria
        IncludeSchedule.IsChecked = True

        ' init criteria
        ShowPhotosCheckBox.IsChecked = False

        RunReportButton.Focus()
    End Sub

    Public Sub New()
        InitializeComponent()

        ' The criteria object is looked up by key in the page resources, and SearchPeople and
        ' ClearFilters fetch the same key, so edits made to it reach the debounce below.
        Dim criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)

        If criteria IsNot Nothing Then
            AddHandler criteria.PropertyChanged, AddressOf FilterPropertyChanged
        End If
    End Sub

    Private Sub SiteGridView_SelectionChanged(sender As System.Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        ' Guards against the selection event firing before PeopleGridView exists.
        If PeopleGridView Is Nothing Then
            Exit Sub
        End If

        SearchPeople()
    End Sub

    Private Sub PeopleGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles PeopleGridView.Loaded
        'Clear the selected items to force the prompt to appear for selection
        PeopleGridView.UnselectAll()
    End Sub

    ''' <summary>
    ''' Debounces criteria edits: a change at 0 ms creates a timer due at 400 ms, and another change
    ''' at 300 ms stops and restarts it, so the search runs once, at about 700 ms.
    ''' </summary>
    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If IsLoading Then
            Exit Sub
        End If

        SyncLock WaitTimerLock
            If WaitTimer Is Nothing Then
                WaitTimer = New System.Timers.Timer(400)
                AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed

                WaitTimer.BeginInit()
                ' AutoReset False makes the timer fire only once, so the elapsed handler runs a
                ' single search per burst.
                WaitTimer.AutoReset = False
                WaitTimer.Enabled = True
                WaitTimer.EndInit()
            Else
                WaitTimer.Stop()
                WaitTimer.Start()
            End If
        End SyncLock

    End Sub

    Private Sub WaitTimerElapsed(sender As Object, e As ElapsedEventArgs)
        SyncLock WaitTimerLock
            ' If another callback has already disposed the timer, its search has already been
            ' queued, so there is nothing to do.
            If WaitTimer Is Nothing Then
                Exit Sub
            End If

            WaitTimer.Stop()

            RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
            WaitTimer.Close()
            WaitTimer.Dispose()
            WaitTimer = Nothing
        End SyncLock

        ' Grid controls belong to the UI thread, so the search is marshalled there, after the lock
        ' is released so it is not held while the query runs.
        Dispatcher.BeginInvoke(Sub() SearchPeople())
    End Sub

    Private Sub SearchPeople()
        ' With no site selected, the people list is emptied instead of queried.
        If SiteGridView.SelectedItems.Count = 0 Then
            PeopleGridView.ItemsSource = Nothing
            Exit Sub
        End If

        Dim criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)

        If criteria Is Nothing Then
            Exit Sub
        End If

        Dim people As List(Of Person)

        Using cursor = New WaitCursor
            ' SiteIDs is rebuilt from the current selection on each search, so IDs from earlier
            ' selections don't carry over.
            criteria.SiteIDs.Clear()
            For Each site As Site In SiteGridView.SelectedItems
                criteria.SiteIDs.Add(site.ID)
            Next

            ' The query runs inside the WaitCursor Using block, so its Dispose runs even if
            ' GetPeople throws.
            people = CreateReport.GetPeople(criteria)
            PeopleGridView.ItemsSource = people
        End Using
    End Sub

    Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click
        ClearFilters()
    End Sub

    Private Sub ClearFilters()
        Dim criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If criteria Is Nothing Then
            Exit Sub
        End If

        criteria.ClearSearchCriteria()
        ' PersonType is reset separately from the other criteria.
        criteria.PersonType = Nothing
    End Sub

    ''' <summary>
    ''' Filter for the person-type list: principals in the ViewVisitorsOnly role see only visitor
    ''' types, and everyone else sees all types, including when the principal is not a
    ''' ValvivioPrincipal.
    ''' </summary>
    Private Sub PersonType_Filter(sender As Object, e As FilterEventArgs)

        ' If excludes all visitors is set to true then we need to make sure the current person type is not a visitor type
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing AndAlso principal.IsInRole("ViewVisitorsOnly") Then
            Dim itemType As PersonType = DirectCast(e.Item, PersonType)

            ' Don't accept if not a visitor type
            If Not itemType.IsVisitor Then
                e.Accepted = False
                Exit Sub
            End If
        End If

        e.Accepted = True

    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' Connectivity is checked before permissions, so a lost connection reports as such.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionRunFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        'Use thread principal for permission
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
            Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People") AndAlso
            Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-TimeZones") AndAlso
            Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups") Then

            ' The report is refused only when the principal holds none of the four roles; any one
            ' of them is enough.
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToRunReport"), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            ' Do a check to see if at least 1 site is selected
            If SiteGridView.SelectedItems.Count = 0 Then
                MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' Do a check to see if exactly 1 person is selected
            If PeopleGridView.SelectedItems.Count <> 1 Then
                MessageBox.Show(Utils.GetResource("PleaseSelectPerson"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' open report
            Dim siteIDs As New List(Of Guid)

            ' Exactly one person is selected at this point, so the loop below runs once and fills
            ' these three values.
            Dim selectedPersonId As Guid
            Dim selectedPersonName As String = String.Empty
            Dim selectedPersonIsActive As Boolean

            For Each site As Site In SiteGridView.SelectedItems
                siteIDs.Add(site.ID)
            Next

            For Each person As Person In PeopleGridView.SelectedItems
                selectedPersonId = person.ID
                selectedPersonName = person.Name
                selectedPersonIsActive = person.IsActive
            Next

            Dim reportdialog = New ValvivioDialogWindow

            reportdialog.Title = ResourceTools.GetResource("ValvivioAuroraReportViewer")
            ' The nullable IsChecked value of IncludeSchedule is passed to the viewer as it is.
            reportdialog.Content = New ReportViewerPage(selectedPersonId, selectedPersonName, selectedPersonIsActive, siteIDs, IncludeSchedule.IsChecked)
            reportdialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            reportdialog.WindowState = WindowState.Maximized
            reportdialog.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionRunFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

#Region "Property Changed Event"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
End Class
