' Code-behind for a report page where the user picks a site and one of its time zones, then opens
' a report viewer in a dialog. Choosing a site refreshes that site's time zones and makes the site
' the page's DataContext. The run button checks, in order, the database connection, the user's
' roles, the site, and that exactly one time zone row is selected. Only then does it open the
' maximized dialog.
Imports Valvivio.ResourceTools

Partial Public Class TimeZoneAssignmentReport
    Private IsLoading As Boolean

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub TimeZoneAssignmentReport_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Setting SelectedIndex raises SelectionChanged, and the flag makes that handler return
        ' early. GetReportSite is then called once, explicitly, after the flag is cleared.
        Me.IsLoading = True
        Me.SiteComboBox.SelectedIndex = 0
        Me.TimeZoneGridView.SelectedItems.Clear()
        Me.IsLoading = False
        GetReportSite()
    End Sub

    Private Sub SiteComboBox_SelectionChanged(sender As System.Object,
                                              e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        If Me.IsLoading Then
            Return
        End If
        GetReportSite()
    End Sub

    Private Sub GetReportSite()
        If Me.SiteComboBox.SelectedItem Is Nothing Then
            Return
        End If

        Dim site As Site = DirectCast(Me.SiteComboBox.SelectedItem, Site)

        If site Is Nothing Then
            Return
        End If

        ' The site's time zones are refreshed before the site becomes the DataContext.
        site.TimeZones.Refresh(False)

        Me.DataContext = site
    End Sub

    Private Sub RunReportButton_Click(sender As Object,
                                      e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        If Not DAL.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-TimeZones") Then
            HelperFunctions.DisplayErrorMessage(String.Format("NoPermissionToRunReport".GetResource,
                                                               Me.Title), Me.Title)
            Return
        End If

        Dim reportSite As Site = DirectCast(Me.SiteComboBox.SelectedItem, Site)

        If reportSite Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
            Return
        End If

        ' No selection and a multiple selection show the same message, so the report runs only
        ' when exactly one row is selected.
        If Me.TimeZoneGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectTimeZone"), Me.Title)
            Return
        End If

        If Me.TimeZoneGridView.SelectedItems.Count > 1 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectTimeZone"), Me.Title)
            Return
        End If

        Dim timeZone As TimeZone = Nothing

        Dim hasFirstPersonIn As Boolean = False
        ' This loop runs exactly once, because of the count checks above. It takes the time zone
        ' and the first-person-in flag from that row and passes both to the viewer.
        For Each timeZoneSite As TimeZoneSettingsBySite In Me.TimeZoneGridView.SelectedItems
            timeZone = timeZoneSite.TimeZone
            hasFirstPersonIn = timeZoneSite.HasFirstPersonIn
        Next

        Try
            Dim window As New ValvivioDialogWindow With {
                .Title = CStr("ValvivioAuroraReportViewer".GetResource),
                .Content = New ReportViewerPage(reportSite, timeZone, hasFirstPersonIn),
                .WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner,
                .WindowState = Windows.WindowState.Maximized
            }

            window.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End Try
    End Sub

End Class
