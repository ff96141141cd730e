' A WPF window lets the user pick a site, lists the doors assigned to that site's door groups in a
' grid, and opens a maximized modal report viewer for the chosen doors. On load, on a site change
' and when the grid loads, PopulateEPlexGridView rebuilds the shared ReportEPlexDoors list from
' the selected site. RunReportButton_Click checks, in this order, the database connection, the two
' roles, the site and the door selection, and stops at the first one that fails. If the selection
' count equals the listed count, it sends an empty ID list with the all-doors flag set.
Imports System.Windows
Imports System.Windows.Controls

Public Class EPlexDoorAccessReport
    ''' <summary>
    ''' Rebuilt in place by PopulateEPlexGridView, and its count is compared with the grid selection
    ''' to detect the all-doors case.
    ''' </summary>
    Private ReportEPlexDoors As New List(Of EPlexDoor)

    Private Sub EPlexDoorAccessReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SiteComboBox.SelectedIndex = 0
        ' If the combo box has no sites, SelectedItem stays Nothing and the grid is left
        ' unpopulated.
        If SiteComboBox.SelectedItem Is Nothing Then
            Return
        End If
        PopulateEPlexGridView()
        RunReportButton.Focus()
    End Sub

#Region "        Filters        "

    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        If SiteComboBox.SelectedItem Is Nothing Then
            Return
        End If

        PopulateEPlexGridView()

    End Sub

#End Region

#Region "        Reports        "

    Private Sub EPlexGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles EPlexGridView.Loaded
        PopulateEPlexGridView()

    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-Groups") Then
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Return
        End If

        Dim SelectedSite As Site = CType(SiteComboBox.SelectedItem, Site)
        If SelectedSite Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Return
        End If

        If EPlexGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectDoor"), Title)
            Return
        End If

        Try

            Dim SelectedEPlexDoorIDs As New List(Of Guid)
            Dim runReportForAllEPlexDoors As Boolean = False

            ' Example: with 5 doors listed and 5 selected, the flag is True and the ID list stays
            ' empty; with 3 selected, the flag stays False and those three IDs are passed.
            If EPlexGridView.SelectedItems.Count = ReportEPlexDoors.Count Then
                runReportForAllEPlexDoors = True
            Else
                For Each selectedDoor As EPlexDoor In EPlexGridView.SelectedItems
                    SelectedEPlexDoorIDs.Add(selectedDoor.ID)
                Next
            End If


            Dim frmReportViewer = New ValvivioDialogWindow With {
                        .Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)),
                        .Content = New ReportViewerPage(SelectedSite, SelectedEPlexDoorIDs, runReportForAllEPlexDoors),
                        .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                        .WindowState = WindowState.Maximized
                        }
            frmReportViewer.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()

        End Try

    End Sub

    Private Sub PopulateEPlexGridView()
        If SiteComboBox.SelectedItem IsNot Nothing Then
            ' The site selection can change before the grid element exists, so the list is not
            ' rebuilt until it does.
            If EPlexGridView Is Nothing Then Return
            ReportEPlexDoors.Clear()

            ' Flattens each door group's assigned doors into one sequence, so a door assigned to
            ' two groups is listed twice.
            For Each door In DirectCast(SiteComboBox.SelectedItem, Site).DoorGroups.SelectMany(Function(dg) dg.AssignedDoors, Function(dg, ad) ad)
                ReportEPlexDoors.Add(door)
            Next

            ' The same List instance is mutated and reassigned, and a plain List raises no change
            ' notifications, so clearing ItemsSource first makes the grid rebind.
            EPlexGridView.ItemsSource = Nothing
            EPlexGridView.ItemsSource = ReportEPlexDoors
        End If

    End Sub

#End Region

End Class
