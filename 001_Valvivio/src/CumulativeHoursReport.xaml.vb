' Drives a cumulative-hours report screen where the user picks sites, readers, people and a date
' range, then either opens the report in a maximized dialog or exports it to a CSV file. Selecting
' sites reloads the in and out reader grids from CreateReport and re-runs the people search for
' those sites. Changes to the shared SearchCriteria resource are debounced by a 400 ms timer
' before the people grid is searched again, and IsLoading stops that timer while Loaded resets the
' filters. Running and exporting both gather IDs from the grids' current selections and pass them
' with StartReport and EndReport to the report layer.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class CumulativeHoursReport
    Implements INotifyPropertyChanged

#Region " Private Variables "

    ''' <summary>
    ''' Set only around ClearFilters in the Loaded handler so the PropertyChanged events raised by
    ''' clearing do not start a delayed search; Loaded searches directly instead.
    ''' </summary>
    Private IsLoading As Boolean

#End Region

#Region " Properties "

    ''' <summary>
    ''' Nothing while no search is pending; FilterPropertyChanged creates it and WaitTimerElapsed
    ''' disposes it and resets it to Nothing on the UI thread.
    ''' </summary>
    Protected WithEvents WaitTimer As Timers.Timer
    ''' <summary>
    ''' Used for the settings text, the report viewer, the export query and the CSV file name.
    ''' </summary>
    Private StartReport As DateTime
    Private EndReport As DateTime

#End Region

#Region " Events "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " New "

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        FromTime.Culture = New Globalization.CultureInfo(Threading.Thread.CurrentThread.CurrentCulture.ToString)
        ' Each picker gets its own CultureInfo built from the current culture's name, so changing
        ' ShortTimePattern touches only that picker and not the thread culture; "hh:mm:ss tt" is a
        ' 12-hour clock with seconds and an AM/PM designator.
        FromTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"
        ToTime.Culture = New Globalization.CultureInfo(Threading.Thread.CurrentThread.CurrentCulture.ToString)
        ToTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"

        ' Setup the event handler for Filter Properties Changing
        Dim SearchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        ' The handler is attached once here; if the resource is missing, filter edits never
        ' trigger a search.
        If SearchCriteria IsNot Nothing Then
            AddHandler SearchCriteria.PropertyChanged, AddressOf FilterPropertyChanged
        End If

    End Sub

#End Region

#Region " Form Functions "

    Private Sub CumulativeHoursReport_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ReportTabControl.SelectedIndex = 0

        ' Unselecting and then selecting all forces SelectionChanged even when every site was
        ' already selected, so the reader grids and people search cover all sites.
        SiteGridView.UnselectAll()
        SiteGridView.SelectAll()

        ' ClearFilters raises PropertyChanged on the criteria; IsLoading makes
        ' FilterPropertyChanged ignore those events.
        IsLoading = True
        ClearFilters()
        IsLoading = False
        ' Refreshing the view runs PersonType_Filter again so the person type list matches the
        ' current principal's roles.
        CType(sender.FindResource("FilteredPersonTypeCVS"), CollectionViewSource).View.Refresh()

        SearchPeople()

        ' Setup the report settings
        ShowPhotosCheckBox.IsChecked = False

        ' If the button is already checked, no Checked event fires, so ResetReportDates is also
        ' called directly to set the defaults either way.
        DateRangeRadioButton.IsChecked = True
        ResetReportDates()

        RunReportButton.Focus()
    End Sub

    Private Sub SiteGridView_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        ' The dependent grids are cleared first so they stay empty when the selection drops to
        ' zero sites.
        ReaderInGridView.ItemsSource = Nothing
        ReaderOutGridView.ItemsSource = Nothing
        PeopleGridView.ItemsSource = Nothing

        If SiteGridView.SelectedItems.Count = 0 Then
            Return
        End If

        Using New WaitCursor
            Dim SelectedSiteIDs As New List(Of Guid)
            For Each Site As Site In SiteGridView.SelectedItems
                SelectedSiteIDs.Add(Site.ID)
            Next
            Dim Readers As DataTable = CreateReport.GetReaders("CumulativeHoursReport", SelectedSiteIDs)

            ' DataTable.Select returns DataRow arrays, so the reader grids hold DataRow items; the
            ' run and export handlers read their "ID" and "Name" columns.
            ReaderInGridView.ItemsSource = Readers.Select("Direction = 0") 'Read In
            ReaderOutGridView.ItemsSource = Readers.Select("Direction = 1") 'Read Out
        End Using

        ' Guards against the handler running before the people grid exists.
        If PeopleGridView IsNot Nothing Then
            SearchPeople()
        End If

    End Sub

    Private Sub PeopleGridView_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PeopleGridView.Loaded
        ' The people grid starts with nothing selected each time it loads.
        PeopleGridView.UnselectAll()
    End Sub

    Private Sub FilterPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Ignore the event if properties changed when the screen is loading
        If IsLoading = True Then
            Exit Sub
        End If

        ' The first change creates a one-shot 400 ms timer and each later change restarts it, so
        ' the search runs 400 ms after the last change; changes at 0, 100 and 200 ms lead to one
        ' search at about 600 ms.
        If WaitTimer Is Nothing Then
            'Setup the Timer to wait and search after the user stops typing
            WaitTimer = New Timers.Timer(400)
            AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
            ' Enabled is set between BeginInit and EndInit, and AutoReset False makes Elapsed fire
            ' once instead of repeating.
            WaitTimer.BeginInit()
            WaitTimer.AutoReset = False
            WaitTimer.Enabled = True
            WaitTimer.EndInit()
        Else
            WaitTimer.Stop()
            WaitTimer.Start()
        End If
    End Sub

    Private Sub WaitTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Timers.Timer raises Elapsed on a thread-pool thread, so the timer cleanup and the
        ' search that touches the grids are marshalled to the UI thread.
        Dispatcher.BeginInvoke(Sub()
                                   ' Tearing the timer down and setting it to Nothing sends the
                                   ' next filter change into the create branch of
                                   ' FilterPropertyChanged.
                                   If WaitTimer IsNot Nothing Then
                                       WaitTimer.Stop()
                                       RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
                                       WaitTimer.Close()
                                       WaitTimer.Dispose()
                                       WaitTimer = Nothing
                                   End If

                                   SearchPeople()
                               End Sub)
    End Sub

    Private Sub SearchPeople()
        ' The criteria object is the same resource the filter controls bind to; its SiteIDs are
        ' rebuilt from the site selection on every search.
        Dim SearchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If SearchCriteria Is Nothing Then
            Return
        End If

        ' With no sites selected, the people list is emptied and no query is made.
        If SiteGridView.SelectedItems.Count = 0 Then
            PeopleGridView.ItemsSource = Nothing
            Exit Sub
        End If

        Using New WaitCursor
            SearchCriteria.SiteIDs.Clear()
            For Each Site As Site In SiteGridView.SelectedItems
                SearchCriteria.SiteIDs.Add(Site.ID)
            Next

            Dim PersonList As List(Of Person) = CreateReport.GetReportPeople(SearchCriteria)
            PeopleGridView.ItemsSource = PersonList
        End Using
    End Sub

#End Region

#Region " Filter Functions "

    Private Sub ClearSearchButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearSearchButton.Click
        ClearFilters()
    End Sub

    Private Sub ClearFilters()
        Dim SearchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If SearchCriteria Is Nothing Then
            Return
        End If

        ' Both steps can raise PropertyChanged; outside loading, such as from the Clear button,
        ' this schedules a debounced search.
        SearchCriteria.ClearSearchCriteria()
        SearchCriteria.PersonType = Nothing
    End Sub

    Private Sub PersonType_Filter(sender As Object, e As FilterEventArgs)
        ' With a ValvivioPrincipal in the ViewVisitorsOnly role, only visitor types pass; a
        ' missing principal or any other role accepts every type.
        Dim CurrentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Users in the ViewVisitorsOnly role see only visitor person types. With no
        ' ValvivioPrincipal, every type is accepted.
        If CurrentPrincipal IsNot Nothing AndAlso CurrentPrincipal.IsInRole("ViewVisitorsOnly") AndAlso Not CType(e.Item, PersonType).IsVisitor Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

#End Region

#Region " Report Settings "

    Private Sub DateRangeRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DateRangeRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub OneDayRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OneDayRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub LastDaysRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LastDaysRadioButton.Checked
        ResetReportDates()
    End Sub

    ''' <summary>
    ''' Strips non-digits and keeps the caret in place. For example, in "1a2" with the caret at 3,
    ''' the 'a' at index 1 is before the caret (3 &gt; 1), so the text becomes "12" with the
    ''' caret at 2.
    ''' </summary>
    Private Sub DayPicker_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles DayPicker.TextChanged

        Dim AllowedText As New Text.StringBuilder
        Dim CursorPosition As Integer = DayPicker.SelectionStart
        Dim CharacterIndex As Integer = 0
        For Each TextCharactor As Char In DayPicker.Text
            If Char.IsDigit(TextCharactor) Then
                AllowedText.Append(TextCharactor)
            Else
                If DayPicker.SelectionStart > CharacterIndex Then
                    CursorPosition -= 1
                End If
            End If
            CharacterIndex += 1
        Next

        ' Text is reassigned only when something was stripped, because the assignment raises
        ' TextChanged again; that second pass finds only digits and stops.
        If AllowedText.ToString <> DayPicker.Text Then
            DayPicker.Text = AllowedText.ToString
            DayPicker.SelectionStart = CursorPosition
        End If

    End Sub

    Private Sub ResetReportDates()
        ' Checked handlers can run while the XAML is still creating the named controls, so the
        ' reset is skipped until all five exist.
        If DayPicker Is Nothing Then
            Exit Sub
        End If
        If FromDateTime Is Nothing Then
            Exit Sub
        End If
        If ToDateTime Is Nothing Then
            Exit Sub
        End If
        If FromTime Is Nothing Then
            Exit Sub
        End If
        If ToTime Is Nothing Then
            Exit Sub
        End If


        ' Every date mode resets to the same defaults: one day, today's date in both pickers, from
        ' 00:00:00 to 23:59:59.
        FromDateTime.IsEnabled = True
        ToDateTime.IsEnabled = True

        ' The integer 1 is converted to the string "1"; the TextChanged handler leaves it
        ' unchanged since it is all digits.
        DayPicker.Text = 1
        FromDateTime.SelectedValue = Now
        ToDateTime.SelectedValue = Now
        ' Parsing a time-only string gives today's date at that time.
        FromTime.SelectedValue = DateTime.Parse("00:00:00")
        ToTime.SelectedValue = DateTime.Parse("23:59:59")
    End Sub

#End Region

#Region " Export and Run Reports "

    Private Sub RunReportButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        Try
            ' Exit Try skips the report without showing a message here.
            If Not ParametersCorrect() Then
                Exit Try
            End If

            'Convert Sites / People / Readers to List
            Dim SelectedSiteIDs As New List(Of Guid)
            Dim SelectedSiteNames As New List(Of String)
            For Each Site As Site In SiteGridView.SelectedItems
                SelectedSiteIDs.Add(Site.ID)
                SelectedSiteNames.Add(Site.Name)
            Next

            Dim SelectedPeopleIDs As New List(Of Guid)
            Dim SelectedPeopleNames As New List(Of String)
            For Each Person As Person In PeopleGridView.SelectedItems
                ' People are de-duplicated by ID, and names are added only alongside new IDs so
                ' both lists stay in step.
                If Not SelectedPeopleIDs.Contains(Person.ID) Then
                    SelectedPeopleIDs.Add(Person.ID)
                    SelectedPeopleNames.Add(Person.Name)
                End If
            Next

            Dim SelectedReaderIDs As New List(Of Guid)
            Dim SelectedReaderInNames As New List(Of String)
            Dim SelectedReaderOutNames As New List(Of String)
            ' In and out readers come from separate Direction filters, so their IDs are simply
            ' appended into one list.
            For Each Reader As DataRow In ReaderInGridView.SelectedItems
                SelectedReaderIDs.Add(CType(Reader("ID"), Guid))
                SelectedReaderInNames.Add(CStr(Reader("Name")))
            Next
            For Each Reader As DataRow In ReaderOutGridView.SelectedItems
                SelectedReaderIDs.Add(CType(Reader("ID"), Guid))
                SelectedReaderOutNames.Add(CStr(Reader("Name")))
            Next

            ' Setup the report settings friendly text
            Dim ReportSettings As New Text.StringBuilder
            ' IsChecked is a nullable Boolean; an unset value counts as False here, so no settings
            ' text is built.
            If IncludeReportSettingsCheckBox.IsChecked Then
                ReportSettings.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Sites"), String.Join(", ", SelectedSiteNames)))
                ReportSettings.AppendLine(String.Format("{0}: {1} {2} {3}", Utils.GetResource("DateRange"), StartReport, Utils.GetResource("To1").ToLower, EndReport))

                ReportSettings.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedPeople"), String.Join(", ", SelectedPeopleNames)))

                ReportSettings.AppendLine(String.Format("{0} ({1}): {2}", Utils.GetResource("SelectedReaders"), ResourceTools.LocalizationExtension.GetResource("DirectionIn", Nothing), String.Join(", ", SelectedReaderInNames)))
                ReportSettings.AppendLine(String.Format("{0} ({1}): {2}", Utils.GetResource("SelectedReaders"), ResourceTools.LocalizationExtension.GetResource("DirectionOut", Nothing), String.Join(", ", SelectedReaderOutNames)))
            End If
            Dim ReportSettingsText As String = ReportSettings.ToString

            ' Run the Report
            Dim ReportWindow As New ValvivioDialogWindow
            ' The title is cast with CStr, while the settings lines pass the localization result
            ' straight to String.Format.
            ReportWindow.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            ReportWindow.Content = New ReportViewerPage(SelectedSiteIDs, SelectedPeopleIDs, SelectedReaderIDs, StartReport, EndReport, IncludeReportSettingsCheckBox.IsChecked, ReportSettingsText)
            ReportWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            ReportWindow.WindowState = System.Windows.WindowState.Maximized
            ' ShowDialog blocks until the viewer closes; only a lost database connection is caught
            ' below, and other exceptions propagate out of the handler.
            ReportWindow.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub ExportReportButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExportReportButton.Click
        ' Unlike the run handler, the parameter check sits outside the Try, so it is not covered
        ' by the connection-lost handler.
        If Not ParametersCorrect() Then
            Exit Sub
        End If

        Try
            'Convert Sites / People / Readers to List
            Dim SelectedSiteIDs As New List(Of Guid)
            For Each Site As Site In SiteGridView.SelectedItems
                SelectedSiteIDs.Add(Site.ID)
            Next

            Dim SelectedPeopleIDs As New List(Of Guid)
            For Each Person As Person In PeopleGridView.SelectedItems
                If Not SelectedPeopleIDs.Contains(Person.ID) Then
                    SelectedPeopleIDs.Add(Person.ID)
                End If
            Next

            Dim SelectedReaderIDs As New List(Of Guid)
            For Each Reader As DataRow In ReaderInGridView.SelectedItems
                SelectedReaderIDs.Add(CType(Reader("ID"), Guid))
            Next
            For Each Reader As DataRow In ReaderOutGridView.SelectedItems
                SelectedReaderIDs.Add(CType(Reader("ID"), Guid))
            Next

            ' The same selections as the run handler are gathered, without names; a Nothing result
            ' ends the export silently.
            Dim ResultsDataSet As DataSet = CreateReport.CumulativeHours(SelectedSiteIDs, SelectedPeopleIDs, SelectedReaderIDs, StartReport, EndReport)
            If ResultsDataSet Is Nothing Then
                ' This report does not export data
                Exit Sub
            End If

            Try

                ' Exports go to a folder named after this window's Title under My Documents,
                ' created on first use.
                Dim FolderNameAndPath As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Title)
                If Not IO.Directory.Exists(FolderNameAndPath) Then
                    IO.Directory.CreateDirectory(FolderNameAndPath)
                End If

                ' The file name is the folder, Title, the lowercased "From" text, the start date
                ' as yyyy-MM-dd, the lowercased "To1" text and the end date, ending in .csv; the
                ' same range on a later export reuses the same name.
                Dim FileNameAndPath As String = String.Format("{0} {1} {2} {3} {4} {5}.csv", FolderNameAndPath, Title, ResourceTools.LocalizationExtension.GetResource("From", Nothing).ToLower, StartReport.ToString("yyyy-MM-dd"), ResourceTools.LocalizationExtension.GetResource("To1", Nothing).ToLower, EndReport.ToString("yyyy-MM-dd"))
                ' This StreamWriter constructor overwrites any existing file at the path.
                Using StreamWriter As New IO.StreamWriter(FileNameAndPath)
                    DataTableWriter.WriteDataTable(ResultsDataSet.Tables("CumulativeHours"), StreamWriter, True)
                End Using

                ' Open the file
                Diagnostics.Process.Start(FileNameAndPath)
            Catch ex As Exception
                ' File and folder errors are reported as an export error, while a lost connection
                ' from CumulativeHours reaches the outer Catch.
                HelperFunctions.DisplayExceptionMessage(CStr(ResourceTools.LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing)), Title, ex)
            End Try

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

#End Region


End Class
