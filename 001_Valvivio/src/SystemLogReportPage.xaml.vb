' Lets the user filter system log entries by site, date range, user, workstation, action, object
' type, name and action details, then shows the matching rows in a grid and opens them in a report
' viewer dialog. Loading selects all sites, fills the action list once and resets every filter.
' The search validates the filters, passes each value with its checkbox flag to
' CreateReport.SystemLog, stores the table in dt and binds the grid to it. Running the report
' reads that same dt and needs a non-empty grid, so a successful search must come first after any
' clear.
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

''' <summary>
''' Interaction logic for SystemLogReportPage.xaml
''' </summary>
Public Class SystemLogReportPage

    ''' <summary>
    ''' Holds the table from the last search; set by SearchButton_Click and handed to the report
    ''' viewer by RunReportButton_Click. After a zero-row search it still holds the empty table, but
    ''' the grid stays unbound, so the report button's grid check blocks it.
    ''' </summary>
    Private dt As DataTable
    ''' <summary>
    ''' Built only on the first load, so later Loaded events keep the existing list and the user's
    ''' action selection.
    ''' </summary>
    Private SystemLogTypes As List(Of SystemLogType)

#Region " Page Event Handlers "

    Private Sub SystemLogReportPage_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' select all sites
        Me.SiteGridView.SelectAll()

        ' set include logs across sites checkbox to checked
        Me.IncludeLogsAcrossSites.IsChecked = True

        ' the actions offered are the system transaction types, the first one chosen
        If Me.SystemLogTypes Is Nothing Then
            ' Wraps each SystemTransactionType value in a SystemLogType, in the order
            ' Enum.GetValues returns them.
            Me.SystemLogTypes = (From value As SystemTransactionType In [Enum].GetValues(GetType(SystemTransactionType)) Select New SystemLogType(value)).ToList
            Me.ActionComboBox.ItemsSource = Me.SystemLogTypes
            ' Index 0 preselects the first action, so the combo never starts with nothing chosen.
            Me.ActionComboBox.SelectedIndex = 0
        End If

        ' clear search criteria
        Me.ClearSearchCriteria()

        ' focus on the Run Report button
        Me.RunReportButton.Focus()

    End Sub

    ''' <summary>
    ''' Selects every site whenever the grid finishes loading, making all sites the default scope.
    ''' </summary>
    Private Sub SiteGridView_Loaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles SiteGridView.Loaded
        Me.SiteGridView.SelectAll()
    End Sub

    ''' <summary>
    ''' Handles the Click event of the ClearButton control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.RoutedEventArgs" /> instance containing the event data.</param>
    Private Sub ClearButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearButton.Click

        ' clear search criteria
        Me.ClearSearchCriteria()

    End Sub

    ''' <summary>
    ''' Clears the search criteria.
    ''' </summary>
    Private Sub ClearSearchCriteria()

        ' Setting False runs the matching Unchecked handler, which resets that filter's input,
        ' only when the box was checked before. The dates are reset here as well, since the search
        ' passes them even while the box is unchecked, as it is when the page first loads.
        Me.DateRangeCheckBox.IsChecked = False
        Me.DateRangeCheckBox_Unchecked(Me.DateRangeCheckBox, Nothing)
        Me.UpdatedByCheckBox.IsChecked = False
        Me.WorkstationCheckBox.IsChecked = False
        Me.ActionCheckBox.IsChecked = False
        Me.TypeCheckBox.IsChecked = False
        Me.NameCheckBox.IsChecked = False
        Me.ActionDetailsCheckBox.IsChecked = False
        ' The first entry of the maximum list becomes the default row limit.
        Me.MaxComboBox.SelectedIndex = 0
        Me.ShowActionDetailsCheckBox.IsChecked = True

        ' null out the data grid
        Me.LogGridView.ItemsSource = Nothing

    End Sub

#End Region

#Region " GridView Event Handlers "

    ''' <summary>
    ''' Handles the Click event of the SearchButton control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.RoutedEventArgs" /> instance containing the event data.</param>
    Private Sub SearchButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SearchButton.Click

        ' The grid is emptied before any check, so a rejected or failed search leaves nothing
        ' bound and the report button cannot reuse results from an earlier search.
        Me.LogGridView.ItemsSource = Nothing

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseNotFoundMessage()
            Exit Sub
        End If

        ' Both conditions are required: the user must hold Master or Administrator and also
        ' CanRunReports. The page title is formatted into the refusal text.
        If Not (ValvivioPrincipal.IsInAnyRole("Master", "Administrator") AndAlso _
                ValvivioPrincipal.PrincipalIsInRole("CanRunReports")) Then

            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        ' Each filter value gets a sentinel default below, Guid.Empty or -1, for when its checkbox
        ' is off.
        Dim SystemTransctionType As SystemTransactionType
        Dim ObjectType As ObjectType
        Dim UserID As Guid
        Dim SelectedSiteIDs As List(Of Guid)

        ' Only a lost database connection is caught here; any other exception leaves this handler.
        Try

            ' check user entered data

            If Me.SiteGridView.SelectedItems.Count = 0 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
                Exit Sub
            End If

            ' Dates are validated only when the range is enabled; equal From and To values pass,
            ' and only From later than To is refused.
            If Me.DateRangeCheckBox.IsChecked Then
                If FromDate.SelectedValue Is Nothing OrElse ToDate.SelectedValue Is Nothing Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), Me.Title)
                    Exit Sub
                End If
                If FromDate.SelectedValue > ToDate.SelectedValue Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Me.Title)
                    Exit Sub
                End If
            End If

            ' Guid.Empty stays in place when the user filter is off.
            UserID = Guid.Empty
            If Me.UpdatedByCheckBox.IsChecked Then
                UserID = DirectCast(Me.UpdatedByComboBox.SelectedValue, ValvivioPrincipal).ID
                ' Comparing a Guid with Nothing compares it with Guid.Empty, so a principal whose
                ' ID is empty is refused.
                If UserID = Nothing Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectUser"), Me.Title)
                    Exit Sub
                End If
            End If

            ' Text made only of spaces counts as empty and is refused.
            If Me.WorkstationCheckBox.IsChecked AndAlso String.IsNullOrWhiteSpace(Me.WorkstationTextBox.Text) Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectWorkstation"), Me.Title)
                Exit Sub
            End If

            ' -1 marks no action; when the box is checked, any choice whose underlying value is
            ' negative is refused.
            SystemTransctionType = CType(-1, SystemTransactionType)
            If Me.ActionCheckBox.IsChecked Then
                Dim SelectedSystemLogType As SystemLogType = DirectCast(Me.ActionComboBox.SelectedValue, SystemLogType)
                SystemTransctionType = SelectedSystemLogType.EnumValue
                If SystemTransctionType < 0 Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectAction"), Me.Title)
                    Exit Sub
                End If
            End If

            ObjectType = CType(-1, ObjectType)
            If Me.TypeCheckBox.IsChecked Then
                ' The selected value is converted straight to ObjectType; negative values are
                ' refused just as for the action.
                ObjectType = CType(Me.TypeComboBox.SelectedValue, ObjectType)
                If ObjectType < 0 Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectType"), Me.Title)
                    Exit Sub
                End If
            End If

            ' The limit must lie from 1 to 30000; for example "0" or "50000" is refused, while
            ' "30000" passes.
            If CInt(Me.MaxComboBox.Text) <= 0 OrElse CInt(Me.MaxComboBox.Text) > 30000 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseCheckMaximumNumberOfSystemLogs"), Me.Title)
                Exit Sub
            End If

            ' ok, passed user input checking, let's get the data...

            ' get the selected site ids
            SelectedSiteIDs = New List(Of Guid)
            ' Each selected grid item is read as a Site and only its ID is sent to the query.
            For Each Site As Site In Me.SiteGridView.SelectedItems
                SelectedSiteIDs.Add(Site.ID)
            Next

            ' Every filter value is passed with its checkbox flag even when unchecked, so the
            ' inactive values are the defaults set above or by the Unchecked handlers and
            ' ClearSearchCriteria.
            Me.dt = CreateReport.SystemLog(SelectedSiteIDs, _
                                           Me.IncludeLogsAcrossSites.IsChecked, _
                                           Me.DateRangeCheckBox.IsChecked, _
                                           Me.UpdatedByCheckBox.IsChecked, _
                                           Me.WorkstationCheckBox.IsChecked, _
                                           Me.ActionCheckBox.IsChecked, _
                                           Me.TypeCheckBox.IsChecked, _
                                           Me.NameCheckBox.IsChecked, _
                                           Me.ActionDetailsCheckBox.IsChecked, _
                                           CInt(Me.MaxComboBox.Text), _
                                           Me.FromDate.SelectedValue, _
                                           Me.ToDate.SelectedValue, _
                                           UserID, _
                                           Me.WorkstationTextBox.Text, _
                                           SystemTransctionType, _
                                           ObjectType, _
                                           Me.NameTextBox.Text, _
                                           Me.ActionDetailsTextBox.Text)

            ' A Nothing result ends the search with no message and the grid left empty.
            If Me.dt Is Nothing Then
                Exit Sub
            End If

            ' display information message if no record is found
            If Me.dt.Rows.Count = 0 Then
                ' With zero rows the grid stays unbound, which keeps Run Report disabled by its
                ' empty-grid check.
                HelperFunctions.DisplayInfoMessage(Utils.GetResource("NoSystemLogEntriesFoundWithSearchCriteria"), Me.Title)
                Exit Sub
            End If

            ' Binding the DefaultView is what makes LogGridView.Items non-empty for the report
            ' button.
            Me.LogGridView.ItemsSource = Me.dt.DefaultView

        Catch ex As ValvivioDatabaseConnectionLostException

            ' Covers a connection that drops after the initial CanConnect check succeeded.
            HelperFunctions.DisplayDatabaseNotFoundMessage()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the text that describes the filters for the report, one "Label: value" line per
    ''' filter, using the localized "All" for any filter that is off. It returns an empty string
    ''' when settings are not wanted, even though the caller checks the same box.
    ''' </summary>
    Private Function GetReportSettings() As String

        If Not Me.IncludeReportSettingsCheckBox.IsChecked Then
            Return String.Empty
        End If

        Dim ReportSettings As New Text.StringBuilder
        Dim AllString As String = Utils.GetResource("All")

        Dim SelectedSites As New List(Of String)
        For Each Site As Site In Me.SiteGridView.SelectedItems
            SelectedSites.Add(Site.Name)
        Next
        ' Site names are joined with ", ", for example "Sites: North, South".
        ReportSettings.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Sites"), String.Join(", ", SelectedSites)))

        ReportSettings.Append(String.Format("{0}: ", LocalizationExtension.GetResource("IncludeSystemLogsAcrossAllSites", Nothing)))
        If Me.IncludeLogsAcrossSites.IsChecked Then
            ReportSettings.AppendLine(Utils.GetResource("Selected"))
        Else
            ReportSettings.AppendLine(Utils.GetResource("NotSelected"))
        End If

        ReportSettings.Append(String.Format("{0}: ", Utils.GetResource("DateRange")))
        If Me.DateRangeCheckBox.IsChecked Then
            ' Prints the From value, the lowercased "To1" resource and the To value, in that
            ' order.
            ReportSettings.AppendLine(String.Format("{0} {1} {2}", Me.FromDate.SelectedValue, Utils.GetResource("To1").ToLower, Me.ToDate.SelectedValue))
        Else
            ReportSettings.AppendLine(AllString)
        End If

        ReportSettings.Append(String.Format("{0}: ", LocalizationExtension.GetResource("UpdatedBy", Nothing)))
        If Me.UpdatedByCheckBox.IsChecked Then
            ' The selected principal is shown through its ToString result.
            ReportSettings.AppendLine(Me.UpdatedByComboBox.SelectedValue.ToString())
        Else
            ReportSettings.AppendLine(AllString)
        End If

        ReportSettings.Append(String.Format("{0}: ", LocalizationExtension.GetResource("Action", Nothing)))
        If Me.ActionCheckBox.IsChecked Then
            ' SelectedValue is typed Object, so EnumValue is resolved by late binding at run time
            ' before being localized.
            ReportSettings.AppendLine(Utils.GetEnumResource(Me.ActionComboBox.SelectedValue.EnumValue))
        Else
            ReportSettings.AppendLine(AllString)
        End If

        ReportSettings.Append(String.Format("{0}: ", Utils.GetResource("Type")))
        If Me.TypeCheckBox.IsChecked Then
            ' The selected ObjectType is localized through its enum resource.
            ReportSettings.AppendLine(Utils.GetEnumResource(Me.TypeComboBox.SelectedValue))
        Else
            ReportSettings.AppendLine(AllString)
        End If

        ReportSettings.Append(String.Format("{0}: ", Utils.GetResource("Name")))
        If Me.NameCheckBox.IsChecked Then
            ReportSettings.AppendLine(Me.NameTextBox.Text)
        Else
            ReportSettings.AppendLine(AllString)
        End If

        ReportSettings.Append(String.Format("{0}: ", LocalizationExtension.GetResource("ActionDetails", Nothing)))
        If Me.ActionDetailsCheckBox.IsChecked Then
            ReportSettings.AppendLine(Me.ActionDetailsTextBox.Text)
        Else
            ReportSettings.AppendLine(AllString)
        End If

        ReportSettings.Append(String.Format("{0}: ", LocalizationExtension.GetResource("Workstation", Nothing)))
        If Me.WorkstationCheckBox.IsChecked Then
            ReportSettings.AppendLine(Me.WorkstationTextBox.Text)
        Else
            ReportSettings.AppendLine(AllString)
        End If

        ' The limit shown is the Content of the selected item rather than the combo's Text that
        ' the search used.
        ReportSettings.AppendLine(String.Format("{0}: {1}", LocalizationExtension.GetResource("MaxDisplayedEntries", Nothing), Me.MaxComboBox.SelectedItem.Content))

        Return ReportSettings.ToString()

    End Function

    ''' <summary>
    ''' Handles the Click event of the RunReportButton control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.RoutedEventArgs" /> instance containing the event data.</param>
    Private Sub RunReportButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

        ' Uses the run-failure message rather than the database-not-found message used by the
        ' search.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        ' An empty grid means no successful search since the last clear or failed search, so there
        ' is no dt worth reporting.
        If Me.LogGridView.Items.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("PleaseSearchForSystemLogEntries", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        Dim ReportSettings As String = String.Empty
        Dim IncludeReportSettings As Boolean = False
        ' Settings text is built only when asked for; otherwise an empty string and False go to
        ' the viewer.
        If Me.IncludeReportSettingsCheckBox.IsChecked Then
            IncludeReportSettings = True
            ReportSettings = Me.GetReportSettings()
        End If

        Try
            ' The viewer opens as a modal, maximized dialog centered on its owner and receives the
            ' same table the grid shows.
            Dim ReportWindow As New ValvivioDialogWindow()
            ReportWindow.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            ReportWindow.Content = New ReportViewerPage(Me.dt, IncludeReportSettings, ReportSettings)
            ReportWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            ReportWindow.WindowState = Windows.WindowState.Maximized
            ReportWindow.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try

    End Sub

#End Region

#Region " Search Criteria Event Handler "

    ''' <summary>
    ''' Resets the range to the whole current day; for example, on any day it gives that day at
    ''' 00:00:00 through that day at 23:59:59.
    ''' </summary>
    Private Sub DateRangeCheckBox_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DateRangeCheckBox.Unchecked

        Me.FromDate.SelectedValue = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        Me.ToDate.SelectedValue = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 23, 59, 59)

    End Sub

    ''' <summary>
    ''' Returns the user combo to its first entry so re-enabling the filter starts from a known
    ''' choice.
    ''' </summary>
    Private Sub UpdatedByCheckBox_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles UpdatedByCheckBox.Unchecked

        Me.UpdatedByComboBox.SelectedIndex = 0

    End Sub

    Private Sub WorkstationCheckBox_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles WorkstationCheckBox.Unchecked

        Me.WorkstationTextBox.Clear()

    End Sub

    ''' <summary>
    ''' Index 0 matches the first SystemLogType chosen on load.
    ''' </summary>
    Private Sub ActionCheckBox_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ActionCheckBox.Unchecked

        Me.ActionComboBox.SelectedIndex = 0

    End Sub

    Private Sub TypeCheckBox_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TypeCheckBox.Unchecked

        Me.TypeComboBox.SelectedIndex = 0

    End Sub

    Private Sub NameCheckBox_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NameCheckBox.Unchecked
        Me.NameTextBox.Clear()
    End Sub

    Private Sub ActionDetailsCheckBox_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ActionDetailsCheckBox.Unchecked
        Me.ActionDetailsTextBox.Clear()
    End Sub

#End Region

#Region " CollectionViewSource Filter Event Handlers "

    ''' <summary>
    ''' Hides ArchivedEvents from the object-type list and accepts every other value.
    ''' </summary>
    Private Sub ObjectTypes_Filter(ByVal sender As System.Object, ByVal e As System.Windows.Data.FilterEventArgs)

        ' The item is converted to ObjectType by assignment, so each filtered item must be an
        ' ObjectType value.
        Dim ObjectType As ObjectType = e.Item

        If ObjectType = ObjectType.ArchivedEvents Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If

    End Sub

#End Region

End Class
