' A report page that lets the user narrow down a list of visitors by site, report type, date range
' and visit status, then pick people and open a report for them. Every filter control's change
' handler calls GetVisitors, which re-queries CreateReport and rebinds PeopleGridView. The
' IsLoading flag holds those requeries back while the Loaded handler sets default values, so only
' one query runs at the end. RunReportButton_Click checks the connection, permissions and
' selection, then passes the selected person IDs and option flags to a ReportViewerPage shown in a
' maximised modal dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL.DbExtensions

Partial Public Class VisitorInformationReport
    Inherits Page

#Region " Fields - Private "

    ''' <summary>
    ''' Set while the page applies its defaults so that the change events those assignments raise do
    ''' not each start a database query through GetVisitors.
    ''' </summary>
    Private IsLoading As Boolean

#End Region

#Region " Constructors "

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region " Methods - EventHandlers "

    Private Sub VisitorInformationReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Everything up to the reset of IsLoading changes filter controls whose handlers call
        ' GetVisitors, which returns early while the flag is set.
        IsLoading = True

        If ReportComboBox IsNot Nothing Then ReportComboBox.SelectedIndex = 0
        If VisitStatusComboBox IsNot Nothing Then VisitStatusComboBox.SelectedIndex = 0
        ResetReportDates()
        IncludeOptionalFields.IsChecked = False
        IncludeCredentials.IsChecked = False
        IncludeVisits.IsChecked = True
        IncludeHistory.IsChecked = False
        IncludePicture.IsChecked = False
        PrintListRadioButton.IsChecked = True
        If SiteGridView IsNot Nothing Then SiteGridView.SelectAll()

        IsLoading = False
        ' Runs a single query with all defaults in place, now that IsLoading is False.
        GetVisitors()
        RunReportButton.Focus()
    End Sub

    Private Sub SiteGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles SiteGridView.Loaded
        SiteGridView.SelectAll()
    End Sub

    Private Sub SiteGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub PeopleGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles PeopleGridView.Loaded
        ' Starts with no people selected, so the user must pick at least one before
        ' RunReportButton_Click will build a report.
        PeopleGridView.UnselectAll()
    End Sub

    Private Sub NoSiteCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles NoSiteCheckBox.Checked
        GetVisitors()
    End Sub

    Private Sub NoSiteCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles NoSiteCheckBox.Unchecked
        GetVisitors()
    End Sub

    Private Sub ReportComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ReportComboBox.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub FromDate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FromDate.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub ToDate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ToDate.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub VisitStatusComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles VisitStatusComboBox.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If DatabaseState.CanConnect = False Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        Try
            ' Both roles are needed, so a user holding only one of them is refused.
            If ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-People") = False Then
                HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport"), MyBase.Title), MyBase.Title)
                Return
            End If

            If PeopleGridView.SelectedItems.Count = 0 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectPerson"), MyBase.Title)
                Return
            End If

            ' Only detailed reports over 100 people trigger the warning. Yes switches to the list
            ' format and restores the default include options, No keeps the detailed report, and
            ' Cancel aborts.
            If DetailedReportRadioButton.IsChecked AndAlso PeopleGridView.SelectedItems.Count > 100 Then
                Dim warning = String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("PeopleReportWarning")), PeopleGridView.SelectedItems.Count)
                Dim messageBoxResult = MessageBox.Show(warning, Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                If messageBoxResult = MessageBoxResult.Yes Then
                    DetailedReportRadioButton.IsChecked = False
                    IncludeOptionalFields.IsChecked = False
                    IncludeCredentials.IsChecked = False
                    IncludeVisits.IsChecked = True
                    IncludeHistory.IsChecked = False
                    IncludePicture.IsChecked = False
                ElseIf messageBoxResult = MessageBoxResult.Cancel Then
                    Return
                End If
            End If

            Dim personIDs As New List(Of Guid)
            For Each person As Person In PeopleGridView.SelectedItems
                personIDs.Add(person.ID)
            Next

            Dim dialogReportWindow As New ValvivioDialogWindow()
            dialogReportWindow.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer"))
            ' IsChecked is a nullable Boolean, so each value is converted before it is passed to
            ' the viewer.
            dialogReportWindow.Content = New ReportViewerPage(personIDs, CType(DetailedReportRadioButton.IsChecked, Boolean),
                                                              CType(IncludeCredentials.IsChecked, Boolean), CType(IncludeOptionalFields.IsChecked, Boolean),
                                                              CType(IncludeVisits.IsChecked, Boolean), CType(IncludeHistory.IsChecked, Boolean), CType(IncludePicture.IsChecked, Boolean))
            dialogReportWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
            dialogReportWindow.WindowState = WindowState.Maximized
            dialogReportWindow.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub ResetReportDates()
        ' The date pickers can still be Nothing if this runs before the controls exist.
        If FromDate Is Nothing OrElse ToDate Is Nothing Then Return
        FromDate.SelectedValue = Now
        ToDate.SelectedValue = Now
    End Sub

    Private Sub GetVisitors()
        If IsLoading Then Return

        If ReportComboBox Is Nothing OrElse PeopleGridView Is Nothing Then Return
        ' The grid is cleared first, so any early return or failure below leaves it empty rather
        ' than showing results for old filters.
        PeopleGridView.ItemsSource = Nothing

        If DatabaseState.CanConnect = False Then
            HelperFunctions.DisplayDatabaseNotFoundMessage()
            Return
        End If

        Dim selectedSites As New List(Of Guid)
        For Each site As Site In SiteGridView.SelectedItems
            selectedSites.Add(site.ID)
        Next

        Try
            Dim people As List(Of Person) = Nothing

            ' Index 0 sends no date range, with False and MinValue placeholders. Index 1 covers
            ' today. Index 2 covers the user's chosen range. The status index is sent minus one,
            ' so the first status entry is sent as -1 and the third as 1.
            Select Case ReportComboBox.SelectedIndex
                Case 0
                    people = CreateReport.GetVisitors(selectedSites, NoSiteCheckBox.IsChecked, VisitStatusComboBox.SelectedIndex - 1, False, DateTime.MinValue, DateTime.MinValue)
                Case 1
                    ' Today runs from 00:00:00 through 23:59:59. For example, during 10 March this
                    ' gives 10 March 00:00:00 to 10 March 23:59:59.
                    Dim startDate As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
                    Dim endDate As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 23, 59, 59)
                    people = CreateReport.GetVisitors(selectedSites, NoSiteCheckBox.IsChecked, VisitStatusComboBox.SelectedIndex - 1, True, startDate, endDate)
                Case 2
                    ' Both dates must be set and the start must not be after the end. If either
                    ' check fails, a message is shown and the grid stays empty.
                    If FromDate.SelectedValue Is Nothing OrElse ToDate.SelectedValue Is Nothing Then
                        HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), MyBase.Title)
                        Return
                    ElseIf FromDate.SelectedValue > ToDate.SelectedValue Then
                        HelperFunctions.DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), MyBase.Title)
                        Return
                    End If

                    ' Widens the range to whole days. A From date of the 5th and a To date of the
                    ' 7th give the 5th at 00:00:00 through the 7th at 23:59:59, so both end days
                    ' are fully included.
                    Dim startDate As DateTime = New DateTime(FromDate.SelectedDate.Value.Year, FromDate.SelectedDate.Value.Month, FromDate.SelectedDate.Value.Day, 0, 0, 0)
                    Dim endDate As DateTime = New DateTime(ToDate.SelectedDate.Value.Year, ToDate.SelectedDate.Value.Month, ToDate.SelectedDate.Value.Day, 23, 59, 59)
                    people = CreateReport.GetVisitors(selectedSites, NoSiteCheckBox.IsChecked, VisitStatusComboBox.SelectedIndex - 1, True, startDate, endDate)
            End Select

            ' An empty result still gets bound, after an information message, so the grid shows no
            ' rows.
            If people.Count = 0 Then
                HelperFunctions.DisplayInfoMessage(CStr(ResourceTools.LocalizationExtension.GetResource("NoVisitorsFound")), MyBase.Title)
            End If
            PeopleGridView.ItemsSource = people
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseNotFoundMessage()
        End Try
    End Sub

#End Region

End Class
