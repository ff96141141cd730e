' A WPF window lets the user narrow a people search, pick people in a grid, and either view a
' people report or export it to CSV. Each change to the shared search-criteria resource restarts a
' 400 ms one-shot timer; when it elapses, the search is marshalled to the Dispatcher and its
' results replace the grid's items. Loaded resets the report options and filters under the
' IsLoading flag, then searches directly. Both report buttons run the same checks in
' ParametersCorrect, then turn the grid selection and the site combo box into person IDs and site
' arguments.
Imports Telerik.Windows.Controls.GridView
Imports System.ComponentModel
Imports Telerik.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class PeopleInformationReport
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' True only while Loaded calls ClearFilters, so the criteria changes made by that reset don't
    ''' start the debounce timer.
    ''' </summary>
    Private IsLoading As Boolean
    ''' <summary>
    ''' Nothing when no countdown is pending. The first filter change creates it, and the Dispatcher
    ''' callback after it elapses sets it back to Nothing.
    ''' </summary>
    Protected WithEvents waitTimer As Timers.Timer

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erhforderlich.
        InitializeComponent()

        ' Die InitializeComponent-Anweisung nach Aufrufanweisungen auflisten.
        Dim filterCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        ' Without this resource no filter edit ever triggers a search; only Loaded searches.
        If filterCriteria IsNot Nothing Then
            AddHandler filterCriteria.PropertyChanged, New PropertyChangedEventHandler(AddressOf FilterPropertyChanged)
        End If
    End Sub

#Region "Events"

    ''' <summary>
    ''' Loaded event handler.
    ''' </summary>
    Private Sub PeopleInformationReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Every load starts from a list report with no optional fields, picture, comments or
        ' photos.
        IncludeOptionalFields.IsChecked = False
        IncludePicture.IsChecked = False
        IncludeComments.IsChecked = False
        PrintListRadioButton.IsChecked = True
        ShowPhotosCheckBox.IsChecked = False
        IsLoading = True
        ClearFilters()
        IsLoading = False
        ' Re-runs the filter of the person-type view, so its items are re-checked against the
        ' current principal.
        CType(sender.FindResource("FilteredPersonTypeCVS"), CollectionViewSource).View.Refresh()

        ' Needed because the reset above was kept away from the timer.
        SearchPeople()

        RunReportButton.Focus()
    End Sub


    Private Sub PeopleGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles PeopleGridView.Loaded
        ' Starts with no selection, so Run and Export ask the user to pick people rather than
        ' reporting an automatic selection.
        PeopleGridView.UnselectAll()
    End Sub

    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If IsLoading Then
            Exit Sub
        End If
        ' Start or Restart timer with every filter change.  This way, if the timer has not elapsed before another filter change
        ' only the last filter change triggers Refresh 400 ms after the last filter change.
        If waitTimer Is Nothing Then
            ' AutoReset is False, so each countdown fires once. Edits at 0, 150 and 300 ms each
            ' restart the full 400 ms, giving one search at about 700 ms.
            waitTimer = New Timers.Timer(400)
            AddHandler waitTimer.Elapsed, AddressOf WaitTimerElapsed
            waitTimer.BeginInit()
            waitTimer.AutoReset = False
            waitTimer.Enabled = True
            waitTimer.EndInit()
        Else
            ' Stop then Start restarts the countdown from zero. This runs on the UI thread, as
            ' does the teardown in WaitTimerElapsed, so the two never touch waitTimer at the same
            ' time.
            waitTimer.Stop()
            waitTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Elapsed event of the timer used to delay filter refresh
    ''' </summary>
    Private Sub WaitTimerElapsed(sender As Object, e As Timers.ElapsedEventArgs)
        ' Elapsed runs on a thread-pool thread, so the timer teardown and SearchPeople are
        ' marshalled to the Dispatcher, where filter changes also touch the timer. A countdown
        ' restarted in the meantime leaves the timer enabled, and its own Elapsed runs the search.
        ' Setting waitTimer to Nothing makes the next filter change build a fresh timer.
        Dim elapsedTimer = TryCast(sender, Timers.Timer)
        Me.Dispatcher.BeginInvoke(Sub()
                                      If elapsedTimer IsNot Nothing AndAlso elapsedTimer Is waitTimer AndAlso Not elapsedTimer.Enabled Then
                                          waitTimer.Stop()
                                          RemoveHandler waitTimer.Elapsed, AddressOf WaitTimerElapsed
                                          waitTimer.Close()
                                          waitTimer.Dispose()
                                          waitTimer = Nothing
                                          ' Runs after teardown, so a filter change raised during
                                          ' the search builds a new timer instead of restarting
                                          ' the disposed one.
                                          SearchPeople()
                                      End If
                                  End Sub)
    End Sub


    ''' <summary>
    ''' Copies the "no site" choice (combo box index 1) into the criteria before querying, then
    ''' replaces the grid's items with the result.
    ''' </summary>
    Private Sub SearchPeople()
        Dim searchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria Is Nothing Then Exit Sub
        If SiteFilterComboBox.SelectedIndex = 1 Then
            searchCriteria.NoSite = True
        Else
            searchCriteria.NoSite = False
        End If
        Dim people = CreateReport.GetPeople(searchCriteria)
        PeopleGridView.ItemsSource = people
    End Sub

    Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click
        ClearFilters()
    End Sub

    ''' <summary>
    ''' Index 0 is the entry that constrains neither site nor "no site". Outside Loaded, any
    ''' notifications these resets raise go through the same debounce as user edits.
    ''' </summary>
    Private Sub ClearFilters()
        SiteFilterComboBox.SelectedIndex = 0
        Dim searchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria Is Nothing Then Exit Sub
        searchCriteria.ClearSearchCriteria()
        searchCriteria.PersonType = Nothing
    End Sub

#End Region

#Region "Methods"
    Private Sub PersonType_Filter(sender As Object, e As FilterEventArgs)
        Dim principal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Users in the ViewVisitorsOnly role see only visitor person types. With no
        ' ValvivioPrincipal, every type is shown.
        If principal IsNot Nothing AndAlso principal.IsInRole("ViewVisitorsOnly") AndAlso Not CType(e.Item, PersonType).IsVisitor Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

    ''' <summary>
    ''' The checks run in order: database reachable, then either role CanRunReports or View-People,
    ''' then at least one selected person, then size limits that apply only to the detailed report.
    ''' The first failure shows its message and returns False.
    ''' </summary>
    Private Function ParametersCorrect() As Boolean
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People") Then
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        If PeopleGridView.SelectedItems.Count = 0 Then
            MessageBox.Show(Utils.GetResource("PleaseSelectPerson"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        ' IsChecked is a nullable Boolean, and an unset value counts as not checked here.
        If DetailedReportRadioButton.IsChecked Then
            ' 2000 or more selected people are refused for the detailed report, with no choice
            ' offered.
            If PeopleGridView.SelectedItems.Count >= 2000 Then
                HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("PeopleReportParametersWarning", Nothing), PeopleGridView.SelectedItems.Count), Title)
                Return False
            End If
            If PeopleGridView.SelectedItems.Count > 100 Then
                ' Example: with 150 selected, Yes clears the detailed radio button and its three
                ' option boxes so the report runs without detail, No keeps the detailed report,
                ' and Cancel aborts.
                Dim warningResult = MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("PeopleReportWarning", Nothing), PeopleGridView.SelectedItems.Count), Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                If warningResult = MessageBoxResult.Yes Then
                    DetailedReportRadioButton.IsChecked = False
                    IncludeOptionalFields.IsChecked = False
                    IncludePicture.IsChecked = False
                    IncludeComments.IsChecked = False
                ElseIf warningResult = MessageBoxResult.Cancel Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function

#End Region

#Region "Buttons"

    ''' <summary>
    ''' Validates, then opens the report viewer as a maximized modal dialog with the selection and
    ''' the current option states.
    ''' </summary>
    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        Try
            If Not ParametersCorrect() Then
                Exit Sub
            End If
            Dim PeopleList As New List(Of Guid)
            ' Every selected grid item is expected to be a Person, and only its ID is passed on.
            For Each person As Person In PeopleGridView.SelectedItems
                PeopleList.Add(person.ID)
            Next

            ' Index 1 means people with no site. Indexes above 1 hold Site items whose ID narrows
            ' the report. Index 0 leaves noSite False and the site ID empty.
            Dim noSite As Boolean = False
            If SiteFilterComboBox.SelectedIndex = 1 Then
                noSite = True
            End If
            Dim SelectedSiteID As Guid = Guid.Empty
            If SiteFilterComboBox.SelectedIndex > 1 Then
                SelectedSiteID = (CType(SiteFilterComboBox.SelectedItem, Site).ID)
            End If
            Dim win As New ValvivioDialogWindow
            win.Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            ' The IsChecked values are passed as read now, after ParametersCorrect may have
            ' cleared them.
            win.Content = New ReportViewerPage(PeopleList, noSite, SelectedSiteID, DetailedReportRadioButton.IsChecked, IncludeOptionalFields.IsChecked, IncludePicture.IsChecked, IncludeComments.IsChecked)
            win.WindowStartupLocation = WindowStartupLocation.CenterOwner
            win.WindowState = WindowState.Maximized
            win.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException
            'inform user that the database connection was lost
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    ''' <summary>
    ''' Validates and builds the same ID and site arguments as Run, then fetches the dataset and
    ''' writes its PeopleInformation table to CSV.
    ''' </summary>
    Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click
        Try
            If Not ParametersCorrect() Then
                Exit Sub
            End If
            Dim peopleIDList As New List(Of Guid)
            For Each person As Person In PeopleGridView.SelectedItems
                peopleIDList.Add(person.ID)
            Next
            Dim noSite As Boolean = False
            If SiteFilterComboBox.SelectedIndex = 1 Then
                noSite = True
            End If

            Dim SelectedSiteID As Guid = Guid.Empty
            If SiteFilterComboBox.SelectedIndex > 1 Then
                SelectedSiteID = (CType(SiteFilterComboBox.SelectedItem, Site).ID)
            End If

            'get the report's dataset
            Dim peopleList = CreateReport.PeopleList(peopleIDList, noSite, SelectedSiteID)

            'generate export file
            If peopleList Is Nothing Then Exit Sub
            ' The inner handler covers only folder, file and launch errors. A lost connection
            ' while fetching the dataset above reaches the outer Catch instead.
            Try
                ' With Title "People" the folder is Documents\People\, and the file below becomes
                ' "Documents\People\ People.csv", with a space from the format string.
                Dim filepath As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Title)
                'create the directory if it does not exist
                If Not IO.Directory.Exists(filepath) Then
                    IO.Directory.CreateDirectory(filepath)
                End If
                'create the full path to the target file
                filepath = String.Format("{0} {1}.csv", filepath, Title)
                ' The Using block closes the file before Process.Start opens it. An existing
                ' export with the same name is overwritten.
                Using streamWriter As New IO.StreamWriter(filepath)
                    DataTableWriter.WriteDataTable(peopleList.Tables("PeopleInformation"), streamWriter, True)
                End Using
                'open the file using the system default csv editor
                Process.Start(filepath)
            Catch ex As Exception
                'pop an error message
                HelperFunctions.DisplayExceptionMessage(ResourceTools.LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing), Title, ex)
                Exit Sub
            End Try

        Catch ex As ValvivioDatabaseConnectionLostException
            'inform user that the database connection was lost
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()

        End Try
    End Sub

#End Region

End Class
