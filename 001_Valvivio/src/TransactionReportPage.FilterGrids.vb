Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

''' <summary>
''' The page's lists and the handlers that keep the selected report's filters in step with them.
''' Each grid's selection mirrors one kind of filter of CurrentReport: DataLoaded re-selects the
''' filtered rows once a grid has its rows, SelectionChanged adds and removes filters for the rows
''' the user picks. The Updating flags mark selection changes made by code, which the
''' SelectionChanged handlers ignore.
''' </summary>
Partial Public Class TransactionReportPage

    ''' <summary>
    ''' Each Updating flag is set only while code changes one grid's selection, so that grid's
    ''' SelectionChanged handler returns at once and does not turn those changes back into added or
    ''' removed filters.
    ''' </summary>
    Private UpdatingSites As Boolean
    Private UpdatingElevatorCabs As Boolean

    ''' <summary>
    ''' Fills every list that does not depend on the report chosen; the device grids are filled
    ''' later by LoadSiteDevices from the report's sites.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' The report combo box reads its reports through this view source, so the saved
        ' transaction reports become its items.
        CType(Resources("ReportsViewSource"), CollectionViewSource).Source = ApplicationSettings.TransactionReports

        ' CType throws if the thread's principal is not a ValvivioPrincipal, so the page can only
        ' be built once that principal is in place; its sites feed both the site grid and the
        ' credential site box.
        Dim principal = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        SiteGridView.ItemsSource = principal.Sites
        CredentialSiteFilterComboBox.ItemsSource = principal.Sites
        PersonTypeFilterComboBox.ItemsSource = ApplicationSettings.PersonTypes
        CommonOptionalFieldsGridView.ItemsSource = ApplicationSettings.CommonOptionalFields

        ' Every transaction type, shown by its localized name.
        TransactionGridView.ItemsSource = (From value As TransactionType In [Enum].GetValues(GetType(TransactionType))
                                           Select New TransTypes(value)).OrderBy(Function(t) t.FriendlyName).ToList

        ' Index 0 is the entry QuickActionComboBox_SelectionChanged returns the box to after each
        ' action.
        QuickActionComboBox.ItemsSource = [Enum].GetValues(GetType(TransactionReportQuickAction))
        QuickActionComboBox.SelectedIndex = 0

        ' The schedule rows are DataRows with ID and Name, as UpdateScheduleGridView reads them.
        Dim schedules As New DataTable
        ' The column names and the Guid type must match what RowID reads from a DataRow, or
        ' finding schedule rows by ID fails.
        schedules.Columns.Add("ID", GetType(Guid))
        schedules.Columns.Add("Name", GetType(String))
        For Each schedule In ApplicationSettings.TimeZones
            schedules.Rows.Add(schedule.ID, schedule.Name)
        Next
        ' The grid's items are the DataRows themselves, so the schedule rows handed to
        ' SelectionChanged are DataRows, not business objects.
        ScheduleGridView.ItemsSource = schedules.Rows

        ' The People tab's search boxes look the people up as they change.
        AddHandler CType(Resources("SearchCriteria"), PersonSearchCriteria).PropertyChanged, Sub(sender, e) RefreshFilter()
    End Sub

    ''' <summary>
    ''' Loaded can run more than once for the same page, so the handler is removed before it is
    ''' added; removing one that is not attached does nothing, and the page ends up with exactly one
    ''' subscription.
    ''' </summary>
    Private Sub TransactionReportPage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' NavigationService_Navigating detaches itself once leaving is confirmed.
        If NavigationService IsNot Nothing Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
            AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        End If
    End Sub

#Region "Report"
    ''' <summary>
    ''' Switching reports rebinds the whole page to the new report, then fills the grids so their
    ''' selections show that report's filters.
    ''' </summary>
    Private Sub ReportComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ReportComboBox.SelectionChanged
        CurrentReport = TryCast(ReportComboBox.SelectedItem, TransactionReport)

        ' The report's settings are bound through the data context of the main grid.
        MainGrid.DataContext = CurrentReport
        ' With no report, every control under the main grid is disabled, and nothing below runs.
        MainGrid.IsEnabled = CurrentReport IsNot Nothing
        If CurrentReport Is Nothing Then Exit Sub

        ' Set after the Nothing check, since IsNew needs a report.
        ExistingReport = Not CurrentReport.IsNew

        ' The flag makes FromDateTime_SelectionChanged ignore these two assignments, so showing
        ' the report's stored dates never rewrites them, e.g. a one-day report's end date being
        ' recomputed from its start.
        UpdatingDates = True
        FromDateTime.SelectedValue = CurrentReport.FromDate
        ToDateTime.SelectedValue = CurrentReport.ToDate
        UpdatingDates = False

        ' The devices come from the report's sites; the other grids are re-selected from its filters.
        LoadSiteDevices()
        ' The device grids are rebound first; their DataLoaded handlers then re-select the rows
        ' named in the new report's filters.
        LoadReportPeople()
        RefreshFilter()
        UpdateUI()
    End Sub
#End Region

#Region "Dates"
    Private UpdatingDates As Boolean

    Private Sub FromDateTime_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles FromDateTime.SelectionChanged
        ' A cleared date box leaves the report's start date as it was.
        If UpdatingDates OrElse CurrentReport Is Nothing OrElse Not FromDateTime.SelectedValue.HasValue Then Exit Sub

        CurrentReport.FromDate = FromDateTime.SelectedValue.Value

        ' A one-day report ends at the last second of the day it starts on.
        If OneDayRadioButton.IsChecked Then
            UpdatingDates = True
            ' Date drops the time, so a start at 14:30 on any day gives an end of midnight after
            ' it minus one second, 23:59:59 on that same day.
            CurrentReport.ToDate = CurrentReport.FromDate.Date.AddDays(1).AddSeconds(-1)
            ToDateTime.SelectedValue = CurrentReport.ToDate
            UpdatingDates = False
        End If
    End Sub

    ''' <summary>
    ''' The number of days of a "last days" report: the report runs from midnight that many days
    ''' ago until now.
    ''' </summary>
    Private Sub DayPicker_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles DayPicker.TextChanged
        If CurrentReport Is Nothing Then Exit Sub

        Dim days As Integer
        ' The upper bound is the number of whole days since Date.MinValue, so Today.AddDays(-days)
        ' can never fall below the earliest date and throw; text that is not a number, or is 0 or
        ' less, changes nothing.
        If Not Integer.TryParse(DayPicker.Text, days) OrElse days < 1 OrElse days > (Date.Today - Date.MinValue).Days Then Exit Sub

        ' Typing a valid count selects the "last days" option, so the radio button follows the
        ' box.
        LastDaysRadioButton.IsChecked = True
        UpdatingDates = True
        ' With 7, the report starts at midnight seven days before today and ends at this moment,
        ' so it covers seven whole days plus today so far.
        CurrentReport.FromDate = Date.Today.AddDays(-days)
        CurrentReport.ToDate = Date.Now
        FromDateTime.SelectedValue = CurrentReport.FromDate
        ToDateTime.SelectedValue = CurrentReport.ToDate
        UpdatingDates = False
    End Sub
#End Region

#Region "Filters"
    ''' <summary>
    ''' The IDs of the report's filters of one kind.
    ''' </summary>
    Private Function FilterIDs(ByVal filterType As ReportFilterType) As List(Of Guid)
        ' Filters without an ID are skipped: transaction filters carry a TransactionType instead
        ' and are added with no ID.
        Return CurrentReport.Filters.Where(Function(f) f.FilterType = filterType AndAlso f.Filter_ID.HasValue).Select(Function(f) f.Filter_ID.Value).ToList
    End Function

    ''' <summary>
    ''' Adds a filter for each row the user selected and drops the filter of each row the user
    ''' deselected. Rows carry their ID; a row already in the report adds nothing.
    ''' </summary>
    Private Sub ApplySelection(ByVal filterType As ReportFilterType, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The IDs are read once before the loop, so the rows added below are checked only against
        ' filters that existed when the event arrived.
        Dim existing = FilterIDs(filterType)
        For Each item In e.AddedItems
            Dim id As Guid = RowID(item)
            ' Filters are made with the row's ID and no transaction type.
            If Not existing.Contains(id) Then CurrentReport.AddFilter(filterType, id, Nothing)
        Next
        For Each item In e.RemovedItems
            Dim id As Guid = RowID(item)
            ' A filter with no ID compares to Nothing and counts as no match, and only the first
            ' filter with this kind and ID is removed.
            Dim filter = CurrentReport.Filters.FirstOrDefault(Function(f) f.FilterType = filterType AndAlso f.Filter_ID = id)
            If filter IsNot Nothing Then CurrentReport.Filters.Remove(filter)
        Next
    End Sub

    ''' <summary>
    ''' The ID of a grid row: a business object's ID or a DataRow's "ID" column.
    ''' </summary>
    Private Shared Function RowID(ByVal item As Object) As Guid
        ' Schedule rows are DataRows; every other grid row is expected to inherit Base, and any
        ' other type makes the cast throw.
        If TypeOf item Is DataRow Then Return CType(CType(item, DataRow).Item("ID"), Guid)
        Return CType(item, Base).ID
    End Function

    ''' <summary>
    ''' Selects the rows of a grid whose IDs are among the report's filters of one kind.
    ''' </summary>
    Private Sub SelectFilteredRows(ByVal grid As RadGridView, ByVal filterType As ReportFilterType)
        ' Rows from an earlier report are cleared even when there is no report or no filter of
        ' this kind; callers set their Updating flag, since this unselecting raises
        ' SelectionChanged with removed rows that would otherwise delete filters.
        grid.UnselectAll()
        If CurrentReport Is Nothing Then Exit Sub

        Dim ids = FilterIDs(filterType)
        ' With no filters of this kind there is nothing to select, so the rows are not scanned.
        If ids.Count = 0 Then Exit Sub
        For Each item In grid.Items
            ' Only rows the grid holds can be selected, so a filter whose device or site is not in
            ' the grid stays in the report without showing.
            If ids.Contains(RowID(item)) Then grid.SelectedItems.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' A specific choice in a grid that has an "all" box means the user no longer wants all.
    ''' </summary>
    Private Shared Sub UncheckAll(ByVal allCheckBox As CheckBox, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Deselecting rows alone leaves the "all" box as it is; only a newly picked row clears it.
        If e.AddedItems.Count > 0 Then allCheckBox.IsChecked = False
    End Sub
#End Region

#Region "Sites"
    Private Sub UpdateSiteGridView()
        If SiteGridView Is Nothing Then Exit Sub
        ' The site grid's items are set once in the constructor, so this re-selection runs on
        ' DataLoaded and whenever a report is chosen.
        UpdatingSites = True
        SelectFilteredRows(SiteGridView, ReportFilterType.Site)
        UpdatingSites = False
    End Sub

    Private Sub SiteGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles SiteGridView.DataLoaded
        UpdateSiteGridView()
    End Sub

    Private Sub SiteGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteGridView.SelectionChanged
        ' The flag check keeps UpdateSiteGridView's own unselecting and selecting from removing
        ' and re-adding site filters.
        If UpdatingSites OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Site, e)

        ' The devices offered are those of the selected sites, and the people found theirs.
        LoadSiteDevices()
        UpdateUI()
        RefreshFilter()
    End Sub

    ''' <summary>
    ''' Fills the device grids with the devices of the report's sites.
    ''' </summary>
    Private Sub LoadSiteDevices()
        Dim siteIDs = FilterIDs(ReportFilterType.Site)
        ' Only the user's own sites are matched, so a site filter whose site is not among the
        ' principal's sites contributes no devices.
        Dim sites = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Where(Function(s) siteIDs.Contains(s.ID)).ToList
        ' Every panel of those sites goes to the panel grid; the ACUs give doors, outputs, inputs
        ' and IOCBs, and the ICUs the intrusion partitions, zones and areas.
        Dim panels = sites.SelectMany(Function(s) s.Panels.Cast(Of Panel)).ToList
        Dim acus = panels.OfType(Of ACU).ToList
        Dim icus = panels.OfType(Of ICU).ToList
        Dim banks = sites.SelectMany(Function(s) s.Banks.Cast(Of Bank)).ToList

        PanelGridView.ItemsSource = panels
        DoorGridView.ItemsSource = acus.SelectMany(Function(p) p.Doors.Cast(Of Door)).ToList
        ' A door assigned to more than one door group would otherwise be listed once for each
        ' group, so Distinct keeps one row per door.
        EPlexDoorGridView.ItemsSource = sites.SelectMany(Function(s) s.DoorGroups.Cast(Of DoorGroup)).SelectMany(Function(g) g.AssignedDoors.Cast(Of EPlexDoor)).Distinct.ToList
        AuxiliaryOutputGridView.ItemsSource = acus.SelectMany(Function(p) p.AuxiliaryOutputs.Cast(Of AuxiliaryOutput)).ToList
        InputGridView.ItemsSource = acus.SelectMany(Function(p) p.Inputs.Cast(Of Input)).ToList
        ' Each ACU's IOCB inputs come first, followed by its IOCB outputs, in one list.
        IOCBGridView.ItemsSource = acus.SelectMany(Function(p) p.IOCBInputs.Cast(Of IOCB).Concat(p.IOCBOutputs.Cast(Of IOCB))).ToList
        FloorGridView.ItemsSource = banks.SelectMany(Function(b) b.Floors.Cast(Of Floor)).ToList
        ' The readers in the cabs of the banks: transactions of the cabs are made at these readers.
        ElevatorCabsGridView.ItemsSource = banks.SelectMany(Function(b) b.ECUs.Cast(Of ECU)).SelectMany(Function(c) c.Readers.Cast(Of Reader)).ToList
        ' Setting each ItemsSource raises that grid's DataLoaded, whose handler re-selects the
        ' rows named in the report's filters.
        PartitionGridView.ItemsSource = icus.SelectMany(Function(p) p.Partitions.Cast(Of IntrusionPartition)).ToList
        ZoneGridView.ItemsSource = icus.SelectMany(Function(p) p.Zones.Cast(Of IntrusionZone)).ToList
        AreaGridView.ItemsSource = icus.SelectMany(Function(p) p.Areas.Cast(Of IntrusionArea)).ToList
    End Sub
#End Region

#Region "Common optional fields"
    Private Sub UpdateCommonOptionalFieldsGridView()
        If CommonOptionalFieldsGridView Is Nothing Then Exit Sub
        ' Same pattern as the site grid: the flag keeps the re-selection from changing the common
        ' optional field filters.
        UpdatingCommonOptionalFields = True
        SelectFilteredRows(CommonOptionalFieldsGridView, ReportFilterType.CommonOptionalField)
        UpdatingCommonOptionalFields = False
    End Sub

    Private Sub CommonOptionalFieldsGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles CommonOptionalFieldsGridView.DataLoaded
        UpdateCommonOptionalFieldsGridView()
    End Sub

    Private Sub CommonOptionalFieldsGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles CommonOptionalFieldsGridView.SelectionChanged
        If UpdatingCommonOptionalFields OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.CommonOptionalField, e)
    End Sub
#End Region

#Region "Transactions"
    ''' <summary>
    ''' Transaction filters hold a TransactionType and no ID, so this grid cannot use
    ''' SelectFilteredRows and matches each row's enum value instead.
    ''' </summary>
    Private Sub UpdateTransactionGridView()
        If TransactionGridView Is Nothing Then Exit Sub
        UpdatingTransactions = True
        TransactionGridView.UnselectAll()
        If CurrentReport IsNot Nothing Then
            ' The types are read once into a list, then each row is checked against it.
            Dim types = CurrentReport.Filters.Where(Function(f) f.FilterType = ReportFilterType.Transaction).Select(Function(f) f.TransactionType).ToList
            For Each item As TransTypes In TransactionGridView.Items
                If types.Contains(item.EnumValue) Then TransactionGridView.SelectedItems.Add(item)
            Next
        End If
        UpdatingTransactions = False
    End Sub

    Private Sub TransactionGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles TransactionGridView.DataLoaded
        UpdateTransactionGridView()
    End Sub

    Private Sub TransactionGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles TransactionGridView.SelectionChanged
        If UpdatingTransactions OrElse CurrentReport Is Nothing Then Exit Sub

        ' A type already in the report adds no second filter; the new filter has no ID and carries
        ' the type.
        For Each item As TransTypes In e.AddedItems
            If Not CurrentReport.Filters.Any(Function(f) f.FilterType = ReportFilterType.Transaction AndAlso f.TransactionType = item.EnumValue) Then
                CurrentReport.AddFilter(ReportFilterType.Transaction, Nothing, item.EnumValue)
            End If
        Next
        For Each item As TransTypes In e.RemovedItems
            ' Only the first filter of the type is removed.
            Dim filter = CurrentReport.Filters.FirstOrDefault(Function(f) f.FilterType = ReportFilterType.Transaction AndAlso f.TransactionType = item.EnumValue)
            If filter IsNot Nothing Then CurrentReport.Filters.Remove(filter)
        Next
        UncheckAll(AllTransactionsCheckBox, e)

        ' SelectTransactionsNamed only changes the grid's selection; the rows it adds come back
        ' into this handler as added items, which get their own filters, and rows already selected
        ' are skipped, so the nesting ends.
        If IncludeSimilarTransactions.IsChecked AndAlso e.AddedItems.Count > 0 Then
            SelectTransactionsNamed(e.AddedItems.Cast(Of TransTypes).Select(Function(t) t.EnumValue.ToString))
        End If
    End Sub

    ''' <summary>
    ''' Adds to the selection every transaction type whose name starts with one of the given names:
    ''' AccessDenied brings in AccessDeniedTimeZoneViolation, AccessDeniedAntipassback and the rest.
    ''' </summary>
    Private Sub SelectTransactionsNamed(ByVal names As IEnumerable(Of String))
        ' The names are copied to a list once, because the prefix test below runs for every row.
        Dim prefixes = names.ToList
        For Each item As TransTypes In TransactionGridView.Items
            Dim name = item.EnumValue.ToString
            ' The match ignores case and needs only the start of the name, so the prefix "Comm"
            ' selects every type whose name begins with those letters.
            If Not TransactionGridView.SelectedItems.Contains(item) AndAlso prefixes.Any(Function(p) name.StartsWith(p, StringComparison.OrdinalIgnoreCase)) Then
                TransactionGridView.SelectedItems.Add(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checking the box widens the current selection; unchecking it removes nothing.
    ''' </summary>
    Private Sub IncludeSimilarTransactions_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles IncludeSimilarTransactions.Checked
        If CurrentReport Is Nothing Then Exit Sub
        SelectTransactionsNamed(TransactionGridView.SelectedItems.Cast(Of TransTypes).Select(Function(t) t.EnumValue.ToString).ToList)
    End Sub

    ''' <summary>
    ''' A quick action selects a family of transactions at once, then the box shows its caption
    ''' again.
    ''' </summary>
    Private Sub QuickActionComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles QuickActionComboBox.SelectionChanged
        If CurrentReport Is Nothing OrElse QuickActionComboBox.SelectedItem Is Nothing Then Exit Sub

        ' The cast needs the box's items to be TransactionReportQuickAction values, as the
        ' constructor sets them.
        Select Case CType(QuickActionComboBox.SelectedItem, TransactionReportQuickAction)
            Case TransactionReportQuickAction.AccessGranted
                SelectTransactionsNamed({"AccessGranted"})
            Case TransactionReportQuickAction.AccessDenied
                SelectTransactionsNamed({"AccessDenied"})
            Case TransactionReportQuickAction.Communications
                SelectTransactionsNamed({"Comm"})
            Case TransactionReportQuickAction.Intrusion
                SelectTransactionsNamed({"Intrusion"})
            Case TransactionReportQuickAction.Holidays
                SelectTransactionsNamed({"Holiday"})
            Case TransactionReportQuickAction.Schedules
                SelectTransactionsNamed({"TimeZone"})
            ' A value with no prefix here selects nothing and leaves the box alone, which also
            ' stops the reset below from running again when its own change comes back into this
            ' handler.
            Case Else
                Exit Sub
        End Select

        ' Showing the caption entry again lets the same action be chosen a second time.
        QuickActionComboBox.SelectedIndex = 0
    End Sub
#End Region

#Region "People"
    Private Sub PeopleGrid_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PeopleGrid.Loaded
        ' Nothing is chosen until the user picks people.
        PeopleGrid.UnselectAll()
    End Sub

    Private Sub PeopleGrid_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles PeopleGrid.SelectionChanged
        ' People can only be added while at least one found person is selected.
        AddPeopleButton.IsEnabled = PeopleGrid.SelectedItems.Count > 0
    End Sub

    ''' <summary>
    ''' Looks the people up again with the search boxes and the report's sites.
    ''' </summary>
    Private Sub RefreshFilter()
        ' With "all people" checked, the found list is not looked up again and stays as it is.
        If CurrentReport Is Nothing OrElse AllPeopleCheckBox.IsChecked Then Exit Sub

        Dim criteria = CType(FindResource("SearchCriteria"), PersonSearchCriteria)
        ' The site IDs are rebuilt from the report's site filters each time, so the people found
        ' always follow the sites currently chosen.
        criteria.SiteIDs.Clear()
        criteria.SiteIDs.AddRange(FilterIDs(ReportFilterType.Site))
        ' With no sites chosen the found list is emptied and no query is run.
        If criteria.SiteIDs.Count = 0 Then
            PeopleGrid.ItemsSource = Nothing
            Exit Sub
        End If

        Using New WaitCursor
            ' People already in the report stay on the right only.
            Dim chosen = FilterIDs(ReportFilterType.Person)
            ' People already held as person filters are left out, so a person appears either in
            ' the found list or in the chosen list, never both.
            PeopleGrid.ItemsSource = SortPeople(CreateReport.GetReportPeople(criteria).Where(Function(p) Not chosen.Contains(p.ID)), PeopleSortComboBox)
        End Using
    End Sub

    ''' <summary>
    ''' Shows the report's people on the right.
    ''' </summary>
    Private Sub LoadReportPeople()
        ' A Person is built from the ID of each person filter in the report.
        SelectedPeopleGrid.ItemsSource = SortPeople(FilterIDs(ReportFilterType.Person).Select(Function(id) New Person(id)), SelectedPeopleSortComboBox)
    End Sub

    ''' <summary>
    ''' The people in the order the sort box names: by surname or by given name.
    ''' </summary>
    Private Shared Function SortPeople(ByVal people As IEnumerable(Of Person), ByVal sortBox As ComboBox) As List(Of Person)
        ' The tag "GivenName" sorts by given name and then surname; any other tag, or no
        ' selection, sorts by surname and then given name.
        Dim sortItem = TryCast(sortBox.SelectedItem, ComboBoxItem)
        If sortItem IsNot Nothing AndAlso CStr(sortItem.Tag) = "GivenName" Then
            Return people.OrderBy(Function(p) p.GivenName).ThenBy(Function(p) p.Surname).ToList
        End If
        Return people.OrderBy(Function(p) p.Surname).ThenBy(Function(p) p.GivenName).ToList
    End Function

    Private Sub PeopleSortComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles PeopleSortComboBox.SelectionChanged
        ' The handler can run before the grid exists or while it holds no list; either way there
        ' is nothing to sort.
        If PeopleGrid Is Nothing OrElse PeopleGrid.ItemsSource Is Nothing Then Exit Sub
        PeopleGrid.ItemsSource = SortPeople(PeopleGrid.ItemsSource.Cast(Of Person), PeopleSortComboBox)
    End Sub

    Private Sub SelectedPeopleSortComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SelectedPeopleSortComboBox.SelectionChanged
        If SelectedPeopleGrid Is Nothing OrElse SelectedPeopleGrid.ItemsSource Is Nothing Then Exit Sub
        SelectedPeopleGrid.ItemsSource = SortPeople(SelectedPeopleGrid.ItemsSource.Cast(Of Person), SelectedPeopleSortComboBox)
    End Sub

    ''' <summary>
    ''' Moves the chosen people into the report.
    ''' </summary>
    Private Sub AddPeopleButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddPeopleButton.Click
        If CurrentReport Is Nothing OrElse PeopleGrid.SelectedItems.Count = 0 Then Exit Sub

        ' The selection is copied before the grids are rebound below, since rebinding clears it.
        Dim moved = PeopleGrid.SelectedItems.Cast(Of Person).ToList
        For Each person In moved
            ' No duplicate check is needed, because the found list already excludes people who are
            ' in the report.
            CurrentReport.AddFilter(ReportFilterType.Person, person.ID, Nothing)
        Next
        ' Picking specific people means the report no longer covers all people.
        AllPeopleCheckBox.IsChecked = False

        ' The moved people leave the found list without a new lookup.
        PeopleGrid.ItemsSource = PeopleGrid.ItemsSource.Cast(Of Person).Except(moved).ToList
        ' The chosen grid may have no list yet, in which case the moved people become its whole
        ' list.
        SelectedPeopleGrid.ItemsSource = SortPeople(If(SelectedPeopleGrid.ItemsSource, New List(Of Person)).Cast(Of Person).Concat(moved), SelectedPeopleSortComboBox)
    End Sub

    ''' <summary>
    ''' Takes the chosen people out of the report.
    ''' </summary>
    Private Sub RemovePeopleButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RemovePeopleButton.Click
        If CurrentReport Is Nothing OrElse SelectedPeopleGrid.SelectedItems.Count = 0 Then Exit Sub

        Dim moved = SelectedPeopleGrid.SelectedItems.Cast(Of Person).ToList
        For Each person In moved
            ' A filter with no ID never matches, and only the first filter for the person is
            ' removed.
            Dim filter = CurrentReport.Filters.FirstOrDefault(Function(f) f.FilterType = ReportFilterType.Person AndAlso f.Filter_ID = person.ID)
            If filter IsNot Nothing Then CurrentReport.Filters.Remove(filter)
        Next

        SelectedPeopleGrid.ItemsSource = SelectedPeopleGrid.ItemsSource.Cast(Of Person).Except(moved).ToList
        ' A new lookup lets the removed people show up again among the found people when they
        ' still match the search boxes and sites.
        RefreshFilter()
    End Sub

    Private Sub ClearPeopleButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearPeopleButton.Click
        ClearPeopleFilter()
        RefreshFilter()
    End Sub

    ''' <summary>
    ''' Empties the search boxes and the list of people found.
    ''' </summary>
    Private Sub ClearPeopleFilter()
        Dim criteria = CType(FindResource("SearchCriteria"), PersonSearchCriteria)
        criteria.ClearSearchCriteria()
        ' The person type box is cleared here too, besides the boxes that ClearSearchCriteria
        ' empties.
        criteria.PersonType = Nothing
        PeopleGrid.ItemsSource = Nothing
        ' The select-all box is cleared so it does not stay checked over a list that is now empty.
        SearchSelectAll.IsChecked = False
    End Sub

    Private Sub SelectAllSearch(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clicking the box selects or unselects every found person; a box that is neither checked
        ' nor unchecked unselects them.
        If SearchSelectAll.IsChecked Then PeopleGrid.SelectAll() Else PeopleGrid.UnselectAll()
    End Sub

    Private Sub SelectAllReportPeople(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If ReportPeopleSelectAll.IsChecked Then SelectedPeopleGrid.SelectAll() Else SelectedPeopleGrid.UnselectAll()
    End Sub
#End Region

#Region "Credentials"
    Private Sub UpdateCredentialGridView()
        If CredentialGridView Is Nothing Then Exit Sub
        ' The credential grid is refilled by each search, and DataLoaded then re-selects the
        ' credentials already in the report.
        UpdatingCredentials = True
        SelectFilteredRows(CredentialGridView, ReportFilterType.Credential)
        UpdatingCredentials = False
    End Sub

    Private Sub CredentialGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles CredentialGridView.DataLoaded
        UpdateCredentialGridView()
    End Sub

    Private Sub CredentialGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles CredentialGridView.SelectionChanged
        If UpdatingCredentials OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Credential, e)
        ' Picking a credential clears the "all credentials" box.
        UncheckAll(AllCredentialsCheckBox, e)
    End Sub

    ''' <summary>
    ''' Finds the credentials matching the boxes, on the chosen site or on the user's working sites.
    ''' </summary>
    Private Sub SearchCredentialsButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SearchCredentialsButton.Click
        ' As in the export, checking the connection first shows the setup message instead of a
        ' failed query.
        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        Dim principal = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim site = TryCast(CredentialSiteFilterComboBox.SelectedItem, Site)
        ' Guid.Empty stands for no site chosen.
        Dim siteID As Guid = If(site Is Nothing, Guid.Empty, site.ID)

        Using New WaitCursor
            Dim found = CreateReport.TransactionsGetCredentials(siteID, principal.ID, principal.SessionID, ActiveCredentialsOnlyCheckBox.IsChecked = True,
                                                                IncludeDeletedCredentialsCheckBox.IsChecked = True, CredentialNumberFilter.Text, GroupNameFilter.Text)

            ' The person and PIN boxes narrow the list further.
            If Not String.IsNullOrWhiteSpace(PersonNameFilter.Text) Then
                ' Matching ignores case and finds the text anywhere in the name; credentials with
                ' no person are dropped whenever this box has text.
                found = found.Where(Function(c) c.Person IsNot Nothing AndAlso c.Person.Name.IndexOf(PersonNameFilter.Text, StringComparison.CurrentCultureIgnoreCase) >= 0)
            End If
            If Not String.IsNullOrWhiteSpace(PINNumberFilter.Text) Then
                ' The PIN is converted to text and matched anywhere in it, so "12" matches 4123.
                found = found.Where(Function(c) CStr(c.PINNumber).Contains(PINNumberFilter.Text))
            End If

            ' ToList runs the narrowing filters here, inside the wait cursor, and the grid's
            ' DataLoaded then re-selects the credentials already in the report.
            CredentialGridView.ItemsSource = found.ToList
        End Using
    End Sub

    Private Sub ClearCredentialsButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearCredentialsButton.Click
        ClearCredentialsFilter()
    End Sub

    ''' <summary>
    ''' Empties the credential search boxes and the credentials found.
    ''' </summary>
    Private Sub ClearCredentialsFilter()
        CredentialNumberFilter.Clear()
        PersonNameFilter.Clear()
        PINNumberFilter.Clear()
        GroupNameFilter.Clear()
        ' Clearing the site box makes the next search pass Guid.Empty.
        CredentialSiteFilterComboBox.SelectedItem = Nothing
        ActiveCredentialsOnlyCheckBox.IsChecked = False
        IncludeDeletedCredentialsCheckBox.IsChecked = False
        ' Emptying the grid only clears what is shown; the report's credential filters stay.
        CredentialGridView.ItemsSource = Nothing
    End Sub
#End Region

#Region "Devices"
    ''' <summary>
    ''' Each device grid follows the site grid's pattern: its own flag is set while its rows are
    ''' re-selected from one filter kind.
    ''' </summary>
    Private Sub UpdatePanelGridView()
        If PanelGridView Is Nothing Then Exit Sub
        UpdatingPanels = True
        SelectFilteredRows(PanelGridView, ReportFilterType.Panel)
        UpdatingPanels = False
    End Sub

    Private Sub UpdateDoorGridView()
        If DoorGridView Is Nothing Then Exit Sub
        UpdatingDoors = True
        SelectFilteredRows(DoorGridView, ReportFilterType.Door)
        UpdatingDoors = False
    End Sub

    Private Sub UpdateEPlexDoorGridView()
        If EPlexDoorGridView Is Nothing Then Exit Sub
        UpdatingEPlexDoors = True
        SelectFilteredRows(EPlexDoorGridView, ReportFilterType.EPlexDoor)
        UpdatingEPlexDoors = False
    End Sub

    Private Sub UpdateAuxiliaryOutputGridView()
        If AuxiliaryOutputGridView Is Nothing Then Exit Sub
        UpdatingAuxiliaryOutputs = True
        SelectFilteredRows(AuxiliaryOutputGridView, ReportFilterType.AuxiliaryOutput)
        UpdatingAuxiliaryOutputs = False
    End Sub

    Private Sub UpdateInputGridView()
        If InputGridView Is Nothing Then Exit Sub
        UpdatingInputs = True
        SelectFilteredRows(InputGridView, ReportFilterType.Input)
        UpdatingInputs = False
    End Sub

    Private Sub UpdateIOCBGridView()
        If IOCBGridView Is Nothing Then Exit Sub
        UpdatingIOCBs = True
        SelectFilteredRows(IOCBGridView, ReportFilterType.IOCB)
        UpdatingIOCBs = False
    End Sub

    Private Sub UpdateFloorGridView()
        If FloorGridView Is Nothing Then Exit Sub
        UpdatingFloors = True
        SelectFilteredRows(FloorGridView, ReportFilterType.Floor)
        UpdatingFloors = False
    End Sub

    Private Sub UpdateElevatorCabsGridView()
        If ElevatorCabsGridView Is Nothing Then Exit Sub
        UpdatingElevatorCabs = True
        ' The elevator cab grid lists readers, so its filters are of the Reader kind.
        SelectFilteredRows(ElevatorCabsGridView, ReportFilterType.Reader)
        UpdatingElevatorCabs = False
    End Sub

    Private Sub UpdatePartitionGridView()
        If PartitionGridView Is Nothing Then Exit Sub
        UpdatingPartitions = True
        SelectFilteredRows(PartitionGridView, ReportFilterType.Partition)
        UpdatingPartitions = False
    End Sub

    Private Sub UpdateAreaGridView()
        If AreaGridView Is Nothing Then Exit Sub
        UpdatingAreas = True
        SelectFilteredRows(AreaGridView, ReportFilterType.Area)
        UpdatingAreas = False
    End Sub

    Private Sub UpdateZoneGridView()
        If ZoneGridView Is Nothing Then Exit Sub
        UpdatingZones = True
        SelectFilteredRows(ZoneGridView, ReportFilterType.Zone)
        UpdatingZones = False
    End Sub

    Private Sub PanelGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles PanelGridView.DataLoaded
        UpdatePanelGridView()
    End Sub

    ''' <summary>
    ''' Every device grid clears the same "all devices" box when a row is picked.
    ''' </summary>
    Private Sub PanelGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles PanelGridView.SelectionChanged
        If UpdatingPanels OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Panel, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub DoorGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles DoorGridView.DataLoaded
        UpdateDoorGridView()
    End Sub

    Private Sub DoorGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles DoorGridView.SelectionChanged
        If UpdatingDoors OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Door, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub EPlexDoorGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles EPlexDoorGridView.DataLoaded
        UpdateEPlexDoorGridView()
    End Sub

    Private Sub EPlexDoorGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles EPlexDoorGridView.SelectionChanged
        If UpdatingEPlexDoors OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.EPlexDoor, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub AuxiliaryOutputGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles AuxiliaryOutputGridView.DataLoaded
        UpdateAuxiliaryOutputGridView()
    End Sub

    Private Sub AuxiliaryOutputGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles AuxiliaryOutputGridView.SelectionChanged
        If UpdatingAuxiliaryOutputs OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.AuxiliaryOutput, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub InputGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles InputGridView.DataLoaded
        UpdateInputGridView()
    End Sub

    Private Sub InputGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles InputGridView.SelectionChanged
        If UpdatingInputs OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Input, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub IOCBGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles IOCBGridView.DataLoaded
        UpdateIOCBGridView()
    End Sub

    Private Sub IOCBGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles IOCBGridView.SelectionChanged
        If UpdatingIOCBs OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.IOCB, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub FloorGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles FloorGridView.DataLoaded
        UpdateFloorGridView()
    End Sub

    Private Sub FloorGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles FloorGridView.SelectionChanged
        If UpdatingFloors OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Floor, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub ElevatorCabsGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles ElevatorCabsGridView.DataLoaded
        UpdateElevatorCabsGridView()
    End Sub

    Private Sub ElevatorCabsGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ElevatorCabsGridView.SelectionChanged
        If UpdatingElevatorCabs OrElse CurrentReport Is Nothing Then Exit Sub
        ' Cab readers are filtered as readers, to match UpdateElevatorCabsGridView.
        ApplySelection(ReportFilterType.Reader, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub PartitionGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles PartitionGridView.DataLoaded
        UpdatePartitionGridView()
    End Sub

    Private Sub PartitionGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles PartitionGridView.SelectionChanged
        If UpdatingPartitions OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Partition, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub ZoneGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles ZoneGridView.DataLoaded
        UpdateZoneGridView()
    End Sub

    Private Sub ZoneGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ZoneGridView.SelectionChanged
        If UpdatingZones OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Zone, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub

    Private Sub AreaGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles AreaGridView.DataLoaded
        UpdateAreaGridView()
    End Sub

    Private Sub AreaGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles AreaGridView.SelectionChanged
        If UpdatingAreas OrElse CurrentReport Is Nothing Then Exit Sub
        ApplySelection(ReportFilterType.Area, e)
        UncheckAll(AllDevicesCheckBox, e)
    End Sub
#End Region

#Region "Schedules"
    Private Sub ScheduleGridView_DataLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles ScheduleGridView.DataLoaded
        ' The schedule rows are fixed in the constructor, so this re-selection only brings the
        ' grid in line with the report's filters.
        UpdateScheduleGridView()
    End Sub

    Private Sub ScheduleGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ScheduleGridView.SelectionChanged
        If UpdatingSchedules OrElse CurrentReport Is Nothing Then Exit Sub
        ' The rows are DataRows, which RowID reads through the "ID" column, and their filters are
        ' of the TimeZone kind.
        ApplySelection(ReportFilterType.TimeZone, e)
        UncheckAll(AllSchedulesCheckBox, e)
    End Sub
#End Region

End Class
