Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL.DbExtensions

''' <summary>
''' Report index 0 runs with no holidays, 1 with one chosen upcoming holiday, and 2 with every
''' holiday in a range of at most 28 days.
''' </summary>
Public Class HolidayReports

  ' This constructor will run whenever an instance of this page is created
  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()

    ' Have the from and to dates start in the query elements fall within the same week by default
    ' Start today at midnight and run until seven days in the future, adjust this as you will
    Dim startDate As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
    ' The default range is today at midnight to seven days later, well inside the 28 day limit.
    FromDate.SelectedValue = startDate
    ToDate.SelectedValue = startDate.AddDays(7)

  End Sub

  ' We need to get a site list from the database. This will run when the page loads
  ' to give something for the control to display and allow the user to interact with it
  Private Sub HolidayReports_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    ' Select the first site in the list
    SiteComboBox.SelectedIndex = 0

    ' Preferred is null safety here. When this combobox is commented out in the xaml, every
    ' load of this page's code would go into the preferred site report and fail on the null
    ' value.
    If Not ReportComboBox Is Nothing Then

      ' Select the first report on the list
      ReportComboBox.SelectedIndex = 0

    End If

    ' When the page loads, set the focus to the Run Report button. We do this so the user going on the page, using the mouse to select a report type (which has
    ' a slow sanity check for 12233), and then clicking the Run Report button can still do so without executing a tab on the page in order to give the sanity
    ' check time to run and optionally pop the selected date window with a current date
    RunReportButton.Focus()

  End Sub

  Private Sub HolidayGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles HolidayGridView.Loaded

    ' As we change selection modes, deselect any possibly selected holidays
    HolidayGridView.CanUserSelect = False

  End Sub

  ' When the user selects a report, this block of code and the ones that follow it react regardless of any other changes
  ' made on the screen so the page remains consistent and in its proper fault-safe state
  Private Sub ReportComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ReportComboBox.SelectionChanged

    ' Check the ReportsComboBox -before everything else- since it's the primary component against which all other decisions on this page
    ' are based.
    If ReportComboBox Is Nothing Then Exit Sub

    ' As we change selection modes, uncheck the IncludePastHolidays checkbox if necessary
    ' Make sure if another report option is selected, and IncludePastHolidays is checked
    ' by the end user - set it to false, since it has no purpose and should be turned off
    If IncludePastHolidays IsNot Nothing Then

      ' Any report other than index 0 clears the past holidays box when it is chosen.
      If ReportComboBox.SelectedIndex > 0 AndAlso IncludePastHolidays.IsChecked Then

        IncludePastHolidays.IsChecked = False

      End If

    End If

    ' As we change report types, add or subtract the technical ability in the user interface underneath
    ' to select a holiday or multiple holidays from the grid
    If HolidayGridView Is Nothing Then Exit Sub
    ' Clear any selection from the previous report type so it cannot become report parameters.
    HolidayGridView.UnselectAll()

    ' Only report 1 lets the user pick rows. Report 2 fills the selection from the dates.
    If ReportComboBox.SelectedIndex = 1 Then

      HolidayGridView.CanUserSelect = True

    Else

      HolidayGridView.CanUserSelect = False

    End If

    ' These handlers can run before every named control is assigned, so they leave quietly instead
    ' of throwing.
    If FromDate Is Nothing Then Exit Sub
    If ToDate Is Nothing Then Exit Sub
    If ReportComboBox.SelectedIndex = 2 Then

      GetHolidaysInSelectedDateRange()

    End If

  End Sub

  ''' <summary>
  ''' Date changes only matter to report 2, whose selection must follow the pickers.
  ''' </summary>
  Private Sub FromDate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FromDate.SelectionChanged

    If ReportComboBox Is Nothing OrElse FromDate Is Nothing OrElse ToDate Is Nothing Then Exit Sub

    If ReportComboBox.SelectedIndex = 2 Then

      GetHolidaysInSelectedDateRange()

    End If

  End Sub

  Private Sub ToDate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ToDate.SelectionChanged

    If ReportComboBox Is Nothing OrElse FromDate Is Nothing OrElse ToDate Is Nothing Then Exit Sub

    If ReportComboBox.SelectedIndex = 2 Then

      GetHolidaysInSelectedDateRange()

    End If

  End Sub

  ''' <summary>
  ''' This replaces the grid selection with every listed holiday whose upcoming date falls within
  ''' the picked range.
  ''' </summary>
  Private Sub GetHolidaysInSelectedDateRange()

    HolidayGridView.UnselectAll()

    ' When the user changes the report type / from date / or to date, see if any holidays exist in the selected window
    ' For that, loop through the holidays in the date range and select them all
    For Each holiday As SiteHoliday In HolidayGridView.Items

      ' Both bounds are inclusive. If the holiday has no upcoming date, or either picker is empty,
      ' the nullable comparison gives Nothing and the holiday is left unselected.
      If holiday.Holiday.UpcomingDate >= FromDate.SelectedDate _
      AndAlso holiday.Holiday.UpcomingDate <= ToDate.SelectedDate Then

        HolidayGridView.SelectedItems.Add(holiday)

      End If

    Next

  End Sub

  ' Run the report
  Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

    ' If there isn't a connection, get out of here
    If Not DatabaseState.CanConnect Then

      ' The report will not run because the application is unable to communicate with the database
      MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

      Exit Sub

    End If

    ' Only a lost connection is caught here, since the connection can drop after the check above.
    ' Any other exception propagates.
    Try

      ' The text for the title for message box errors this page's reports creates
      Dim messageBoxTitle As String = ResourceTools.LocalizationExtension.GetResource("HolidayReports", Nothing)

      ' To run any of these, the user must be allowed to run reports or to view holidays
      If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") _
      AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Holidays") Then

        ' Let the user know why they can't run the report
        Dim errorMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), messageBoxTitle)
        MessageBox.Show(errorMessage, messageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)

        Exit Sub

      End If

      ' Fail out of here if specific parameters are not chosen
      If SiteComboBox.SelectedItem Is Nothing Then Exit Sub

      ' The site list must hold Site objects, or this cast throws.
      Dim selectedSite As Site = CType(SiteComboBox.SelectedItem, Site)
      Dim selectedReportAction As Integer = ReportComboBox.SelectedIndex

      ' By declaring it here, it's null-safe for default, null String.Empty
      Dim selectedReportParameters As New List(Of Guid)

      Select Case selectedReportAction
      ' System Management
        Case 0

        ' The upcoming holidays report    
        Case 1

          ' If there are no selected holidays, their date is in the past, or there is more than 1 selected then a single holiday is not selected
          Dim noUpcomingHoliday As Boolean = False

          ' Create the holiday list and add the holidays top this array
          For Each holiday As SiteHoliday In HolidayGridView.SelectedItems

            ' If the holiday is not an upcoming holiday then mark its presence
            If holiday.Holiday.UpcomingDate Is Nothing Then

              ' Holidays with no upcoming date are dropped and only reported when nothing else is
              ' left, so selecting one such holiday and one upcoming holiday runs on the upcoming
              ' one alone.
              noUpcomingHoliday = True

            Else

              selectedReportParameters.Add(holiday.Holiday.ID)

            End If

          Next

          ' If the list is empty, there are no holidays in the future, then tell the user
          If selectedReportParameters.Count = 0 Then

            ' This tells apart a selection holding only holidays without an upcoming date from an
            ' empty selection.
            If noUpcomingHoliday = True Then

              ' The first error with any live counts in the future has not yet posted, so post it
              MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("PleaseSelectedAnUpcomingHoliday", Nothing), messageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)


            Else

              ' The second error where no items at all are selected
              MessageBox.Show(Utils.GetResource("PleaseSelectHoliday"), messageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)

            End If

            Exit Sub

          End If

          ' This report takes exactly one holiday, so several upcoming holidays send the user to
          ' the date range report.
          If selectedReportParameters.Count > 1 Then

            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("PleaseSelectDateRangeReport", Nothing), messageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub

          End If

        ' Report for upcoming holidays within a given range
        Case 2

          ' Add in validation to make sure that the fromDate is not grater than the toDate
          If FromDate.SelectedDate > ToDate.SelectedDate Then

            ' The first error where the user incorrectly selects the TO DATE field
            MessageBox.Show(Utils.GetResource("FromDateGreaterThanToDate"), messageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)

            ' If either picker is empty, this comparison is Nothing and the run goes on.
            Exit Sub

          End If

          ' Validation to ensure that the report cannot be run if the number of days exceeds 4 weeks
          ' Because the SelectedDate property exposes a nullable object, need to set a test value
          ' here in case the date value itself is not populated
          If CType(ToDate.SelectedValue - FromDate.SelectedValue, TimeSpan?) > TimeSpan.FromDays(28) Then

            ' The second error where the user incorrectly selects the TO DATE field
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("ReportDateRangeIsGreaterThan4Weeks", Nothing), messageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            ' This check is inclusive, so a span of exactly 28 days, from midnight to midnight 28
            ' days later, passes and one minute more is rejected. If either picker is empty, the
            ' difference is Nothing and the check does not fire.
            Exit Sub

          End If

          ' Recompute the selection from the current dates before reading it, so the parameters
          ' match the pickers and nothing picked by hand carries over.
          GetHolidaysInSelectedDateRange()

          ' Create the holiday list and add the holidays top this array
          For Each holiday As SiteHoliday In HolidayGridView.SelectedItems
            ' The IDs of the selected holidays are the parameters of report 2.
            selectedReportParameters.Add(holiday.Holiday.ID)

          Next

          ' If the list is empty, there are no holidays in the month range, then tell the user
          If selectedReportParameters.Count = 0 Then

            ' The fourth error is where there are no holidays in the selected date range on 
            ' Case 2. We post this error message out here in case the date range is valid, butthe holiday
            ' list is empty to reflect that problem
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("ThereAreNoHolidaysInSelectedDateRange", Nothing), messageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub

          End If

        ' This covers index -1 when no report is chosen, and any index above 2. The run ends
        ' without a message.
        Case Else
          Exit Sub

      End Select

      ' Everything has been set, run the report
      Dim reportPopup As ValvivioDialogWindow = New ValvivioDialogWindow
      reportPopup.Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
      ' Report 0 receives an empty list. The checkbox states go through as nullable values.
      reportPopup.Content = New ReportViewerPage(selectedReportAction, selectedSite, selectedReportParameters, IncludePastHolidays.IsChecked, IncludeNA.IsChecked)
      reportPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner
      reportPopup.WindowState = WindowState.Maximized
      ' This blocks until the viewer is closed.
      reportPopup.ShowDialog()

    Catch ex As ValvivioDatabaseConnectionLostException

      ' In case the error is unhandled until now, the second task is to notify the user
      MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

    End Try


  End Sub

End Class
