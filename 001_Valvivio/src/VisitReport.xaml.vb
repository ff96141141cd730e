' Lets the user pick a visit report's parameters, then either shows the report in a maximized
' dialog or exports it to a CSV file in the user's Documents folder. Both buttons call
' ParametersCorrect first, and only then read the date range, report type, visit status, optional
' field and name boxes. The optional-field grid is bound to a local copy of
' ApplicationSettings.CommonOptionalFields. A CollectionChanged handler keeps that copy in step
' while the page is loaded and is detached on Unloaded.
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports Telerik.Windows.Data

Partial Public Class VisitReport
    'Visit information
    Private ReportOptionalField As OptionalField
    Private StartReport As Date
    Private EndReport As Date
    Private ReportType As Integer
    Private VisitStatus As VisitStatus

    Private _optionalFieldOptions As New ObservableCollection(Of OptionalField)
    Public ReadOnly Property OptionalFieldOptions As ObservableCollection(Of OptionalField)
        Get
            ' An empty copy is rebuilt from the shared settings list, and the sync handler is
            ' attached at the same moment, so later adds and removes in the settings list reach
            ' this copy.
            If _optionalFieldOptions.Count = 0 Then
                _optionalFieldOptions = New ObservableCollection(Of OptionalField)(ApplicationSettings.CommonOptionalFields)
                AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
            End If
            Return _optionalFieldOptions
        End Get
    End Property

    ''' <summary>
    ''' Each load resets the checkbox and rebuilds the grid's list, so no selection carries over
    ''' from an earlier visit to the page.
    ''' </summary>
    Private Sub VisitReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        IncludeOptionalField.IsChecked = False
        PopulateOptionalFieldsGridView()

        RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If Not ParametersCorrect() Then Exit Sub

        Try
            ' ShowDialog blocks until the viewer is closed. A lost database connection raised
            ' while building or showing the viewer is reported instead of being thrown.
            Dim window = New ValvivioDialogWindow() With {
                    .Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)),
                    .Content = New ReportViewerPage(ReportType, VisitStatus, StartReport, EndReport, GivenNameTextBox.Text, SurnameTextBox.Text, ReportOptionalField),
                    .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                    .WindowState = WindowState.Maximized
                }
            window.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub PopulateOptionalFieldsGridView()
        If OptionalFieldsGridView Is Nothing Then
            Exit Sub
        End If

        ' Clearing forces the OptionalFieldOptions getter to take a fresh copy of the settings
        ' list. Setting ItemsSource to Nothing first makes the grid rebind even when the property
        ' returns an object it already holds.
        _optionalFieldOptions.Clear()
        OptionalFieldsGridView.ItemsSource = Nothing
        OptionalFieldsGridView.ItemsSource = OptionalFieldOptions
    End Sub

    Private Sub OptionalFieldsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Only Add and Remove are mirrored. Reset, Replace and Move on the settings list leave the
        ' local copy as it is. The Contains checks keep an item from being added twice or removed
        ' when absent.
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                If e.NewItems.Count > 0 Then
                    For Each item In e.NewItems
                        If Not _optionalFieldOptions.Contains(item) Then
                            _optionalFieldOptions.Add(item)
                        End If
                    Next
                End If
            Case NotifyCollectionChangedAction.Remove
                If e.OldItems.Count > 0 Then
                    For Each item In e.OldItems
                        If _optionalFieldOptions.Contains(item) Then
                            _optionalFieldOptions.Remove(item)
                        End If
                    Next
                End If
        End Select
    End Sub

    Private Sub IncludeOptionalField_Unchecked(sender As Object, e As RoutedEventArgs) Handles IncludeOptionalField.Unchecked
        OptionalFieldsGridView.SelectedItems.Clear()
    End Sub

    ''' <summary>
    ''' The shared settings collection holds a reference to this page through the handler, so
    ''' detaching here lets the page be collected.
    ''' </summary>
    Private Sub VisitReport_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        'Remove the OptionalFieldsCollectionChanged handler
        RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
    End Sub

    Private Sub ListAllVisitorsRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles ListAllVisitorsRadioButton.Unchecked
        ' Unchecking the box raises IncludeOptionalField.Unchecked, which also clears the grid
        ' selection.
        IncludeOptionalField.IsChecked = False
    End Sub

    Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click
        If Not ParametersCorrect() Then Exit Sub

        Try
            Dim dt = CreateReport.VisitInformation(ReportType, VisitStatus, StartReport, EndReport, GivenNameTextBox.Text, SurnameTextBox.Text, ReportOptionalField)

            ' A Nothing table ends the export silently, with no file and no message.
            If dt Is Nothing Then
                Exit Sub
            End If

            Dim fileName As String = Utils.GetResource("VisitList")

            Try
                ' The folder is named after the localized "VisitList" text under the Documents
                ' folder and is created on first export.
                Dim directory As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.Personal), fileName)
                If Not IO.Directory.Exists(directory) Then
                    IO.Directory.CreateDirectory(directory)
                End If

                ' The time uses HH-mm because Windows file names can't contain a colon. A second
                ' export in the same minute gets the same name, and StreamWriter overwrites that
                ' file.
                Dim saveLocation As String = (String.Format("{0}{1} {2} {3} {4} {5}.csv", directory, fileName, Utils.GetResource("RunOn"), Now.ToString("yyyy-MM-dd"), Utils.GetResource("at"), Now.ToString("HH-mm")))

                Using write As New IO.StreamWriter(saveLocation)
                    Dim header As String()
                    Dim columnHeaders As IEnumerable(Of String)

                    ' The header array picks the table columns by name and in output order.
                    ' columnHeaders supplies the matching localized captions, and the middle-name
                    ' column appears only when the setting is on. The last caption is the chosen
                    ' optional field's name, or empty.
                    If ApplicationSettings.AppSettings.MiddleNameEnabled Then
                        columnHeaders = {Utils.GetResource("Surname"), Utils.GetResource("MiddleName"), Utils.GetResource("GivenName"), CStr(LocalizationExtension.GetResource("ArrivalTime", Nothing)), CStr(LocalizationExtension.GetResource("DepartureTime", Nothing)), CStr(LocalizationExtension.GetResource("Status", Nothing)), If(ReportOptionalField Is Nothing, "", ReportOptionalField.Name)}
                        header = {"Surname", "MiddleName", "GivenName", "Arrival", "Departure", "Status", "Value"}
                    Else
                        columnHeaders = {Utils.GetResource("Surname"), Utils.GetResource("GivenName"), CStr(LocalizationExtension.GetResource("ArrivalTime", Nothing)), CStr(LocalizationExtension.GetResource("DepartureTime", Nothing)), CStr(LocalizationExtension.GetResource("Status", Nothing)), If(ReportOptionalField Is Nothing, "", ReportOptionalField.Name)}
                        header = {"Surname", "GivenName", "Arrival", "Departure", "Status", "Value"}
                    End If

                    Dim dv = New DataView(dt)
                    ' Passing False for distinct keeps every row, including duplicates.
                    Dim tblVisitInfo As DataTable = dv.ToTable(False, header)

                    DataTableWriter.WriteDataTable(tblVisitInfo, write, True, columnHeaders)
                End Using

                ' The new CSV opens in whatever program the shell associates with the .csv
                ' extension.
                Process.Start(saveLocation)
            Catch ex As Exception
                ' Any file or launch error is shown with the export name. A lost database
                ' connection from VisitInformation is handled by the outer Catch.
                DisplayExceptionMessage(CStr(LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing)), fileName, ex)
            End Try

        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub
End Class
