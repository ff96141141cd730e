Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security
Imports System.Windows
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools

Partial Public Class TotalPeopleByHourReportPage
    Implements INotifyPropertyChanged


#Region " Private Members "

    Dim CurrentReport As TotalPeopleByHourReport

    ''' <summary>
    ''' Set while the grid is being refilled so that ReaderGridView_SelectionChanged does not write
    ''' the Clear, UnselectAll and re-selection back into CurrentReport.Readers as if the user had
    ''' made them.
    ''' </summary>
    Dim UpdatingReaders As Boolean

    ''' <summary>
    ''' Set while the combo box is being put back to the site whose report is still open.
    ''' </summary>
    Dim RevertingSite As Boolean

    Dim ReportReaders As New ObservableCollection(Of Reader)

#End Region

#Region " Constructors "

    Public Sub New()

        InitializeComponent()

    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Setting SelectedIndex raises SiteComboBox_SelectionChanged, which also fills the grid.
    ''' </summary>
    Private Sub TotalPeopleByHourReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Select the first item in the combo box on load if possible
        SiteComboBox.SelectedIndex = 0

        ' Fill the grid with data
        PopulateReaderGridView()

        ' Initialize focus
        ReaderGridView.Focus()

        ' In case the user tries to navigate away from this page
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

    End Sub


    ''' <summary>
    ''' Offers to save the previous site's report before PopulateReaderGridView replaces
    ''' CurrentReport with the new site's report.
    ''' </summary>
    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged

        ' Ignore if there are no items
        If SiteComboBox.SelectedItem Is Nothing Then Return

        ' Ignore the change back to the site whose report is still open
        If RevertingSite Then Return

        ' Check for changes
        If ConfirmExit() = False Then

            ' Stay on the current site's report
            If e.RemovedItems.Count > 0 Then
                RevertingSite = True
                SiteComboBox.SelectedItem = e.RemovedItems(0)
                RevertingSite = False
            End If
            Return

        End If

        ' Update content
        PopulateReaderGridView()

    End Sub


#End Region

#Region " Methods "

    Private Sub PopulateReaderGridView()

        ' Attempt to get currently selected site
        Dim selectedSite As Site = TryCast(SiteComboBox.SelectedItem, Site)
        If selectedSite Is Nothing Then Exit Sub

        ' Get the report
        CurrentReport = selectedSite.TotalPeopleByHourReport
        ' CurrentReport has already been set to Nothing for a site without a report, so Save,
        ' ConfirmExit and the selection handler do nothing until a site with a report is chosen.
        If CurrentReport Is Nothing Then Exit Sub

        ' If there's no GridView, don't bother to change the data because it will crash
        If ReaderGridView Is Nothing Then Exit Sub

        ' Flag that we're updating the collection so that the event handler that normally
        ' keeps everything synced is halted
        UpdatingReaders = True

        ' Wait cursor
        Using New WaitCursor

            ReportReaders.Clear()

            ' Fill in current sites source collection to display
            If Not SiteComboBox.SelectedItem.Panels Is Nothing Then

                ' Get all readers in the list
                For Each sitePanel As Panel In SiteComboBox.SelectedItem.Panels
                    ' The runtime type must be exactly ACU, so a panel of a type derived from ACU
                    ' contributes no readers.
                    If sitePanel.GetType Is GetType(ACU) AndAlso TryCast(sitePanel, ACU).Readers IsNot Nothing Then
                        For Each panelReader As Reader In CType(sitePanel, ACU).Readers
                            ReportReaders.Add(panelReader)
                        Next
                    End If
                Next

            End If

            ' Now, we have to force WPF to reload the source items or else it will get confused
            ' and grab the ones it had before every time
            ReaderGridView.ItemsSource = Nothing
            ' ReportReaders is the same collection every time, so clearing ItemsSource first makes
            ' the grid rebuild its rows from the refilled collection.
            ReaderGridView.ItemsSource = ReportReaders

            ' Unselect all items by default
            ReaderGridView.UnselectAll()

            ' Now select the currently selected items
            If CurrentReport.Readers.Count > 0 AndAlso ReaderGridView.Items.Count <> 0 Then

                ' Cycle through each reader currently assigned to this Report
                For Each gridReader As Reader In ReaderGridView.Items

                    ' Matched by ID rather than by reference, since the report's readers and the
                    ' site's panel readers need not be the same objects.
                    Dim Report = CurrentReport.Readers.ToList.FindIndex(Function(x) Object.Equals(x.ID, gridReader.ID))

                    ' If the reader is in the report, add it to the selected readers so it is highlighted in the grid.
                    If Report >= 0 Then
                        ' Adding to SelectedItems raises SelectionChanged, which the
                        ' UpdatingReaders flag keeps from changing the report.
                        ReaderGridView.SelectedItems.Add(gridReader)
                    End If
                Next
            End If
        End Using

        ' See comment at beginning of sub
        UpdatingReaders = False

    End Sub


    Public Function Save() As Boolean

        ' Make sure the database is connected
        If DatabaseState.CanConnect = False Then

            ' Display an error message
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))

            ' Return "false" to indicate save failed
            Return False

        End If

        ' Ignore if there are no items
        If CurrentReport Is Nothing Then Return False

        ' Assume the save will fail
        Dim SaveStatus As Boolean = False

        ' Validate entries
        Dim ErrorMessages As New List(Of String)
        ' The condition below uses Or, not OrElse, so the report is validated even when the page
        ' fails, and both sets of errors are shown together.
        Dim ValidationErrors As New List(Of ValvivioValidationError)

        ' Conduct the validation
        If ValidationHelper.IsValid(Me, ErrorMessages) = False Or CurrentReport.Validate(ValidationErrors) = False Then

            ' Fix the property names in the validation errors
            For Each Err As ValvivioValidationError In ValidationErrors

                ' Turn error messages into text
                Dim Message As String

                ' Errors are labelled by instance name when there is one, otherwise by type name,
                ' giving "name: message"; an identical message is listed only once.
                If String.IsNullOrWhiteSpace(Err.InstanceName) = False Then

                    ' Key
                    Message = String.Format("{0}: {1}", Err.InstanceName, Err.ErrorMessage)

                Else

                    ' Type value
                    Message = String.Format("{0}: {1}", Err.Instance.GetType.Name, Err.ErrorMessage)

                End If

                ' Add the error message
                If Not ErrorMessages.Contains(Message) Then ErrorMessages.Add(Message)

                ' A property "Name" on an instance of type T becomes "T.Name", so the page can
                ' find the bound control for it.
                Dim newpropertynames As New ObservableCollection(Of String)

                For Each name As String In Err.PropertyNames
                    newpropertynames.Add(String.Format("{0}.{1}", Err.Instance.GetType.Name, name))
                Next
                Err.PropertyNames = newpropertynames
                ' This must come after the loop above, which still reads the type of the original
                ' instance.
                Err.Instance = CurrentReport.Parent

            Next

            ' Use all errors to highlight the possible validation problems on the page
            ValidationHelperOld.ShowValidationErrors(Me, ValidationErrors)

            ' Show an error message
            Dim ErrorMessageBuilder As New System.Text.StringBuilder
            For Each Message In ErrorMessages
                ErrorMessageBuilder.AppendLine(Message)
            Next
            HelperFunctions.DisplayErrorMessage(ErrorMessageBuilder.ToString, Title)

        Else

            Try

                ' Wait cursor
                Using New WaitCursor

                    ' Try the db save
                    CurrentReport.Save()

                    ' Only reached when CurrentReport.Save returns without throwing, so any caught
                    ' exception leaves the result False.
                    SaveStatus = True

                End Using

            Catch ex As ValvivioValidationException

                ' Rebind to remove visual validation errors
                ValidationHelper.RevalidateBindings(Me, ex.InvalidPropertyErrors)

                ' Display the exception's message
                HelperFunctions.DisplayErrorMessage(ex.Message, Title)

            Catch ex As ValvivioConcurrencyException

                ' Ask the user if they want to force the save anyways
                Dim ConcurrencyMessageBoxResult As MessageBoxResult = MessageBox.Show(CStr(LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing)), CStr(LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

                ' No drops local edits by refreshing; Yes refreshes with force and saves again,
                ' and a further conflict asks again.
                If ConcurrencyMessageBoxResult = MessageBoxResult.No Then

                    ' Refresh the report
                    CurrentReport.Refresh(False, False)

                Else

                    ' Force a refresh and save
                    CurrentReport.Refresh(True, False)
                    ' The repeated Save checks the connection and validation again before writing.
                    SaveStatus = Save()

                End If

            Catch ex As ValvivioDatabaseConnectionLostException

                ' Display an error message
                HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))

            End Try

        End If

        Return SaveStatus

    End Function


    Public Function ConfirmExit() As Boolean

        ' Without a report there is nothing unsaved, so leaving is allowed.
        If CurrentReport Is Nothing Then Return True

        ' Assume positive response
        Dim GoToNextPage As Boolean = True

        If CurrentReport.WasModified = True Then

            ' Yes leaves only if the save succeeds, No discards the changes and leaves, and Cancel
            ' or closing the box stays.
            Dim NavigateAwayMsgBoxAnswer As MessageBoxResult = MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveChangesQuestion", Nothing)), CStr(LocalizationExtension.GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)

            Select Case NavigateAwayMsgBoxAnswer

                Case MessageBoxResult.Yes

                    Using New WaitCursor

                        ' Go to the next page if save succeeds
                        GoToNextPage = Save()

                    End Using

                Case MessageBoxResult.No

                    Using New WaitCursor

                        ' Reject all changes by reloading from the DB
                        CurrentReport.RejectChanges()

                    End Using

                Case Else

                    ' Cancel the navigation
                    GoToNextPage = False

            End Select

        End If

        Return GoToNextPage

    End Function


    ''' <summary>
    ''' Reloads the currently loaded report if possible
    ''' </summary>
    Public Sub Refresh()

        If CurrentReport Is Nothing Then Exit Sub

        ' Force refresh
        CurrentReport.Refresh(True, False)

        ' Reload the grid
        PopulateReaderGridView()

    End Sub

#End Region

#Region " INotifyPropertyChanged "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' Make sure the database is connected
        If DatabaseState.CanConnect = False Then

            ' Display an error message
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))

            ' Abort
            Exit Sub

        End If

        ' Falls back to the selected site when the grid has not yet loaded a report.
        If CurrentReport Is Nothing Then

            ' See if there's currently a selected Site with no Report
            Dim selectedSite = CType(SiteComboBox.SelectedItem, Site)
            If selectedSite Is Nothing Then Exit Sub

            ' Get the report
            CurrentReport = selectedSite.TotalPeopleByHourReport
            If CurrentReport Is Nothing Then Exit Sub

        End If

        ' A report with no readers cannot be run, so the user is asked to select some first.
        If CurrentReport.Readers.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectReaders"), Title)
            Exit Sub
        End If

        ' Run the Report for Printing
        Try

            Dim _totalreport As TotalPeopleByHourReportGenerator = CurrentReport.MakeReport
            Dim reportDialog As ValvivioDialogWindow = New ValvivioDialogWindow()
            reportDialog.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            reportDialog.Content = New ReportViewerPage(_totalreport)
            reportDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            reportDialog.WindowState = WindowState.Maximized
            ' Blocks until the viewer window is closed.
            reportDialog.ShowDialog()

        Catch ex As SecurityException

            ' No permission
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)

        Catch ex As ValvivioValidationException

            HelperFunctions.DisplayErrorMessage(ex.Message, Title)

        Catch ex As ValvivioDatabaseConnectionLostException

            ' Display an error message
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))

        End Try
    End Sub

    ''' <summary>
    ''' AndAlso means that with no database connection, navigation is cancelled without any prompt.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As Navigation.NavigatingCancelEventArgs)

        ' In the event the connection is lost, exit silently
        ' Otherwise, ask for permission to leave
        If DatabaseState.CanConnect = True AndAlso ConfirmExit() = True Then

            ' We are safe to move on
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        Else

            ' Stay
            e.Cancel = True

        End If

    End Sub

    Private Sub ReaderGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles ReaderGridView.Loaded
        ' Fill the grid with data
        PopulateReaderGridView()
    End Sub

    ''' <summary>
    ''' Keeps CurrentReport.Readers in step with the grid's selection, removing deselected readers
    ''' first and then adding newly selected ones.
    ''' </summary>
    Private Sub ReaderGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles ReaderGridView.SelectionChanged

        ' Only proceed if we have an item collection
        If CurrentReport Is Nothing Then Exit Sub

        ' Stop if we are adding readers
        If UpdatingReaders Then Return

        ' Cycle through each reader being unselected and remove them from the collection
        For Each staticReader As Reader In e.RemovedItems

            ' Looked up by ID, because the report may hold a different object for the same reader.
            Dim reportReader As Reader = CurrentReport.Readers.ToList.Find(Function(x) Object.Equals(x.ID, staticReader.ID))

            ' If the reader is in the report, remove it.
            If reportReader IsNot Nothing Then CurrentReport.Readers.Remove(reportReader)

        Next

        ' Cycle through each reader being added and add them to the collection
        For Each staticReader As Reader In e.AddedItems

            ' Adds the grid's own reader object only when no reader with that ID is already
            ' present, so the report never holds duplicates.
            Dim readerIndex = CurrentReport.Readers.ToList.FindIndex(Function(x) Object.Equals(x.ID, staticReader.ID))

            ' If the reader is not in the report, add it.
            If readerIndex = -1 Then CurrentReport.Readers.Add(staticReader)

        Next

    End Sub

End Class
