' Lists deleted people that match the page's SearchCriteria resource, and opens a report for the
' people the user selects in the grid. Every property change on the criteria restarts a 400 ms
' one-shot timer. When the timer fires, it is torn down on the UI thread and the grid is reloaded
' from CreateReport.GetDeletedPeople. Running the report checks the database connection, then two
' roles, then a non-empty selection, and only then shows the viewer as a modal dialog.
Imports System.ComponentModel
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ReportingTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.GridViewTools
Imports Valvivio.Utils
Imports System.Windows.Threading
Imports Valvivio.ResourceTools

''' <summary>
''' Interaction logic for DeletedPeopleReportPage.xaml
''' </summary>
Partial Public Class DeletedPeopleReportPage
   Inherits Page
   Implements INotifyPropertyChanged

   ''' <summary>
   ''' While True, criteria changes are ignored and no search is scheduled.
   ''' </summary>
   Private IsLoading As Boolean

   ''' <summary>
   ''' Nothing when no search is pending; otherwise holds the one-shot timer that
   ''' FilterPropertyChanged creates and WaitTimerElapsed disposes.
   ''' </summary>
   Protected WithEvents WaitTimer As System.Timers.Timer

   Public Sub New()
      InitializeComponent()

      ' If the resource is not a PersonSearchCriteria, no handler is attached and criteria edits
      ' never trigger a search.
      Dim criteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
      If (criteria IsNot Nothing) Then
         AddHandler criteria.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf FilterPropertyChanged)
      End If
   End Sub

   Private Sub DeletedPeopleReportPage_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
      ClearFilters()
      RunReportButton.Focus()
   End Sub

   Private Sub PeopleGridView_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PeopleGridView.Loaded
      PeopleGridView.UnselectAll()
   End Sub

   Private Sub FilterPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
      If IsLoading Then Return

      ' Debounce: the first change creates the timer, and each later change before it fires
      ' restarts the full 400 ms wait. For example, changes at 0, 200 and 500 ms give a single
      ' search at about 900 ms.
      If WaitTimer Is Nothing Then
         WaitTimer = New System.Timers.Timer(400)
         AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed

         WaitTimer.BeginInit()
         ' AutoReset False makes the timer fire once per countdown, and setting Enabled starts it.
         WaitTimer.AutoReset = False
         WaitTimer.Enabled = True
         WaitTimer.EndInit()
      Else
         'reset the timer
         WaitTimer.Stop()
         WaitTimer.Start()
      End If
   End Sub

   Private Sub WaitTimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
      ' Elapsed is raised on a thread-pool thread, but the timer is restarted on the UI thread and
      ' SearchPeople reads resources and sets the grid's ItemsSource, so the teardown and the
      ' search are queued onto the page's UI thread.
      Me.Dispatcher.BeginInvoke(Sub()
                                   ' Skips a queued callback whose timer has already been torn
                                   ' down or replaced by a newer one.
                                   If WaitTimer Is Nothing OrElse sender IsNot WaitTimer Then Return
                                   WaitTimer.Stop()
                                   RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
                                   WaitTimer.Close()
                                   WaitTimer.Dispose()
                                   ' Clearing the field makes the next criteria change build a
                                   ' fresh timer instead of restarting this disposed one.
                                   WaitTimer = Nothing

                                   SearchPeople()
                                End Sub)
   End Sub

   Private Sub SearchPeople()
      Dim criteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
      If (criteria Is Nothing) Then Return

      Using New WaitCursor
         ' Dates are adjusted only when a range is selected. Future dates drop to Now, and a start
         ' later than the end is moved to the end. For example, start tomorrow and end yesterday
         ' become start = end = yesterday.
         If criteria.SelectedDates Then
            'sort out any start / end date problems
            If (criteria.StartDate > Now) Then criteria.StartDate = Now
            If (criteria.EndDate > Now) Then criteria.EndDate = Now
            If (criteria.StartDate > criteria.EndDate) Then criteria.StartDate = criteria.EndDate
         End If

         Dim people As List(Of Person) = CreateReport.GetDeletedPeople(criteria)
         ' The grid shows exactly the returned list, replacing whatever was there before.
         PeopleGridView.ItemsSource = people
      End Using
   End Sub

   Private Sub ClearSearchButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearSearchButton.Click
      ClearFilters()
   End Sub

   Private Sub ClearFilters()
      Dim criteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
      If (criteria Is Nothing) Then Return

      criteria.ClearSearchCriteria()
      ' Runs after ClearSearchCriteria, so the person type selection is also removed.
      criteria.PersonType = Nothing

      ' The all-dates toggle is checked exactly when the cleared criteria have no date range
      ' selected.
      AllDatesButton.IsChecked = (Not criteria.SelectedDates)
   End Sub

   ''' <summary>
   ''' Filter for the list of person types offered to the user.
   ''' </summary>
   Private Sub PersonType_Filter(ByVal sender As System.Object, ByVal e As System.Windows.Data.FilterEventArgs)
      Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
      If principal IsNot Nothing Then
         ' Users with the ViewVisitorsOnly role see only visitor types; without a
         ' ValvivioPrincipal every type is shown.
         If principal.IsInRole("ViewVisitorsOnly") AndAlso Not CType(e.Item, PersonType).IsVisitor Then
            e.Accepted = False
            Return
         End If
      End If

      e.Accepted = True
   End Sub

   Private Sub RunReportButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

      If DbExtensions.DatabaseState.CanConnect = False Then
         MessageBox.Show(CType(LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), String), CType(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Hand)
         Return
      End If

      Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

      ' Both CanRunReports and View-People are required; a missing principal counts as no
      ' permission.
      If principal Is Nothing OrElse Not (principal.IsInRole("CanRunReports") And principal.IsInRole("View-People")) Then
         MessageBox.Show(String.Format(CStr(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing)), Title), Title, MessageBoxButton.OK, MessageBoxImage.Hand)
         Return
      End If

      ' The report covers only selected rows, so an empty selection stops here with a message.
      If PeopleGridView.SelectedItems.Count = 0 Then
         MessageBox.Show(Utils.GetResource("PleaseSelectPeople"), Title, MessageBoxButton.OK, MessageBoxImage.Hand)
         Return
      End If

      Try
         Dim personIDs As New List(Of Guid)
         ' Duplicate IDs are collapsed, so each person is passed to the report once, in selection
         ' order.
         For Each selectedPerson As Person In PeopleGridView.SelectedItems
            If Not personIDs.Contains(selectedPerson.ID) Then
               personIDs.Add(selectedPerson.ID)
            End If
         Next

         Dim reportViewer As New ValvivioDialogWindow()
         reportViewer.Title = CType(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing), String)
         reportViewer.Content = New ReportViewerPage(personIDs)

         reportViewer.WindowStartupLocation = WindowStartupLocation.CenterOwner
         reportViewer.WindowState = WindowState.Maximized
         reportViewer.ShowDialog()
      Catch ex As ValvivioDatabaseConnectionLostException
         MessageBox.Show(CType(LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), String), CType(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Hand)
      End Try
   End Sub

#Region " INotifyPropertyChanged "
   Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

End Class
