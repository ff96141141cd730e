' Handles the run-report button: it requires at least one gateway selected in the grid, then opens
' a maximized modal dialog hosting a report viewer for the selected gateways, and shows any
' failure as a localized error message.
Imports System.Data.SqlClient
Imports System.Windows
Imports Telerik.Reporting
Imports Telerik.Reporting.Processing
Imports Telerik.Reporting.Expressions
Imports Telerik.Windows.Controls.ReportViewer.Wpf
Imports Telerik.Windows.Controls
Imports Valvivio.ResourceTools

Public Class GatewayInformationReportPage

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        Try
            ' With nothing selected, there is nothing to report on, so the handler returns before
            ' any window is created.
            If GatewayGrid.SelectedItems.Count = 0 Then
                MessageBox.Show(CStr(LocalizationExtension.GetResource("PleaseSelectGateway", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                Dim win As New ValvivioDialogWindow()
                win.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
                ' Each selected item is cast to Gateway. An item of another type throws
                ' InvalidCastException, which the general handler below reports.
                win.Content = New ReportViewerPage((From g As Gateway In GatewayGrid.SelectedItems).ToList)
                win.WindowStartupLocation = WindowStartupLocation.CenterOwner
                win.WindowState = WindowState.Maximized
                win.ShowDialog()
            End If
        Catch ex As Security.SecurityException
            ' Permission failures get their own message, with the page title inserted into the
            ' localized format.
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("ReportError", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
