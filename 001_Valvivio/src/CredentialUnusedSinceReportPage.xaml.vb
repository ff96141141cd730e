' Builds a report of credentials unused within a chosen period for the selected sites, then passes
' it to a report viewer window. The search handler checks the database connection, the user's
' roles and the entry fields, then fills the people grid from the returned table. It also stores
' that table, the joined site names and the period in fields. The Run Report handler later passes
' these to the viewer, so a successful search must come first. Clearing the criteria selects every
' site, resets the period to the first entry and empties the grid.
Imports System.DirectoryServices.AccountManagement
Imports System.Windows
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

Public Class CredentialUnusedSinceReportPage

	'Used for the Run Report button
	Private dt As DataTable
	''' <summary>
	''' Comma-separated names of the sites in the last search, rebuilt on each search and handed to
	''' the viewer.
	''' </summary>
	Private reportSiteNames As String
	''' <summary>
	''' Taken from the selected combo item's Tag; used both to create the report and by the viewer.
	''' </summary>
	Private reportPeriod As Integer
	
	''' <summary>
	''' Starts from the default criteria, with the grid empty until a search runs.
	''' </summary>
	Private Sub CredentialUnusedSinceReportPage_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		'Initialize search criteria
		Call ClearSearchCriteria()
		'Set keyboard focus on Run Report button 
		RunReportButton.Focus()
	End Sub

	Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click

		' Emptying the grid first means an early exit below leaves no stale results, so Run Report
		' then finds no items.
		Me.PeopleGridView.ItemsSource = Nothing
		If DbExtensions.DatabaseState.CanConnect = False Then
			Call HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
			Exit Sub
		End If

		Dim curPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

		' Both roles are required; lacking either stops the search before any field is validated.
		If curPrincipal.IsInRole("CanRunReports") = False OrElse curPrincipal.IsInRole("View-Credentials") = False Then
			Dim msg = String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport"), Title)
			MessageBox.Show(msg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
			Exit Sub
		End If

		Try
			'Validate entry fields
			If SiteGridView.SelectedItems.Count = 0 Then
				MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If
			If ReportPeriodComboBox.SelectedIndex < 0 Then
				MessageBox.Show(Utils.GetResource("PleaseSelectReportPeriod"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If

			'Set the parameters to be passed to create report
			Dim reportSiteIDs As New List(Of Guid)
			' Reset so names from an earlier search don't carry over.
			reportSiteNames = String.Empty
			For Each site As Site In SiteGridView.SelectedItems
				reportSiteIDs.Add(site.ID)
				' Each name gets a trailing separator, so sites A and B give "A, B, ", and
				' trimming the last two characters below yields "A, B".
				reportSiteNames &= site.Name & ", "
			Next
			'Strip off the ", " after the last site
			If reportSiteNames.Length > 0 Then reportSiteNames = reportSiteNames.Substring(0, reportSiteNames.Length - 2)

			'Store Report Values for later display by Run Report button into memory
			reportPeriod = ReportPeriodComboBox.SelectedValue.Tag

			'Create Report
			dt = CreateReport.CredentialUnusedSince(reportSiteIDs, reportPeriod, ShowPhotosCheckBox.IsChecked)
			' A Nothing table ends the search without a message, leaving the grid empty.
			If dt Is Nothing Then Exit Sub

			If dt.Rows.Count = 0 Then
				MessageBox.Show(LocalizationExtension.GetResource("NoCredentialsFoundWithinSelectedReportPeriod"), Title, MessageBoxButton.OK, MessageBoxImage.Information)
				Exit Sub
			Else
				Me.PeopleGridView.ItemsSource = dt.DefaultView
			End If

		Catch ex As ValvivioDatabaseConnectionLostException
			Call HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
		End Try

	End Sub

	Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
		Call ClearSearchCriteria()
	End Sub

	Private Sub ClearSearchCriteria()
		'Clear Search Criteria
		SiteGridView.SelectAll()
		PeopleGridView.ItemsSource = Nothing
		ShowPhotosCheckBox.IsChecked = False
		ReportPeriodComboBox.SelectedIndex = 0
	End Sub

	Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
		Try
			' Checks the bound grid rather than dt, so a failed or empty search leaves nothing to
			' show.
			If PeopleGridView.Items.Count = 0 Then
				MessageBox.Show(LocalizationExtension.GetResource("NoCredentialsFoundWithinSelectedReportPeriod"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			Else
				Dim reportWindow = New ValvivioDialogWindow
				reportWindow.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer")
				' The viewer gets the values stored by the last successful search, not the current
				' contents of the fields.
				reportWindow.Content = New ReportViewerPage(dt, reportSiteNames, reportPeriod)
				reportWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
				reportWindow.WindowState = WindowState.Maximized
				reportWindow.ShowDialog()
			End If

		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(
			LocalizationExtension.GetResource("DatabaseConnectionRunFail"),
			LocalizationExtension.GetResource("DatabaseConnectionLost"),
			MessageBoxButton.OK, MessageBoxImage.Error)
		End Try
	End Sub

End Class
