' Collects a site and a set of report-section checkboxes, then opens a maximized modal report
' viewer for that site. Running the report checks, in order, role permission, database
' connectivity and site selection before any viewer is built. Security and lost-connection
' exceptions raised while building or showing the viewer produce the same messages as the up-front
' checks. The select-all and unselect-all buttons set the checkboxes in the options list.
Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

''' <summary>
''' Site Setup Report
''' </summary>
Public Class SiteSetupReport
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub SiteSetupReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Preselecting the first site lets the user run a report at once without choosing a site.
        SiteComboBox.SelectedIndex = 0
        RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' Ensure that only approved Roles are able to run Reports
        If Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator") OrElse Not ValvivioPrincipal.PrincipalIsInRole("CanRunReports") Then
            ' The user must hold Master or Administrator and also CanRunReports; failing either
            ' check shows the message, with the window title filled into the resource text.
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Exit Sub
        End If
        ' Check that we connect to the Database successfully before running a Report
        If Not DbExtensions.DatabaseState.CanConnect Then
            ' Checked before the selection is read, so no viewer page is created while the
            ' database is unreachable.
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If
        Try
            ' DirectCast expects the selected item to be a Site; with no selection it yields
            ' Nothing, which the next check reports.
            Dim selectedSite = DirectCast(SiteComboBox.SelectedItem, Site)
            If selectedSite Is Nothing Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Else
                ' Create a window to host the Report
                Dim reportWindow = New ValvivioDialogWindow With {
                    .Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing),
                    .Content = New ReportViewerPage(selectedSite.ID, UsersCheckBox.IsChecked, PanelsCheckBox.IsChecked, DoorsCheckBox.IsChecked,
                                                    ReadersCheckBox.IsChecked, AuxiliaryOutputsCheckBox.IsChecked, InputsCheckBox.IsChecked,
                                                    IOCBInputsCheckBox.IsChecked, IOCBOutputsCheckBox.IsChecked, IOCBRulesCheckBox.IsChecked, GlobalIOsCheckBox.IsChecked,
                                                    BanksCheckBox.IsChecked, SchedulesCheckBox.IsChecked, DoorSchedulesCheckBox.IsChecked,
                                                    ReaderSchedulesCheckBox.IsChecked, AuxiliaryOutputSchedulesCheckBox.IsChecked,
                                                    InputSchedulesCheckBox.IsChecked, IOCBInputSchedulesCheckBox.IsChecked, IOCBOutputSchedulesCheckBox.IsChecked,
                                                    FloorSchedulesCheckBox.IsChecked, GroupsCheckBox.IsChecked, DoorGALsCheckBox.IsChecked, ElevatorGALsCheckBox.IsChecked,
                                                    P3sCheckBox.IsChecked, HolidaysCheckBox.IsChecked)
                              }
                ' Configure the Window
                reportWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
                ' Each checkbox's nullable IsChecked value is passed straight to the viewer page
                ' to choose the sections it shows.
                reportWindow.WindowState = WindowState.Maximized
                ' ShowDialog blocks this handler until the viewer window is closed.
                reportWindow.ShowDialog()
            End If
        Catch se As SecurityException
            ' Permission failures detected inside the viewer get the same message as the role
            ' check above.
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
        Catch dce As ValvivioDatabaseConnectionLostException
            ' Covers a connection that drops after the initial connectivity check passed.
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub SelectAllButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectAllButton.Click
        ' The loop casts each item to CheckBox, so it expects every item in OptionsListView to be
        ' one.
        For Each [option] As CheckBox In OptionsListView.Items
            [option].IsChecked = True
        Next
    End Sub

    Private Sub UnselectAllButton_Click(sender As Object, e As RoutedEventArgs) Handles UnselectAllButton.Click
        For Each [option] As CheckBox In OptionsListView.Items
            [option].IsChecked = False
        Next
    End Sub

End Class
