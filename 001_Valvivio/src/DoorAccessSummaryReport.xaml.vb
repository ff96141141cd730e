Imports System.Threading

''' <summary>
''' The door access summary: for the readers chosen among those of the chosen sites, the access
''' made between two dates (ReportViewerPage's DoorAccessSummary report).
''' </summary>
Public Class DoorAccessSummaryReport

    Public Sub New()
        InitializeComponent()
        ' The sites offered are those of the current thread's principal, cast with CType to
        ' ValvivioPrincipal.
        SiteGridView.ItemsSource = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
    End Sub

    ''' <summary>
    ''' Each time the page is shown every site is chosen and the period is today.
    ''' </summary>
    Private Sub DoorAccessSummaryReport_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Clearing the selection first means SelectAll adds every site and raises
        ' SelectionChanged, so the readers are reloaded even if all sites were already chosen.
        SiteGridView.UnselectAll()
        SiteGridView.SelectAll()
        FromDateTime.SelectedValue = Date.Today
        ' The default period covers the whole of today, e.g. 00:00:00 to 23:59:59 of the same day.
        ToDateTime.SelectedValue = Date.Today.AddDays(1).AddSeconds(-1)
        RunReportButton.Focus()
    End Sub

    ''' <summary>
    ''' The readers offered are those of the chosen sites, as DataRows with an ID column.
    ''' </summary>
    Private Sub SiteGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteGridView.SelectionChanged
        ' The readers are cleared first, so choosing no site leaves no reader to pick.
        ReaderGridView.ItemsSource = Nothing
        If SiteGridView.SelectedItems.Count = 0 Then Exit Sub

        Using New WaitCursor
            Dim siteIDs = SiteGridView.SelectedItems.Cast(Of Site).Select(Function(s) s.ID).ToList
            ' Select() with no filter returns every row as a DataRow array, and the run handler
            ' reads each chosen row's ID column back from it.
            ReaderGridView.ItemsSource = CreateReport.GetReaders("DoorAccessSummaryReport", siteIDs).Select()
        End Using
    End Sub

    Private Sub RunReportButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        ' The checks run in a fixed order (connection, permission, readers, dates), and the first
        ' failure shows its message and stops.
        If DbExtensions.DatabaseState.CanConnect = False Then
            DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") = False Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        If ReaderGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectReader", Nothing), Me.Title)
            Exit Sub
        End If

        If FromDateTime.SelectedValue Is Nothing OrElse ToDateTime.SelectedValue Is Nothing Then
            DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), Me.Title)
            Exit Sub
        End If

        Dim fromDate As Date = FromDateTime.SelectedValue.Value
        Dim toDate As Date = ToDateTime.SelectedValue.Value
        ' Only a From date later than the To date is rejected; equal dates are allowed.
        If fromDate > toDate Then
            DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Me.Title)
            Exit Sub
        End If

        ' Only the chosen readers' IDs reach the report; the site choice serves just to limit
        ' which readers are offered.
        Dim readerIDs = ReaderGridView.SelectedItems.Cast(Of DataRow).Select(Function(row) CType(row("ID"), Guid)).ToList

        Try
            Dim dialog As New ValvivioDialogWindow
            dialog.Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            dialog.Content = New ReportViewerPage(readerIDs, fromDate, toDate)
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            dialog.WindowState = WindowState.Maximized
            dialog.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            ' A connection lost while the report viewer runs ends with the same message as the
            ' check above.
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

End Class
