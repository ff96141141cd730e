' Drives a page for creating, deleting, saving and running transaction reports. Each grid on the
' page shows one kind of filter (sites, transactions, credentials, devices, schedules, optional
' fields), and its selection mirrors the matching filters on CurrentReport. The "All" check boxes
' clear a grid's selection. Each programmatic selection change is wrapped in that grid's Updating
' flag, raised just before the change and lowered just after. Save, ConfirmExit and the Delete and
' Run handlers check the database connection or the current report first. They then report
' validation, permission, concurrency and lost-connection failures through message boxes instead
' of letting them escape.
Imports Telerik.Reporting
Imports System.Security
Imports System.Text
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows
Imports Telerik.Windows.Controls.ScheduleView
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools


Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

#Region "Private - Member Variables"
    ''' <summary>
    ''' The report being edited. Most handlers exit or do nothing while it is Nothing, and Save,
    ''' Delete, Run and ConfirmExit all act on it.
    ''' </summary>
    Private CurrentReport As TransactionReport
    ''' <summary>
    ''' False after Add, after a delete, or when an unsaved new report is dropped on exit. True
    ''' after a successful save or when leaving a report that already existed.
    ''' </summary>
    Private ExistingReport As Boolean
    ''' <summary>
    ''' Each Updating flag is raised only around a programmatic change to its own grid's selection
    ''' and lowered right after. Code that reads a flag can therefore tell that change apart from
    ''' one made by the user.
    ''' </summary>
    Private UpdatingTransactions As Boolean
    Private UpdatingCredentials As Boolean
    Private UpdatingPanels As Boolean
    Private UpdatingDoors As Boolean
    Private UpdatingEPlexDoors As Boolean
    Private UpdatingAuxiliaryOutputs As Boolean
    Private UpdatingInputs As Boolean
    Private UpdatingIOCBs As Boolean
    Private UpdatingFloors As Boolean
    Private UpdatingPartitions As Boolean
    Private UpdatingAreas As Boolean
    Private UpdatingZones As Boolean
    Private UpdatingSchedules As Boolean
    Private UpdatingCommonOptionalFields As Boolean
#End Region

#Region "Controls"
#End Region

#Region "Schedules"
    ''' <summary>
    ''' Rebuilds the schedule grid's selection from CurrentReport.ScheduleFilters by selecting every
    ''' row whose ID matches some filter's Filter_ID. Example: filters A and C over rows A, B, C
    ''' select rows A and C and leave B unselected.
    ''' </summary>
    Private Sub UpdateScheduleGridView()

        If ScheduleGridView Is Nothing Then Exit Sub

        'Prevent updates while a batch update is in progress
        UpdatingSchedules = True

        ' Clearing first means selections left from the previously shown report never survive.
        ' With no filters or no rows, the grid ends up with nothing selected.
        ScheduleGridView.UnselectAll()

        If CurrentReport.ScheduleFilters.Count > 0 AndAlso ScheduleGridView.Items.Count > 0 Then
            For Each row As DataRow In ScheduleGridView.Items
                ' The row's ID column must hold a Guid, or this cast throws.
                Dim scheduleId As Guid = CType(row.Item("ID"), Guid)
                Dim index = CurrentReport.ScheduleFilters.ToList().FindIndex(Function(i) i.Filter_ID = scheduleId)
                If index >= 0 Then ScheduleGridView.SelectedItems.Add(row)
            Next
        End If

        ' Lowered only after the last row is added. If a cast throws, the flag stays raised.
        UpdatingSchedules = False
    End Sub
#End Region

#Region "Selected Devices Logic"
    ''' <summary>
    ''' Checking "all devices" empties the selection of all ten device grids. If any one of those
    ''' grids is not yet created, the handler exits before clearing any of them.
    ''' </summary>
    Private Sub AllDevicesCheckBox_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AllDevicesCheckBox.Checked
        If CurrentReport IsNot Nothing Then

            If PanelGridView Is Nothing Then Exit Sub
            If DoorGridView Is Nothing Then Exit Sub
            If EPlexDoorGridView Is Nothing Then Exit Sub
            If AuxiliaryOutputGridView Is Nothing Then Exit Sub
            If InputGridView Is Nothing Then Exit Sub
            If IOCBGridView Is Nothing Then Exit Sub
            If FloorGridView Is Nothing Then Exit Sub
            If PartitionGridView Is Nothing Then Exit Sub
            If AreaGridView Is Nothing Then Exit Sub
            If ZoneGridView Is Nothing Then Exit Sub

            ' Each grid's clear is wrapped in its own flag so the cleared selection is seen as a
            ' programmatic change.
            UpdatingPanels = True
            PanelGridView.SelectedItems.Clear()
            UpdatingPanels = False

            UpdatingDoors = True
            DoorGridView.SelectedItems.Clear()
            UpdatingDoors = False

            UpdatingEPlexDoors = True
            EPlexDoorGridView.SelectedItems.Clear()
            UpdatingEPlexDoors = False

            UpdatingAuxiliaryOutputs = True
            AuxiliaryOutputGridView.SelectedItems.Clear()
            UpdatingAuxiliaryOutputs = False

            UpdatingInputs = True
            InputGridView.SelectedItems.Clear()
            UpdatingInputs = False

            UpdatingIOCBs = True
            IOCBGridView.SelectedItems.Clear()
            UpdatingIOCBs = False

            UpdatingFloors = True
            FloorGridView.SelectedItems.Clear()
            UpdatingFloors = False

            UpdatingPartitions = True
            PartitionGridView.SelectedItems.Clear()
            UpdatingPartitions = False

            UpdatingAreas = True
            AreaGridView.SelectedItems.Clear()
            UpdatingAreas = False

            UpdatingZones = True
            ZoneGridView.SelectedItems.Clear()
            UpdatingZones = False

        End If
    End Sub

    ''' <summary>
    ''' Unchecking "all people" reapplies the people filter through RefreshFilter.
    ''' </summary>
    Private Sub AllPeopleCheckBox_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AllPeopleCheckBox.Unchecked
        RefreshFilter()
    End Sub
#End Region

#Region "Credentials"
    ''' <summary>
    ''' Checking "all credentials" empties the credential grid's selection, but only once both the
    ''' report and the grid exist.
    ''' </summary>
    Private Sub AllCredentialsCheckBox_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AllCredentialsCheckBox.Checked
        If CurrentReport Is Nothing Then Exit Sub
        If CredentialGridView Is Nothing Then Exit Sub

        UpdatingCredentials = True
        CredentialGridView.SelectedItems.Clear()
        UpdatingCredentials = False
    End Sub
#End Region

#Region "Transactions"
    ''' <summary>
    ''' Same pattern as the other "All" boxes, applied to the transaction grid.
    ''' </summary>
    Private Sub AllTransactionsCheckBox_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AllTransactionsCheckBox.Checked
        If CurrentReport IsNot Nothing Then
            If TransactionGridView Is Nothing Then Exit Sub

            UpdatingTransactions = True
            TransactionGridView.SelectedItems.Clear()
            UpdatingTransactions = False
        End If
    End Sub

#End Region

#Region "Schedules"
    ''' <summary>
    ''' Same pattern again, applied to the schedule grid.
    ''' </summary>
    Private Sub AllSchedulesCheckBox_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AllSchedulesCheckBox.Checked
        If CurrentReport IsNot Nothing Then
            If ScheduleGridView Is Nothing Then Exit Sub

            UpdatingSchedules = True
            ScheduleGridView.SelectedItems.Clear()
            UpdatingSchedules = False
        End If
    End Sub
#End Region

#Region "Add/Delete"
    ''' <summary>
    ''' ExistingReport is cleared before AddReport so the new report is never treated as a stored
    ''' one. With no connection, only the add-failure message is shown.
    ''' </summary>
    Private Sub AddButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddButton.Click
        If DatabaseState.CanConnect Then
            ExistingReport = False
            AddReport()
        Else
            HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
        End If
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeleteButton.Click

        If DatabaseState.CanConnect Then
            'Make sure there is something to delete
            ' -If all else fails, show the drop down list so the user can see all the available reports
            If ReportComboBox.SelectedItem Is Nothing Then
                ' With nothing selected, the drop-down is opened so the user can pick a report to
                ' delete, and nothing is deleted.
                ReportComboBox.IsDropDownOpen = True
                Exit Sub
            End If
            'Make sure a report is selected before continuing
            If CurrentReport Is Nothing Then Exit Sub

            'Prompt the user to confirm the delete
            Dim message As String = String.Format(LocalizationExtension.GetResource("ConfirmReportDeletion", Nothing), CurrentReport.Name)
            ' MessageBoxResult.No is the default, so pressing Enter does not delete.
            If MessageBox.Show(message, Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Try
                    'Check if the report being deleted is being used by any scheduled reports.
                    Dim guiltyListOfReports As New StringBuilder
                    ' IsScheduled fills guiltyListOfReports, and that text is placed into a
                    ' second, stricter confirmation. Declining it leaves the report untouched.
                    If CurrentReport.IsScheduled(guiltyListOfReports) Then
                        message = String.Format(LocalizationExtension.GetResource("ConfirmScheduledReportDeletion", Nothing), CurrentReport.Name, guiltyListOfReports)
                        If MessageBox.Show(message, Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes Then
                            ' Both branches delete the same way: remove the report from the
                            ' collection, clear the combo box selection, and mark the page as
                            ' holding no existing report.
                            ApplicationSettings.TransactionReports.Delete(CurrentReport)
                            ReportComboBox.SelectedItem = Nothing
                            ExistingReport = False
                        End If
                    Else 'Report is not used by any scheduled reports
                        ApplicationSettings.TransactionReports.Delete(CurrentReport)
                        ReportComboBox.SelectedItem = Nothing
                        ExistingReport = False
                    End If
                Catch ex As SecurityException
                    Dim errorMessage As String = String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), Me.Title)
                    HelperFunctions.DisplayErrorMessage(errorMessage, Me.Title)
                Catch ex As ValvivioDatabaseConnectionLostException
                    HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
                Catch ex As Exception
                    CurrentReport.RejectChanges()
                    Dim errorMessage As String = CStr(LocalizationExtension.GetResource("DeleteError", Nothing))
                    ' The log entry is "Delete Error", a newline, ex.ToString, a newline, then the
                    ' stack trace.
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    HelperFunctions.DisplayErrorMessage(errorMessage, Me.Title)
                End Try
            End If
        Else
            HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
        End If
    End Sub
#End Region

#Region "Save/Confirm Exit/Refresh"
    ''' <summary>
    ''' Returns True only when CurrentReport.Save completes, either directly or through the
    ''' concurrency retry below. It returns False with no connection, with no report selected, when
    ''' validation fails, or on any caught exception.
    ''' </summary>
    Public Function Save() As Boolean
        If DatabaseState.CanConnect Then
            If ReportComboBox.SelectedItem IsNot Nothing Then
                Dim success As Boolean = False

                'Validate the main control and the current object before attempting to save
                Dim validationErrors As New List(Of String)
                Dim invalidProperties As New List(Of ValvivioValidationError)
                ' The non-short-circuit And runs both checks every time. This fills
                ' validationErrors from the bound controls and invalidProperties from the report,
                ' so every problem can be listed together.
                If ValidationHelper.IsValid(MainGrid, validationErrors) And CurrentReport.Validate(invalidProperties) Then
                    Try
                        CurrentReport.Save()
                        success = True
                        ExistingReport = True
                    Catch ex As ValvivioValidationException
                        ' Errors raised by the save itself are pushed back onto the bindings of
                        ' MainGrid so the offending fields are marked.
                        ValidationHelper.RevalidateBindings(MainGrid, ex.InvalidPropertyErrors)
                        HelperFunctions.DisplayErrorMessage(ex.Message, Me.Title)
                    Catch ex As ValvivioConcurrencyException
                        Dim header As String = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing))
                        Dim message As String = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing))
                        ' Answering No only reloads with Refresh(). Yes reloads with Refresh(True)
                        ' and calls Save again, and that call's result becomes this call's result.
                        ' Each further conflict prompts once more.
                        If MessageBox.Show(message, header, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                            ApplicationSettings.TransactionReports.Refresh()
                        Else
                            ApplicationSettings.TransactionReports.Refresh(True)
                            success = Save()
                        End If
                    Catch ex As ValvivioDatabaseConnectionLostException
                        HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
                    Catch ex As Exception
                        Dim errorText As String = CStr(LocalizationExtension.GetResource("SaveError", Nothing))
                        ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                        HelperFunctions.DisplayErrorMessage(errorText, Me.Title)
                    End Try
                Else
                    ' Marks the invalid fields on screen, then builds one message with one line
                    ' per distinct error.
                    ValidationHelper.RevalidateBindings(MainGrid, invalidProperties)

                    'Display a detailed list of all validation errors
                    Dim guiltyList As String
                    For Each vr As ValvivioValidationError In invalidProperties
                        ' Reset so a label from the previous error cannot carry over.
                        guiltyList = String.Empty 'Must reset each time through loop
                        ' Flag for the instance for better error messages.
                        If Not ((vr.Instance.GetType.GetProperty("Name") Is Nothing) OrElse String.IsNullOrWhiteSpace(vr.Instance.Name)) Then
                            guiltyList = String.Format("{0}: {1}", vr.Instance.Name, vr.ErrorMessage)
                        Else
                            guiltyList = String.Format("{0}: {1}", vr.Instance.GetType.Name, vr.ErrorMessage)
                        End If

                        ' Skips a line already gathered, so the same error from both the controls
                        ' and the report appears once.
                        If validationErrors.Contains(guiltyList) = False Then validationErrors.Add(guiltyList)
                    Next
                    Dim validationFailedText As New StringBuilder
                    For Each validationError As String In validationErrors
                        validationFailedText.AppendLine(validationError)
                    Next
                    HelperFunctions.DisplayErrorMessage(validationFailedText.ToString, Me.Title)
                End If

                Return success
            Else
                Return False
            End If
        Else
            HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns whether the page may be left. With no report loaded, or an unmodified one, the
    ''' answer is True. Yes returns whatever Save returns, No discards the changes and returns True,
    ''' and Cancel or closing the box returns False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        Dim canExit As Boolean = True

        If CurrentReport IsNot Nothing Then

            If CurrentReport.WasModified Then
                Dim question As String = CStr(LocalizationExtension.GetResource("SaveChangesQuestion", Nothing))
                Dim confirm As String = CStr(LocalizationExtension.GetResource("ConfirmExit", Nothing))
                ' No is the default button, so Enter discards the changes rather than saving.
                Select Case MessageBox.Show(question, confirm, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning, MessageBoxResult.No)
                    Case System.Windows.MessageBoxResult.Yes
                        Using New WaitCursor
                            canExit = Save()
                        End Using
                    Case System.Windows.MessageBoxResult.No
                        If CurrentReport.WasModified Then
                            Using New WaitCursor
                                ' Rolls the report back to its stored values, then redraws every
                                ' grid so the screen matches.
                                CurrentReport.RejectChanges()
                                UpdateUI()
                            End Using
                        End If

                        ' A report that was never saved is taken out of the collection so it does
                        ' not linger in the report list.
                        If CurrentReport.IsNew Then
                            ApplicationSettings.TransactionReports.Remove(CurrentReport)
                            ExistingReport = False
                        Else
                            ExistingReport = True
                        End If

                    Case Else
                        canExit = False
                End Select
            Else
                ' The same removal applies when an unsaved new report was never modified.
                If CurrentReport.IsNew Then
                    ApplicationSettings.TransactionReports.Remove(CurrentReport)
                    ExistingReport = False
                Else
                    ExistingReport = True
                End If
            End If

        End If

        Return canExit
    End Function

    ''' <summary>
    ''' Reloads all transaction reports with Refresh(True) and redraws the grids when a report is
    ''' loaded. Does nothing if the collection does not exist.
    ''' </summary>
    Public Sub Refresh()
        If ApplicationSettings.TransactionReports Is Nothing Then Exit Sub

        ApplicationSettings.TransactionReports.Refresh(True)

        If CurrentReport IsNot Nothing Then
            UpdateUI()
        End If
    End Sub

#End Region

#Region "AddReport"
    ''' <summary>
    '''     Functionality to create a new Report and add it to the list.
    ''' </summary>
    Private Sub AddReport()
        ' Clears the selection of every grid, and the people and credential filters, before
        ' creating the report, so it starts with empty grids. Only a lost connection is caught
        ' here; any other exception reaches the caller.
        Try

            UpdatingTransactions = True
            TransactionGridView.UnselectAll()
            UpdatingTransactions = False

            ClearPeopleFilter()

            ClearCredentialsFilter()
            UpdatingCredentials = True
            CredentialGridView.UnselectAll()
            UpdatingCredentials = False

            UpdatingPanels = True
            PanelGridView.UnselectAll()
            UpdatingPanels = False

            UpdatingDoors = True
            DoorGridView.UnselectAll()
            UpdatingDoors = False

            UpdatingEPlexDoors = True
            EPlexDoorGridView.UnselectAll()
            UpdatingEPlexDoors = False

            UpdatingAuxiliaryOutputs = True
            AuxiliaryOutputGridView.UnselectAll()
            UpdatingAuxiliaryOutputs = False

            UpdatingInputs = True
            InputGridView.UnselectAll()
            UpdatingInputs = False

            UpdatingIOCBs = True
            IOCBGridView.UnselectAll()
            UpdatingIOCBs = False

            UpdatingFloors = True
            FloorGridView.UnselectAll()
            UpdatingFloors = False

            UpdatingPartitions = True
            PartitionGridView.UnselectAll()
            UpdatingPartitions = False

            UpdatingAreas = True
            AreaGridView.UnselectAll()
            UpdatingAreas = False

            UpdatingZones = True
            ZoneGridView.UnselectAll()
            UpdatingZones = False

            UpdatingSchedules = True
            ScheduleGridView.UnselectAll()
            UpdatingSchedules = False

            UpdatingCommonOptionalFields = True
            CommonOptionalFieldsGridView.UnselectAll()
            UpdatingCommonOptionalFields = False

            ' The report is added to the collection before being selected, so the combo box can
            ' find it among its items.
            Dim tr As New TransactionReport
            ApplicationSettings.TransactionReports.Add(tr)
            ReportComboBox.SelectedItem = tr

            ' When exactly one site is listed, it is selected automatically. With zero or several
            ' sites, nothing is selected.
            If SiteGridView.Items.Count = 1 Then
                SiteGridView.SelectAll()
            End If

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
        End Try
    End Sub
#End Region

#Region "UpdateUI"
    ''' <summary>
    '''     Updates the grids on the page to reflect the new report
    ''' </summary>
    Private Sub UpdateUI()
        ' Redraws every grid from CurrentReport, starting with the site grid and ending with the
        ' schedule grid.
        UpdateSiteGridView()
        UpdateCommonOptionalFieldsGridView()
        UpdateTransactionGridView()
        UpdateCredentialGridView()

        UpdatePanelGridView()
        UpdateDoorGridView()
        UpdateEPlexDoorGridView()
        UpdateAuxiliaryOutputGridView()
        UpdateInputGridView()
        UpdateIOCBGridView()
        UpdateFloorGridView()
        UpdateElevatorCabsGridView()
        UpdatePartitionGridView()
        UpdateAreaGridView()
        UpdateZoneGridView()

        UpdateScheduleGridView()
    End Sub
#End Region

#Region "ReportTypeFilter"
    ''' <summary>
    ''' Filter handler for a report list view. It hides a report when any of its site filters names
    ''' a site missing from the current principal's Sites. Example: filters on sites S1 and S2, with
    ''' the user holding only S1, hide the report. A report with no site filters is shown.
    ''' </summary>
    Private Sub ReportTypeFilter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        Dim tr As TransactionReport = TryCast(e.Item, TransactionReport)

        ' If there are no transaction filters, then all transaction devices are allowed automatically.  If the user does not have any devices assigned to them, there is no sense in hiding them in this dialog.
        If tr.SiteFilters IsNot Nothing And CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites IsNot Nothing Then
            For Each filter In tr.SiteFilters
                ' Casting the current principal to ValvivioPrincipal throws if the thread's
                ' principal is of another type.
                If CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.FirstOrDefault(Function(i) i.ID = filter.Filter_ID) Is Nothing Then
                    e.Accepted = False
                    Exit Sub
                End If
            Next
        End If

        ' Reached when every site filter matched a site of the user, or when either list is
        ' Nothing.
        e.Accepted = True
    End Sub
#End Region

    ''' <summary>
    ''' Builds a generator with MakeReport and shows it in a maximized modal window centered on its
    ''' owner. ShowDialog blocks until the viewer closes.
    ''' </summary>
    Private Sub RunReportButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

        If DatabaseState.CanConnect Then

            'Make sure a report is selected before continuing
            If CurrentReport Is Nothing Then Exit Sub

            Try
                Dim rg As TransactionReportGenerator
                rg = CurrentReport.MakeReport

                Dim rv As New ValvivioDialogWindow
                rv.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
                rv.Content = New ReportViewerPage(rg)
                rv.WindowStartupLocation = WindowStartupLocation.CenterOwner
                rv.WindowState = WindowState.Maximized
                rv.ShowDialog()
            Catch ex As SecurityException
                Dim errorMessage As String = String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title)
                HelperFunctions.DisplayErrorMessage(errorMessage, Me.Title)
            Catch ex As ValvivioValidationException
                ' Unlike Save, only the bare error messages are listed, one per line, without
                ' instance names.
                Dim errorList As New StringBuilder
                For Each vr As ValvivioValidationError In ex.InvalidPropertyErrors
                    errorList.AppendLine(vr.ErrorMessage)
                Next

                HelperFunctions.DisplayErrorMessage(errorList.ToString, Me.Title)
            Catch ex As ValvivioDatabaseConnectionLostException
                ' A connection lost during generation or viewing shows the same message as having
                ' no connection at the start.
                HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            End Try

        Else
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End If

    End Sub
End Class
