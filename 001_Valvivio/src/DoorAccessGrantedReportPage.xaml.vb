' Collects the sites and day range for a door access-granted report and opens the report viewer
' with them in a maximized modal window. The run handler first checks the database connection,
' then the current user's CanRunReports role. It then checks that at least one site and one period
' are chosen, stopping with a message at the first check that fails.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports System.Threading
Imports Telerik.Reporting
Imports Telerik.Reporting.Processing
Imports Valvivio.ResourceTools

Public Partial Class DoorAccessGrantedReportPage

#Region "Functions"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub DoorAccessGrantedReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Every site starts selected, so running straight away covers all sites.
        SiteGridView.SelectAll()
        RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If DatabaseState.CanConnect Then

            Try
                ' The role comes from the principal attached to the current thread, cast to
                ' ValvivioPrincipal.
                If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then
                    If SiteGridView.SelectedItems.Count = 0 Then
                        MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    Else
                        Dim SelectedSites As New List(Of Guid)
                        For Each Site As Site In SiteGridView.SelectedItems
                            SelectedSites.Add(Site.ID)
                        Next

                        Dim ReportPeriod As Integer = 0

                        ' IsChecked is a nullable Boolean, so comparing to True treats an
                        ' indeterminate button as unchecked; the first checked button in this
                        ' order sets the day count, for example Days30RadioButton gives 30.
                        If Days7RadioButton.IsChecked = True Then
                            ReportPeriod = 7
                        ElseIf Days14RadioButton.IsChecked = True Then
                            ReportPeriod = 14
                        ElseIf Days30RadioButton.IsChecked = True Then
                            ReportPeriod = 30
                        ElseIf Days60RadioButton.IsChecked = True Then
                            ReportPeriod = 60
                        ElseIf Days90RadioButton.IsChecked = True Then
                            ReportPeriod = 90
                        ElseIf Days180RadioButton.IsChecked = True Then
                            ReportPeriod = 180
                        Else
                            MessageBox.Show(Utils.GetResource("PleaseSelectReportPeriod"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If

                        ' ReportViewerPage gets the selected site IDs and the day count;
                        ' ShowDialog blocks this page until the viewer closes.
                        Dim ReportViewerDialogWindow As New ValvivioDialogWindow With {
                              .Title = CStr(GetResource("ValvivioAuroraReportViewer")),
                              .Content = New ReportViewerPage(SelectedSites, ReportPeriod),
                              .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                              .WindowState = WindowState.Maximized
                              }
                        ReportViewerDialogWindow.ShowDialog()

                    End If
                Else
                    ' The page Title is formatted into the permission message and also used as the
                    ' caption.
                    Dim NoRunReportPermission As String = String.Format(GetResource("NoPermissionToRunReport"), Title)
                    MessageBox.Show(NoRunReportPermission, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            Catch ex As ValvivioDatabaseConnectionLostException
                ' A connection lost during the run gets the same message as failing the initial
                ' connection check.
                MessageBox.Show(CStr(GetResource("DatabaseConnectionRunFail")), CStr(GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        Else
            MessageBox.Show(CStr(GetResource("DatabaseConnectionRunFail")), CStr(GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

#End Region

End Class
