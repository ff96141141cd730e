' Lets the user pick sites, entry and exit readers and a time window, then opens a door in/out
' summary report for that selection in a maximised modal viewer. Selecting sites reloads the two
' reader grids, and the three period radio buttons reset the date and time pickers to a whole-day
' default. The run button first checks connection, permission and selection counts. It then turns
' the active period mode into a From/To pair and passes the site IDs, the reader IDs and both
' dates to the report viewer page.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports Telerik.Windows.Controls

Public Class DoorInOutSummaryReport

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Each time picker gets its own CultureInfo, built from the current culture's name, so the
        ' 12-hour pattern with seconds applies only to that picker.
        FromTime.Culture = New CultureInfo(Thread.CurrentThread.CurrentCulture.ToString)
        FromTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"

        ToTime.Culture = New CultureInfo(Thread.CurrentThread.CurrentCulture.ToString)
        ToTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"

        '' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub DoorInOutSummaryReport_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Calling UnselectAll and then SelectAll raises SelectionChanged, so the reader grids are
        ' cleared and then filled for every site before the user acts.
        ReportTabControl.SelectedIndex = 0
        SiteGridView.UnselectAll()
        SiteGridView.SelectAll()
        DateRangeRadioButton.IsChecked = True
        ' Checking the radio button only raises Checked if it was unchecked, so the dates are
        ' reset explicitly as well.
        ResetReportDates()

        RunReportButton.Focus()
    End Sub

    Private Sub SiteGridView_SelectionChanged(ByVal sender As System.Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        'Reset the Readers
        ReaderInGridView.ItemsSource = Nothing
        ' Both reader grids are emptied first so readers from the previous site selection never
        ' remain, including when the selection becomes empty.
        ReaderOutGridView.ItemsSource = Nothing
        If SiteGridView.SelectedItems.Count = 0 Then Exit Sub
        Using New WaitCursor
            'Get the Selected Site IDs
            Dim lstAllSiteIDs As New List(Of Guid)
            For Each Site As Site In SiteGridView.SelectedItems
                lstAllSiteIDs.Add(Site.ID)
            Next

            'Then repopulate the Readers
            Dim dtAllReaders = CreateReport.GetReaders("CumulativeHoursReport", lstAllSiteIDs)

            ' The reader table splits on its Direction column, with 0 going to the In grid and 1
            ' to the Out grid; Select returns arrays of DataRow, which RunReportButton_Click reads
            ' by their ID column.
            ReaderInGridView.ItemsSource = dtAllReaders.Select("Direction = 0")
            ReaderOutGridView.ItemsSource = dtAllReaders.Select("Direction = 1")
        End Using

    End Sub

    Private Sub DateRangeRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DateRangeRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub OneDayRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OneDayRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub LastDaysRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LastDaysRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub DayPicker_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles DayPicker.TextChanged
        Dim editedText As Text.StringBuilder = New Text.StringBuilder()
        Dim selectionStart As Integer = DayPicker.SelectionStart
        Dim charIndex As Integer = 0

        ' Keeps only digits and moves the caret left once for each non-digit that sat before it.
        ' For example, in "1a2" with the caret at 2, the 'a' at index 1 lies before the caret, so
        ' the text becomes "12" with the caret at 1.
        For Each charEntered As Char In DayPicker.Text
            If Char.IsDigit(charEntered) Then
                editedText.Append(charEntered)
            ElseIf DayPicker.SelectionStart > charIndex Then
                ' Moves the cursor behind the digit that was auto-removed.
                selectionStart = selectionStart - 1
            End If
            charIndex += 1
        Next

        ' The text is only reassigned when something was removed, because setting it raises
        ' TextChanged again; the second pass finds only digits and stops.
        If Not (editedText.ToString = DayPicker.Text) Then
            DayPicker.Text = editedText.ToString
            DayPicker.SelectionStart = selectionStart
        End If
    End Sub

    Private Sub ResetReportDates()
        ' Checked events on the radio buttons can fire while the XAML is still loading, before
        ' these controls are assigned, so the reset waits until all five exist.
        If Me.DayPicker Is Nothing Then Exit Sub
        If Me.FromDateTime Is Nothing Then Exit Sub
        If Me.ToDateTime Is Nothing Then Exit Sub
        If Me.FromTime Is Nothing Then Exit Sub
        If Me.ToTime Is Nothing Then Exit Sub

        Me.FromDateTime.IsEnabled = True
        Me.ToDateTime.IsEnabled = True

        ' The number of days is reset to 1; the Integer is converted to the text "1".
        Me.DayPicker.Text = 1

        FromDateTime.SelectedValue = Now
        ToDateTime.SelectedValue = Now
        ' Date.Parse of a time-only string yields today at that time, so the default window covers
        ' the full day from 00:00:00 to 23:59:59.
        FromTime.SelectedValue = Date.Parse("00:00:00")
        ToTime.SelectedValue = Date.Parse("23:59:59")
    End Sub

    Private Function ParametersCorrect() As Boolean
        ' The checks run in order and stop at the first failure, so the user sees one message at a
        ' time, starting with the database connection.
        If DatabaseState.CanConnect = False Then
            DisplayDatabaseConnectionRunFailMessage()
            Return False
        End If

        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") = False Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
            Return False
        End If

        If SiteGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
            Return False
        End If

        ' At least one In reader and one Out reader must be chosen.
        If ReaderInGridView.SelectedItems.Count = 0 OrElse ReaderOutGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectInAndOutReader", Nothing), Me.Title)
            Return False
        End If

        Dim totalParameters = SiteGridView.SelectedItems.Count + ReaderInGridView.SelectedItems.Count + ReaderOutGridView.SelectedItems.Count
        ' Sites, In readers and Out readers are counted together. For example, 1500 sites, 300 In
        ' readers and 250 Out readers give 2050, which is rejected.
        If totalParameters > 2000 Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("ReportParametersWarning", Nothing), totalParameters), Me.Title)
            Return False
        End If

        Return True
    End Function

    Private Sub RunReportButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        ' Any failed precondition has already shown its own message, so the handler returns
        ' without one.
        If Not ParametersCorrect() Then Exit Sub

        Try
            'Validate a few properties here depending on Report type
            Dim dtFrom As Date
            Dim dtTo As Date

            ' The first checked radio button picks how the From/To pair is built; with none
            ' checked, Case Else returns without a message.
            Select Case True
                Case DateRangeRadioButton.IsChecked
                    If FromDateTime.SelectedDate Is Nothing OrElse _
                            ToDateTime.SelectedDate Is Nothing OrElse _
                            FromTime.SelectedTime Is Nothing OrElse _
                            ToTime.SelectedTime Is Nothing Then
                        DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Me.Title)
                        Exit Sub
                    End If

                    'Get the From Date
                    dtFrom = New Date(FromDateTime.SelectedDate.Value.Year, _
                                      FromDateTime.SelectedDate.Value.Month, _
                                      FromDateTime.SelectedDate.Value.Day, _
                                      FromTime.SelectedTime.Value.Hours, _
                                      FromTime.SelectedTime.Value.Minutes, _
                                      FromTime.SelectedTime.Value.Seconds)

                    'Get the To Date
                    dtTo = New Date(ToDateTime.SelectedDate.Value.Year, _
                                    ToDateTime.SelectedDate.Value.Month, _
                                    ToDateTime.SelectedDate.Value.Day, _
                                    ToTime.SelectedTime.Value.Hours, _
                                    ToTime.SelectedTime.Value.Minutes, _
                                    ToTime.SelectedTime.Value.Seconds)

                Case LastDaysRadioButton.IsChecked
                    If DayPicker.Text.ToString.Length = 0 Then
                        DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Me.Title)
                        Exit Sub
                    End If

                    If FromTime.SelectedTime Is Nothing OrElse ToTime.SelectedTime Is Nothing Then
                        DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Me.Title)
                        Exit Sub
                    End If

                    'Get the From Date
                    Dim dayCount As Integer
                    ' The upper bound keeps Now.AddDays(-dayCount) from going below Date.MinValue,
                    ' and a failed parse is reported with the same message as an empty field.
                    If Not Integer.TryParse(DayPicker.Text, dayCount) OrElse dayCount > (Now - Date.MinValue).Days Then
                        DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Me.Title)
                        Exit Sub
                    End If
                    ' For example, 7 days on the 10th gives a From of the 3rd at the From time and
                    ' a To of the 10th at the To time, whatever the current time of day.
                    Dim LastXDaysDate = Now.AddDays(-dayCount)
                    dtFrom = New Date(LastXDaysDate.Year, LastXDaysDate.Month, LastXDaysDate.Day, _
                                      FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)

                    'Get the To Date
                    dtTo = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, _
                                    ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)

                ' In one-day mode, both ends are built from the From date, so the range stays
                ' within one calendar day from the From time to the To time.
                Case OneDayRadioButton.IsChecked

                    If FromDateTime.SelectedDate Is Nothing OrElse _
                                    ToDateTime.SelectedDate Is Nothing OrElse _
                                    FromTime.SelectedTime Is Nothing OrElse _
                                    ToTime.SelectedTime Is Nothing Then
                        DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Me.Title)
                        Exit Sub
                    End If

                    'Get the From Date
                    dtFrom = New Date(FromDateTime.SelectedDate.Value.Year, _
                                      FromDateTime.SelectedDate.Value.Month, _
                                      FromDateTime.SelectedDate.Value.Day, _
                                      FromTime.SelectedTime.Value.Hours, _
                                      FromTime.SelectedTime.Value.Minutes, _
                                      FromTime.SelectedTime.Value.Seconds)

                    'Get the To Date
                    dtTo = New Date(FromDateTime.SelectedDate.Value.Year, _
                                    FromDateTime.SelectedDate.Value.Month, _
                                    FromDateTime.SelectedDate.Value.Day, _
                                    ToTime.SelectedTime.Value.Hours, _
                                    ToTime.SelectedTime.Value.Minutes, _
                                    ToTime.SelectedTime.Value.Seconds)
                Case Else
                    Exit Sub
            End Select

            'Validate the From and To dates
            If dtFrom > dtTo Then
                DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Me.Title)
                Exit Sub
            End If

            Dim lstSiteIDs As New List(Of Guid)
            For Each Site As Site In SiteGridView.SelectedItems
                lstSiteIDs.Add(Site.ID)
            Next

            ' In and Out reader IDs go into one list, In readers first, because the viewer page
            ' takes a single reader list.
            Dim lstReaderIDs As New List(Of Guid)
            For Each row As DataRow In ReaderInGridView.SelectedItems
                lstReaderIDs.Add(row("ID"))
            Next
            For Each row As DataRow In ReaderOutGridView.SelectedItems
                lstReaderIDs.Add(row("ID"))
            Next

            'Open the ReportViewer dialog
            Dim dialog As New ValvivioDialogWindow
            dialog.Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            dialog.Content = New ReportViewerPage(lstSiteIDs, lstReaderIDs, dtFrom, dtTo)
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            dialog.WindowState = WindowState.Maximized
            ' ShowDialog blocks until the viewer closes, so the report runs as a modal step.
            dialog.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try

    End Sub

End Class
