' Collects the inputs for the active-or-expired credential report and opens the report in a
' maximized modal viewer window. The run handler checks, in order, database connectivity, both
' report roles on the current principal, at least one selected site, and a chosen period. The
' first check that fails shows an error and returns without opening anything. When all pass, a day
' count and the list of site IDs go to ReportViewerPage. A connection lost during the run is
' reported with the same message as the first check.
Imports System.Threading
Imports System.Windows
Imports Valvivio.ResourceTools

Public Class CredentialActiveOrExpiredReportPage

    Private Sub CredentialActiveOrExpiredReportPage_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The defaults select every site and the 7-day period, so the report can run with a single
        ' button press.
        SiteGridView.SelectAll()
        Days7RadioButton.IsChecked = True

        RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        ' This check sits before the Try so no permission or input work happens without a
        ' database; the Catch below covers a connection lost after this point.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            Dim fenster As ValvivioDialogWindow
            Dim filterDays As Integer
            Dim sites As List(Of Guid)
            Dim reportTitle As String = LocalizationExtension.GetResource("CredentialActiveOrExpiredReport", Nothing)
            ' Both roles are required, and missing either one blocks the report; the message
            ' inserts the localized report title into the resource text.
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials") Then
                Dim errorMessage As String = String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing),
                                                           reportTitle)
                MessageBox.Show(errorMessage,
                reportTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            If SiteGridView.SelectedItems.Count = 0 Then
                MessageBox.Show(Utils.GetResource("PleaseSelectSite"), reportTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                sites = New List(Of Guid)
                ' Each selected item is cast to Site, and only its ID is passed on to the report.
                For Each selectedSite As Site In SiteGridView.SelectedItems
                    sites.Add(selectedSite.ID)
                Next
            End If

            filterDays = 0
            'get report period
            If Days7RadioButton.IsChecked OrElse
                Days14RadioButton.IsChecked OrElse
                Days30RadioButton.IsChecked OrElse
                Days60RadioButton.IsChecked OrElse
                Days90RadioButton.IsChecked OrElse
                Days180RadioButton.IsChecked Then

                If Days7RadioButton.IsChecked Then
                    filterDays = 7
                ElseIf Days14RadioButton.IsChecked Then
                    filterDays = 14
                ElseIf Days30RadioButton.IsChecked Then
                    filterDays = 30
                ElseIf Days60RadioButton.IsChecked Then
                    filterDays = 60
                ElseIf Days90RadioButton.IsChecked Then
                    filterDays = 90
                ElseIf Days180RadioButton.IsChecked Then
                    filterDays = 180
                End If
            Else
                MessageBox.Show(Utils.GetResource("PleaseSelectReportPeriod"), reportTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            fenster = New ValvivioDialogWindow With {
                .Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing),
                .Content = New ReportViewerPage(filterDays, sites),
                .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner,
                .WindowState = System.Windows.WindowState.Maximized
            }
            ' ShowDialog is modal, so this handler does not return until the report window is
            ' closed.
            fenster.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
