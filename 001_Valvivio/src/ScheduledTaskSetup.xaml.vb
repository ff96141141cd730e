Imports System.Threading
Imports System.Windows.Navigation
Imports Valvivio.ResourceTools

''' <summary>
''' The scheduled transaction reports: the list of tasks (search) and the task being edited
''' (details), with the report each task runs, its format and the address it is mailed to. The
''' scheduled database backup has its own tab in DatabaseMaintenanceSetup.
''' </summary>
Public Class ScheduledTaskSetup

    ''' <summary>
    ''' Raised when the list of tasks is shown: only refresh applies there.
    ''' </summary>
    Public Event SearchDisplayed()
    ''' <summary>
    ''' Raised when a task is opened: its details can be saved.
    ''' </summary>
    Public Event DetailsDisplayed()

    Public Sub New()
        InitializeComponent()
        ScheduledTaskGridView.ItemsSource = New CollectionViewSource With {.Source = ApplicationSettings.ScheduledTasks}.View
        ' The grid reads the shared task list through a view, so this filter hides the other
        ' schedule types without removing them from ApplicationSettings.ScheduledTasks. The lambda
        ' casts each item, so every item in that list must be a ScheduledTask.
        CType(ScheduledTaskGridView.ItemsSource, ComponentModel.ICollectionView).Filter = Function(task) CType(task, ScheduledTask).Type = Enums.ScheduleType.TransactionReport
        TransactionReportComboBox.ItemsSource = ApplicationSettings.TransactionReports

        ' One box per weekday, in the order of the current culture's week.
        Dim format = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
        For offset As Integer = 0 To 6
            ' The days are counted from the culture's first day and wrap around with Mod 7. When
            ' the first day is Monday (1), offsets 0 to 5 give Monday to Saturday, and offset 6
            ' gives (1 + 6) Mod 7 = 0, Sunday, in the last box.
            Dim day = CType((CInt(format.FirstDayOfWeek) + offset) Mod 7, DayOfWeek)
            ' Tag holds the DayOfWeek that ShowDetails and RunDay_Click read back, so the box
            ' order does not matter to them.
            Dim dayBox As New CheckBox With {.Content = format.GetAbbreviatedDayName(day), .Tag = day, .Margin = New Thickness(0, 0, 8, 0)}
            ' The handler is on Click, not Checked, so only a user's click changes the task.
            ' ShowDetails setting IsChecked does not raise Click.
            AddHandler dayBox.Click, AddressOf RunDay_Click
            RunDaysPanel.Children.Add(dayBox)
        Next
    End Sub

    ''' <summary>
    ''' The task being edited, or Nothing while the list is shown.
    ''' </summary>
    Private ReadOnly Property SelectedScheduledTask As ScheduledTask
        Get
            ' DetailsGrid's DataContext is the only record of which task is open. ShowSearch
            ' clears it, so Save, ConfirmExit and RunDay_Click find no task while the list is
            ' shown.
            Return TryCast(DetailsGrid.DataContext, ScheduledTask)
        End Get
    End Property

    ''' <summary>
    ''' Loaded runs again each time the page is shown. Removing the handler before adding it keeps
    ''' exactly one subscription, and the removal does nothing when the handler is not attached.
    ''' </summary>
    Private Sub ScheduledTaskSetup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' NavigationService_Navigating removes the handler when leaving is allowed.
        RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        ' The page always opens on the list.
        ShowSearch()
    End Sub

#Region " Search and details "
    Private Sub ShowSearch()
        DetailsGrid.DataContext = Nothing
        DetailsPanel.Visibility = Visibility.Collapsed
        SearchPanel.Visibility = Visibility.Visible
        RaiseEvent SearchDisplayed()
    End Sub

    Private Sub ShowDetails(ByVal task As ScheduledTask)
        ' The weekday boxes are not bound, so they are set from task.RunsOn each time a task is
        ' opened.
        DetailsGrid.DataContext = task
        For Each dayBox As CheckBox In RunDaysPanel.Children
            dayBox.IsChecked = task.RunsOn(CType(dayBox.Tag, DayOfWeek))
        Next
        SearchPanel.Visibility = Visibility.Collapsed
        DetailsPanel.Visibility = Visibility.Visible
        ' The host can enable saving once the details are shown.
        RaiseEvent DetailsDisplayed()
    End Sub

    ''' <summary>
    ''' Double-clicking a task in the list opens it; a single click only selects it for Delete.
    ''' </summary>
    Private Sub ScheduledTaskGridView_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles ScheduledTaskGridView.MouseDoubleClick
        Dim task = TryCast(ScheduledTaskGridView.SelectedItem, ScheduledTask)
        ' A double-click with no task selected opens nothing.
        If task IsNot Nothing Then ShowDetails(task)
    End Sub

    ''' <summary>
    ''' A weekday box turns the task's run on that day on or off.
    ''' </summary>
    Private Sub RunDay_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dayBox = CType(sender, CheckBox)
        ' IsChecked is nullable, and "= True" turns Nothing into False. The ?. skips the call when
        ' no task is open.
        SelectedScheduledTask?.SetRunsOn(CType(dayBox.Tag, DayOfWeek), dayBox.IsChecked = True)
    End Sub

    Private Sub BackButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BackButton.Click
        ' Back uses the same unsaved-changes prompt as leaving the page, and returns to the list
        ' only when leaving is allowed.
        ConfirmExit(True)
    End Sub
#End Region

#Region " Add and delete "
    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AddButton.Click
        ' The user's rights are checked before the database connection, so a user without the
        ' Master role gets only the permission message.
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If Not DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
            Return
        End If

        ' The new task is shown in the details at once for editing.
        ShowDetails(ApplicationSettings.ScheduledTasks.Create(Enums.ScheduleType.TransactionReport))
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DeleteButton.Click
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If Not DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
            Return
        End If

        ' Delete acts on the grid's selection, not on an open task, and does nothing when no task
        ' is selected.
        Dim task = TryCast(ScheduledTaskGridView.SelectedItem, ScheduledTask)
        If task Is Nothing Then Return

        ' No is the default button, so pressing Enter keeps the task.
        If MessageBox.Show(String.Format(LocalizationExtension.GetResource("ConfirmDeletionOf"), task.Name), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
            Try
                ApplicationSettings.ScheduledTasks.Remove(task)
            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
            Catch ex As Exception
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DeleteError")), Me.Title)
            End Try
        End If
    End Sub
#End Region

#Region " Save, refresh and exit "
    ''' <summary>
    ''' Saves the task being edited; True when it was written.
    ''' </summary>
    Public Function Save() As Boolean
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        If Not DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
            Return False
        End If

        Dim task = SelectedScheduledTask
        ' With the list shown there is no task to save, so nothing is written.
        If task Is Nothing Then Return False

        Dim errorList As New List(Of String)
        Dim validationErrorList As New List(Of ValvivioValidationError)
        ' AndAlso runs task.Validate only when the on-screen fields are valid. When the fields are
        ' invalid, validationErrorList stays empty and only the field errors are shown.
        If ValidationHelper.IsValid(DetailsGrid, errorList) AndAlso task.Validate(validationErrorList) Then
            Try
                task.Save()
                ' This is the only path that returns True.
                Return True
            Catch ex As ValvivioConcurrencyException
                ' On a concurrency conflict, No reloads with Refresh(False) and falls through to
                ' return False. Yes reloads with Refresh(True) and tries Save again, which asks
                ' once more if the conflict repeats.
                If MessageBox.Show(CStr(LocalizationExtension.GetResource("ConcurrencyExceptionMessage")), CStr(LocalizationExtension.GetResource("ConcurrencyExceptionTitle")), MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                    ApplicationSettings.ScheduledTasks.Refresh(False)
                Else
                    ApplicationSettings.ScheduledTasks.Refresh(True)
                    Return Save()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
            Catch ex As Exception
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("SaveError")), Me.Title)
            End Try
        Else
            For Each validationError As ValvivioValidationError In validationErrorList
                Dim message = String.Format("{0}: {1}", task.Name, validationError.ErrorMessage)
                ' Each task error is prefixed with the task name, and a message already in the
                ' list is not added twice: two identical errors show once.
                If Not errorList.Contains(message) Then errorList.Add(message)
            Next
            ' All messages show in one box, one per line.
            HelperFunctions.DisplayErrorMessage(String.Join(Environment.NewLine, errorList), Me.Title)
        End If
        Return False
    End Function

    Friend Sub Refresh()
        ' The shared list is reloaded first, then the view is refreshed so its filter runs over
        ' the reloaded tasks.
        ApplicationSettings.ScheduledTasks.Refresh(False)
        CType(ScheduledTaskGridView.ItemsSource, ComponentModel.ICollectionView).Refresh()
    End Sub

    ''' <summary>
    ''' True when the task being edited may be left: it was not changed, the user saved it, or the
    ''' user dropped the changes. With goToSearch the list is shown again once leaving is allowed.
    ''' </summary>
    Public Function ConfirmExit(Optional ByVal goToSearch As Boolean = True) As Boolean
        Dim task = SelectedScheduledTask
        Dim confirmed As Boolean = True

        ' With no open task, or one not changed, confirmed stays True and leaving needs no prompt.
        If task IsNot Nothing AndAlso task.WasModified Then
            Select Case MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveChangesQuestion")), CStr(LocalizationExtension.GetResource("ConfirmExit")), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                Case MessageBoxResult.Yes
                    Using New WaitCursor
                        ' Leaving is allowed only when Save returns True. A failed or refused save
                        ' keeps the user on the task.
                        confirmed = Save()
                    End Using
                Case MessageBoxResult.No
                    Using New WaitCursor
                        ' No drops the edits and lets the user leave.
                        task.RejectChanges()
                    End Using
                ' Cancel, or closing the box, keeps the task open.
                Case Else
                    confirmed = False
            End Select
        End If

        ' Navigating passes False, because the page is being left anyway and need not switch back
        ' to the list.
        If confirmed AndAlso goToSearch Then ShowSearch()
        Return confirmed
    End Function

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        ' Navigation is blocked while the database cannot be reached, even with nothing changed.
        ' Once leaving is allowed the handler removes itself, and Loaded adds it back when the
        ' page is shown again.
        If DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit(False) Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            ' Cancelling keeps the page and its open task.
            e.Cancel = True
        End If
    End Sub
#End Region

End Class
