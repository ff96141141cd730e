' Lets the user pick a site, groups and report options, then either shows a group access report in
' a maximized dialog or writes it as a CSV file under the user's Documents folder and opens it.
' Choosing a site makes a new SiteViewModel the DataContext and rebuilds the optional field list
' from the common fields followed by that site's fields. One CollectionChanged handler, attached
' to the common collection and to the current site's collection, then keeps that list in step.
' Both report buttons first call ParametersCorrect, which validates the input and stores the
' chosen site and optional field in fields that the buttons then read.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.MaskedInput


Public Class GroupAccessReport

    ''' <summary>
    ''' Set on site selection and read again from the combo box by PopulateOptionalFieldsGridView
    ''' and ParametersCorrect, so it always follows the current selection.
    ''' </summary>
    Private ReportSite As Site
    ''' <summary>
    ''' Written only by ParametersCorrect, which resets it to Nothing on each run; it stays Nothing
    ''' unless IncludeOptionalField is checked and the selected row is an OptionalField.
    ''' </summary>
    Private ReportOptionalField As OptionalField
    ''' <summary>
    ''' Remembers which site's OptionalFields collection carries the handler, so it can be detached
    ''' when another site is picked; Nothing before the first population.
    ''' </summary>
    Private _optionalFieldsHandlerSite As Site
    Private _optionalFieldOptions As New ObservableCollection(Of OptionalField)

    Public ReadOnly Property OptionalFieldOptions As ObservableCollection(Of OptionalField)
        Get
            ' When the backing list is empty, it is replaced by a copy of the common fields. The
            ' handler is removed before it is added, so it stays attached once however often this
            ' getter runs.
            If _optionalFieldOptions.Count = 0 Then
                _optionalFieldOptions = New ObservableCollection(Of OptionalField)(ApplicationSettings.CommonOptionalFields)
                RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
                AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
            End If
            Return _optionalFieldOptions
        End Get
    End Property


    ''' <summary>
    ''' Resets the criteria each time the control loads.
    ''' </summary>
    Private Sub GroupAccessReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        'Set default criteria.
        SiteComboBox.SelectedIndex = 0
        GroupGridView.SelectedItems.Clear()
        IncludeReaders.IsChecked = False
        IncludeSchedules.IsChecked = False
        IncludeOptionalField.IsChecked = False
        SortBySurname.IsChecked = True

        ' Setting SelectedIndex raises SelectionChanged only when the selection actually changes,
        ' so the list is populated here as well for the case where index 0 was already selected.
        If SiteComboBox.SelectedItem Is Nothing Then Exit Sub
        PopulateOptionalFieldsGridView()

    End Sub


    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        If SiteComboBox.SelectedItem Is Nothing Then Exit Sub
        ReportSite = DirectCast(SiteComboBox.SelectedItem, Site)
        If ReportSite Is Nothing Then Exit Sub
        ' The view model supplies the ActiveGroups that the report buttons compare against the
        ' grid selection.
        Me.DataContext = New SiteViewModel(ReportSite)
        PopulateOptionalFieldsGridView()
    End Sub


    Private Sub PopulateOptionalFieldsGridView()

        ReportSite = DirectCast(SiteComboBox.SelectedItem, Site)
        If ReportSite Is Nothing Then Exit Sub
        ' Returns early if the grid field is not yet set.
        If OptionalFieldsGridView Is Nothing Then Exit Sub

        Using New WaitCursor()

            ' The list is refilled with common fields first, then the site's fields; for example,
            ' 2 common and 3 site fields give 5 rows in that order.
            _optionalFieldOptions.Clear()
            _optionalFieldOptions.AddRange(ApplicationSettings.CommonOptionalFields)
            _optionalFieldOptions.AddRange(ReportSite.OptionalFields)

        End Using

        ' Clearing ItemsSource first makes the grid rebind even when the getter returns the same
        ' collection instance.
        OptionalFieldsGridView.ItemsSource = Nothing
        OptionalFieldsGridView.ItemsSource = OptionalFieldOptions
        ' Detaching the previous site's handler before attaching the new one stops a site that is
        ' no longer shown from changing the list, and stops handlers piling up when switching A,
        ' B, A.
        If _optionalFieldsHandlerSite IsNot Nothing Then
            RemoveHandler _optionalFieldsHandlerSite.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        End If
        _optionalFieldsHandlerSite = ReportSite
        AddHandler ReportSite.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged

    End Sub


    Private Sub OptionalFieldsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        ' Only Add and Remove are mirrored; Replace, Move and Reset on a source collection leave
        ' the list unchanged until the next population.
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                If e.NewItems.Count > 0 Then
                    For Each newItem In e.NewItems
                        ' The Contains check prevents a duplicate row when an added item is
                        ' already in the list.
                        If Not _optionalFieldOptions.Contains(DirectCast(newItem, OptionalField)) Then
                            _optionalFieldOptions.Add(DirectCast(newItem, OptionalField))
                        End If
                    Next
                End If


            Case Specialized.NotifyCollectionChangedAction.Remove
                If e.OldItems.Count > 0 Then
                    For Each oldItem In e.OldItems
                        If _optionalFieldOptions.Contains(DirectCast(oldItem, OptionalField)) Then
                            _optionalFieldOptions.Remove(DirectCast(oldItem, OptionalField))
                        End If
                    Next
                End If

        End Select

    End Sub

#Region "Run Report"

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

        If Not ParametersCorrect() Then Exit Sub

        Dim allGroups As Boolean
        Dim selectedGroupIDs As New List(Of Guid)

        allGroups = False
        ' With 5 active groups and 5 rows selected, allGroups becomes True and no IDs are sent;
        ' with 3 selected, the three group IDs are sent and allGroups stays False.
        If GroupGridView.SelectedItems.Count = DirectCast(DataContext, SiteViewModel).ActiveGroups.Count Then
            allGroups = True
        Else
            For Each selectedItem In GroupGridView.SelectedItems
                Dim selectedGroup As Group = DirectCast(selectedItem, Group)
                selectedGroupIDs.Add(selectedGroup.ID)
            Next
        End If

        ' Guid.Empty and an empty name are what the report receives when no optional field was
        ' chosen.
        Dim optionalFieldID As Guid = Guid.Empty
        Dim optionalFieldName As String = String.Empty
        If ReportOptionalField IsNot Nothing Then
            optionalFieldID = ReportOptionalField.ID
            optionalFieldName = ReportOptionalField.Name
        End If

        Try
            Dim newWin As New ValvivioDialogWindow
            newWin.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            newWin.Content = New ReportViewerPage(ReportSite, selectedGroupIDs, allGroups, IncludeReaders.IsChecked, _
                                                  IncludeSchedules.IsChecked, IncludeOptionalField.IsChecked, _
                                                  optionalFieldID, optionalFieldName, SortBySurname.IsChecked)
            newWin.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            newWin.WindowState = Windows.WindowState.Maximized
            ' ShowDialog blocks until the viewer closes; a lost connection raised while the viewer
            ' is built or shown is reported by the catch below.
            newWin.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try

    End Sub


    Private Sub IncludeOptionalField_Unchecked(sender As Object, e As RoutedEventArgs) Handles IncludeOptionalField.Unchecked
        ' Clearing the selection means that re-checking the box requires a fresh choice of field.
        OptionalFieldsGridView.SelectedItems.Clear()
    End Sub

    ''' <summary>
    ''' Checks run in order and the first failure shows its message and returns False: database
    ''' reachable, permission, site selected, at least one group, then the optional field if
    ''' requested.
    ''' </summary>
    Private Function ParametersCorrect() As Boolean

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return False
        End If

        ' Fails only when the principal has neither role; either role alone is enough.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso _
           Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups") Then
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Return False
        End If

        ReportSite = DirectCast(SiteComboBox.SelectedItem, Site)

        If ReportSite Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Return False
        End If

        If GroupGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectGroup"), Title)
            Return False
        End If

        ' Reset first so that a field chosen for an earlier run is not reused once the box is
        ' unchecked.
        ReportOptionalField = Nothing
        If IncludeOptionalField.IsChecked Then
            If OptionalFieldsGridView.SelectedItem Is Nothing Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectOptionalField"), Title)
                Return False
            End If
            ' TryCast yields Nothing for a non-OptionalField row, which the buttons treat as no
            ' optional field.
            ReportOptionalField = TryCast(OptionalFieldsGridView.SelectedItem, OptionalField)
        End If

        Return True

    End Function

#End Region

#Region "Export Report"

    Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click

        If Not ParametersCorrect() Then Exit Sub

        Dim allGroups As Boolean
        Dim selectedGroupIDs As New List(Of Guid)

        allGroups = False
        ' Here the selection is compared with the site's active groups. When all are selected, the ID
        ' list stays empty and allGroups is passed instead.
        If GroupGridView.SelectedItems.Count = DirectCast(DataContext, SiteViewModel).ActiveGroups.Count Then
            allGroups = True
        Else
            For Each selectedItem In GroupGridView.SelectedItems
                Dim selectedGroup As Group = DirectCast(selectedItem, Group)
                selectedGroupIDs.Add(selectedGroup.ID)
            Next
        End If

        Dim optionalFieldID As Guid = Guid.Empty
        Dim optionalFieldName As String = String.Empty
        If ReportOptionalField IsNot Nothing Then
            optionalFieldID = ReportOptionalField.ID
            ' Unlike the viewer path, the name passes through DataTableWriter.ReplaceQuotes
            ' because it becomes a CSV header.
            optionalFieldName = DataTableWriter.ReplaceQuotes(ReportOptionalField.Name)
        End If

        Try
            Dim reportDataSet As DataSet = CreateReport.GroupAccess(ReportSite.ID, selectedGroupIDs, allGroups, _
                                                                    IncludeReaders.IsChecked, IncludeSchedules.IsChecked, _
                                                                    IncludeOptionalField.IsChecked, optionalFieldID, _
                                                                    SortBySurname.IsChecked, True)

            ' A Nothing data set ends the export without a message or a file.
            If reportDataSet Is Nothing Then Exit Sub

            Dim reportSelectedFields As IEnumerable(Of String)
            Dim selectedFields As String()

            Try
                ' The folder is Documents\<Title>\ and is created on first export.
                Dim folderName As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Title)
                If Not Directory.Exists(folderName) Then
                    Directory.CreateDirectory(folderName)
                End If
                Dim outputFile As String
                ' Time is formatted as HH-mm with a hyphen because a colon is not allowed in
                ' Windows file names.
                outputFile = String.Format("{0} {1} {2} {3} {4} {5}.csv", folderName, Title, Utils.GetResource("RunOn"), Now.ToString("yyyy-MM-dd"), Utils.GetResource("at"), Now.ToString("HH-mm"))

                Using sw As New StreamWriter(outputFile)

                    ' With readers included, the whole GroupAccessWithReaders table is written
                    ' with nine headers, the last being the optional field name, which is empty
                    ' when no field was chosen.
                    If IncludeReaders.IsChecked Then
                        reportSelectedFields = {Utils.GetResource("Surname"), Utils.GetResource("GivenName"), _
                                           Utils.GetResource("Credential"), Utils.GetResource("Group") & " #", _
                                           Utils.GetResource("Group"), Utils.GetResource("Reader") & " #", _
                                           Utils.GetResource("Reader"), Utils.GetResource("Schedule"), _
                                           optionalFieldName}
                        DataTableWriter.WriteDataTable(reportDataSet.Tables("GroupAccessWithReaders"), sw, _
                                                       True, reportSelectedFields)
                    Else
                        If ReportOptionalField Is Nothing Then
                            reportSelectedFields = {Utils.GetResource("Surname"), Utils.GetResource("GivenName"), _
                                               Utils.GetResource("Credential"), Utils.GetResource("Group") & " #", _
                                               Utils.GetResource("Group")}
                            selectedFields = {"Surname", "GivenName", "Number", "GroupNumber", "Name"}
                        Else
                            reportSelectedFields = {Utils.GetResource("Surname"), Utils.GetResource("GivenName"), _
                                               Utils.GetResource("Credential"), Utils.GetResource("Group") & " #", _
                                               Utils.GetResource("Group"), optionalFieldName}
                            selectedFields = {"Surname", "GivenName", "Number", "GroupNumber", "Name", "OptionalField"}
                        End If

                        ' Without readers, the GroupAccess table is projected to the listed
                        ' columns in that order, so each header lines up with its column; passing
                        ' False to ToTable keeps duplicate rows.
                        Dim dv As New DataView(reportDataSet.Tables("GroupAccess"))
                        Dim reportDataTable As DataTable = dv.ToTable(False, selectedFields)
                        DataTableWriter.WriteDataTable(reportDataTable, sw, True, reportSelectedFields)
                    End If

                End Using


                ' Hands the finished CSV to the shell so it opens in the application associated
                ' with .csv.
                Process.Start(outputFile)

            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessage(CStr(ResourceTools.LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing)), Title, ex)
                Exit Sub
            End Try
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try


    End Sub

#End Region

End Class
