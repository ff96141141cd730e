Imports System.Threading

''' <summary>
''' The reader access report: for the readers chosen on one site, the groups and schedules that
''' give access there (ReportViewerPage's ReaderAccess report), grouped by reader, group or
''' schedule.
''' </summary>
Public Class ReaderAccessReport

    ''' <summary>
    ''' The site list is read from the thread's principal when the form is built. CType throws if
    ''' Thread.CurrentPrincipal is not a ValvivioPrincipal, so a signed-in principal must be in
    ''' place before this form is created.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        SiteComboBox.ItemsSource = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
    End Sub

    Private Sub ReaderAccessReport_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The first site is chosen only when no site is selected yet. Setting SelectedIndex raises
        ' SelectionChanged, which fills the reader grid. If there are no sites, the combo box and
        ' the grid both stay empty.
        If SiteComboBox.SelectedItem Is Nothing AndAlso SiteComboBox.Items.Count > 0 Then SiteComboBox.SelectedIndex = 0
        RunReportButton.Focus()
    End Sub

    ''' <summary>
    ''' The readers offered are those of the chosen site.
    ''' </summary>
    Private Sub SiteComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        ' With no site selected, the grid is cleared rather than left showing the previous site's
        ' readers, so RunReportButton_Click never sends readers from a site that is no longer
        ' chosen.
        Dim reportSite = TryCast(SiteComboBox.SelectedItem, Site)
        If reportSite Is Nothing Then
            ReaderGridView.ItemsSource = Nothing
            Exit Sub
        End If

        ' Using disposes the WaitCursor even if the reader lookup throws, so the cursor goes back
        ' to normal either way.
        Using New WaitCursor
            ReaderGridView.ItemsSource = JoinTotalPeopleByHourReportReaders.GetReaders(reportSite)
        End Using
    End Sub

    Private Sub RunReportButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        ' The checks run in this order: database reachable, permission to run reports, a site
        ' chosen, at least one reader selected. The first check that fails shows its own message
        ' and exits, so no report is built on bad input.
        If DbExtensions.DatabaseState.CanConnect = False Then
            DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") = False Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        Dim reportSite = TryCast(SiteComboBox.SelectedItem, Site)
        If reportSite Is Nothing Then
            DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectASite", Nothing), Me.Title)
            Exit Sub
        End If

        If ReaderGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(Utils.GetResource("PleaseSelectReaders"), Me.Title)
            Exit Sub
        End If

        Dim readerIDs = ReaderGridView.SelectedItems.Cast(Of Reader).Select(Function(r) r.ID).ToList
        ' This flag is true when every listed reader is selected, for example 5 of 5.
        ' ReportViewerPage receives it together with the reader IDs.
        Dim allReadersSelected = ReaderGridView.SelectedItems.Count = ReaderGridView.Items.Count

        ' The chosen column heads the report; the others are its details.
        Dim groupColumn = CType([Enum].Parse(GetType(Enums.ReportColumns), CStr(CType(GroupByComboBox.SelectedItem, ComboBoxItem).Tag)), Enums.ReportColumns)
        ' Worked example: a Tag of "GroupName" gives groups {GroupName} and details {Reader,
        ' TimeZone}. Each column appears once in the details list, so Remove drops only the chosen
        ' one. A Tag naming any other member leaves all three details. A Tag that is not a
        ' ReportColumns name makes Enum.Parse throw.
        Dim reportGroups As New List(Of Enums.ReportColumns) From {groupColumn}
        Dim reportDetails = New List(Of Enums.ReportColumns) From {Enums.ReportColumns.Reader, Enums.ReportColumns.GroupName, Enums.ReportColumns.TimeZone}
        reportDetails.Remove(groupColumn)

        Try
            Dim dialog As New ValvivioDialogWindow
            dialog.Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            ' Each option is passed as True only when its check box is checked. An unset (Nothing)
            ' IsChecked is passed as False.
            dialog.Content = New ReportViewerPage(reportSite.ID, readerIDs, allReadersSelected, reportDetails, reportGroups, ShowPanelCheckBox.IsChecked = True,
                                                  IncludeScheduleCheckBox.IsChecked = True, IncludePeopleCheckBox.IsChecked = True,
                                                  SortBySurnameCheckBox.IsChecked = True, IncludeActiveGroupsCheckBox.IsChecked = True)
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            dialog.WindowState = WindowState.Maximized
            dialog.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

End Class
