' Lets the user pick one or more sites and report options, then opens the report in a maximized
' modal viewer window. Clicking run checks, in order, the database connection, the user's roles
' and the site selection, and stops at the first failure with a message box. When the settings box
' is checked, a text summary of the chosen options is built. The site IDs, checkbox states and
' summary are passed to a ReportViewerPage hosted in a ValvivioDialogWindow.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls

<SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
Public Class GroupStatusReportPage
#Region "Constructors"
    Public Sub New()
        InitializeComponent()

    End Sub
#End Region 'Constructors

#Region "Event Handlers"
    ''' <summary>
    ''' Puts keyboard focus on the run button once the page has loaded.
    ''' </summary>
    Private Sub GroupStatusReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

        ' The connection is checked first, so no permission or selection message appears while the
        ' database is unreachable.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionRunFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Hand)
            Return
        End If

        ' Either role is enough; the report is refused only when the user has neither. The current
        ' principal must be a ValvivioPrincipal or the cast throws.
        If Not CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso Not CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups") Then
            MessageBox.Show(String.Format(CultureInfo.CurrentCulture, LocalizationExtension.GetResource("NoPermissionToRunReport"), Title), Title, MessageBoxButton.OK, MessageBoxImage.Hand)
            Return
        End If

        ' At least one site row must be selected before a report can run.
        If SiteGridView.SelectedItems.Count = 0 Then
            MessageBox.Show(GetResource("PleaseSelectSite"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Try

            Dim SiteIDs As New List(Of Guid)
            Dim Sites As New List(Of String)
            ' Each selected row is cast to Site, and IDs and names are collected in the same
            ' order.
            For Each Site As Site In SiteGridView.SelectedItems
                SiteIDs.Add(Site.ID)
                Sites.Add(Site.Name)
            Next

            ' The summary stays empty unless the settings box is checked. With sites A and B
            ' chosen, inactive groups on and graph off, it holds three lines: the sites label with
            ' "A, B", then the Selected text, then the NotSelected text.
            Dim includeSettingsString As New StringBuilder
            If IncludeReportSettingsCheckBox.IsChecked Then
                includeSettingsString.AppendLine(String.Format(CultureInfo.CurrentCulture, "{0}: {1}", GetResource("Sites"), String.Join(", ", Sites)))

                includeSettingsString.Append(String.Format(CultureInfo.CurrentCulture, "{0}: ", LocalizationExtension.GetResource("ShowInactiveGroups")))
                If ShowInactiveGroups.IsChecked Then
                    includeSettingsString.AppendLine(GetResource("Selected"))
                Else
                    includeSettingsString.AppendLine(GetResource("NotSelected"))
                End If

                includeSettingsString.Append(String.Format(CultureInfo.CurrentCulture, "{0}: ", LocalizationExtension.GetResource("IncludeGraph")))
                If IncludeGraph.IsChecked Then
                    includeSettingsString.AppendLine(GetResource("Selected"))
                Else
                    includeSettingsString.AppendLine(GetResource("NotSelected"))
                End If
            End If


            Dim s As String = includeSettingsString.ToString()

            Dim viewer As New ValvivioDialogWindow
            viewer.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer")
            ' The IsChecked values are nullable Booleans and are passed on unchanged.
            viewer.Content = New ReportViewerPage(SiteIDs, ShowInactiveGroups.IsChecked, IncludeGraph.IsChecked, IncludeReportSettingsCheckBox.IsChecked, s)
            viewer.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            viewer.WindowState = WindowState.Maximized
            ' ShowDialog blocks until the viewer window is closed.
            viewer.ShowDialog()

        Catch dce As ValvivioDatabaseConnectionLostException
            ' A connection lost while the viewer is built or shown gets the same message as the
            ' up-front check. Other exceptions are not caught here.
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionRunFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Hand)
        End Try
    End Sub
#End Region

End Class
