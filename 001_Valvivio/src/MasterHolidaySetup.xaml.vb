' Code-behind for a WPF page that lists master holidays from ApplicationSettings.MasterHolidays,
' shows the selected one in a details panel, and lets the user add, delete and save them. On load
' it hooks the shared collection's CollectionChanged event and the navigation service's Navigating
' event. Adds and removes on the shared collection are queued on the listing's dispatcher and
' copied into the collection exposed by the "applicationSettings" view-model resource. Add, delete
' and save each check DatabaseState.CanConnect first and turn the exceptions they catch into
' message boxes. Leaving the page goes through ConfirmExit, which offers to save, discard or stay
' when the collection was modified.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Valvivio.ResourceTools
Imports Valvivio.DAL

Public Class MasterHolidaySetup

    Public Shared RemoveMHCommand As New RoutedCommand
    Private Sub MasterHolidaySetup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Navigating is subscribed on every load; NavigationService_Navigating removes the handler
        ' only when the user is allowed to leave.
        AddHandler Me.NavigationService.Navigating, AddressOf NavigationService_Navigating

        If Not ApplicationSettings.MasterHolidays Is Nothing Then
            ' Removing before adding keeps a single subscription if Loaded fires again without an
            ' Unloaded in between. The CType throws InvalidCastException if the collection is not
            ' an MTObservableCollection.
            RemoveHandler CType(ApplicationSettings.MasterHolidays, HelperClasses.MTObservableCollection(Of MasterHoliday)).CollectionChanged, AddressOf MasterHolidayListChanged
            AddHandler CType(ApplicationSettings.MasterHolidays, HelperClasses.MTObservableCollection(Of MasterHoliday)).CollectionChanged, AddressOf MasterHolidayListChanged
        End If

        UpdatePermissionBindings()

        AddButton.Focus()

        ' This only warns; the page still loads and shows whatever the collection holds.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub MasterHolidaySetup_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        If Not ApplicationSettings.MasterHolidays Is Nothing Then
            ' Unhooking here stops list changes from reaching this page once it is off screen.
            RemoveHandler CType(ApplicationSettings.MasterHolidays, HelperClasses.MTObservableCollection(Of MasterHoliday)).CollectionChanged, AddressOf MasterHolidayListChanged
        End If
    End Sub

#Region "Holiday Listing Operations"

    Private Sub HolidayListing_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles HolidayListing.SelectionChanged
        If Not HolidayListing.SelectedItem Is Nothing Then
            ' The details panel binds to the selected holiday directly, so edits there change the
            ' shared collection's item.
            HolidayDetailsContent.DataContext = DirectCast(HolidayListing.SelectedItem, MasterHoliday)
        Else
            HolidayDetailsContent.DataContext = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Calls UpdateTarget so permission-dependent bindings read their source again: the Add
    ''' button's visibility, the details panel's enabled state and, for each list item, its delete
    ''' button and holiday panel. ContainerFromIndex returns Nothing for items whose containers are
    ''' not generated, and those items are skipped. Each item's visual tree must start with a Border
    ''' whose Child is a ContentPresenter, or the CType calls throw.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        AddButton.GetBindingExpression(VisibilityProperty).UpdateTarget()

        HolidayDetails.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        Dim itemcontainergenerator As ItemContainerGenerator = HolidayListing.ItemContainerGenerator
        For i = 0 To HolidayListing.Items.Count - 1
            Dim item As ListBoxItem = TryCast(itemcontainergenerator.ContainerFromIndex(i), ListBoxItem)
            If Not item Is Nothing Then
                Dim template As DataTemplate = HolidayListing.ItemTemplate
                Dim itemBorder As Border = CType(VisualTreeHelper.GetChild(item, 0), Border)
                Dim contentPresenter As ContentPresenter = CType(itemBorder.Child, ContentPresenter)
                ' FindName looks the element up in the item template, using the content presenter
                ' as the templated parent.
                Dim deleteButton As Button = TryCast(contentPresenter.ContentTemplate.FindName("DeleteButton", contentPresenter), Button)
                If Not deleteButton Is Nothing Then
                    deleteButton.GetBindingExpression(VisibilityProperty).UpdateTarget()
                End If

                Dim holidayStackPanel As StackPanel = TryCast(contentPresenter.ContentTemplate.FindName("HolidayStackPanel", contentPresenter), StackPanel)
                If Not holidayStackPanel Is Nothing Then
                    holidayStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            End If
        Next
    End Sub

#End Region

#Region "CRUD Operations"

    Private Sub AddButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddButton.Click

        ' The connection check runs before any change, so no new holiday is added to the
        ' collection while the database is unreachable.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            ' The listing is not touched here; MasterHolidayListChanged mirrors the new item into
            ' the view-model collection.
            ApplicationSettings.MasterHolidays.Add(New MasterHoliday)
        Catch ex As SecurityException
            Dim caption As String = GetResource("MasterHoliday")
            MessageBox.Show(String.Format(GetResource("NoPermissionToAdd"), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = GetResource("AddError")
            message = message & Environment.NewLine & ex.ToString
            MessageBox.Show(message, GetResource("MasterHoliday"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Wired from the item template rather than a Handles clause. sender is the per-item delete
    ''' button, and its DataContext is the holiday to delete.
    ''' </summary>
    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            ' sender is typed Object, so DataContext is read late-bound; a context that is not a
            ' MasterHoliday just ends the method.
            Dim MH As MasterHoliday = TryCast(sender.DataContext, MasterHoliday)
            If MH Is Nothing Then
                Return
            End If

            If HelperFunctions.ConfirmDelete(Utils.GetResource("MasterHoliday"), MH.Name, Title, True) Then
                ' Assigned holidays need a second Yes/No confirmation that defaults to No;
                ' unassigned ones are removed after the first confirmation alone.
                If MH.IsAssigned Then
                    Dim caption As String = Utils.GetResource("MasterHoliday")
                    Dim message As String = String.Format(GetResource("ConfirmAssignedMasterHolidayDeletion"), MH.Name)
                    If MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        ApplicationSettings.MasterHolidays.Remove(MH)
                    End If
                Else
                    ApplicationSettings.MasterHolidays.Remove(MH)
                End If
            End If
        Catch ex As SecurityException
            MessageBox.Show(String.Format(GetResource("NoPermissionToDelete"), GetResource("Holidays")), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch context As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim msg As String = Utils.GetResource("DeleteError")
            ' Logs the exception text and its stack trace; the user only sees the generic
            ' DeleteError resource.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when MasterHolidays.Save completes or a retry after a concurrency conflict
    ''' succeeds. The checks run in order: connection, permissions, validation, then the save. If
    ''' the collection is Nothing it returns False without a message.
    ''' </summary>
    Public Function Save() As Boolean
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim isSaved As Boolean = False

        ' The user must hold both the "Master" and the "Edit-Holidays" roles; lacking either one
        ' refuses the save.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Holidays") Then
            MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), GetResource("Holidays")), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim validationErrorString As New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)

        If Not ApplicationSettings.MasterHolidays Is Nothing Then
            'Check the contents of the List and all other entities that have been affected for validation errors
            Dim result As Boolean = ValidationHelper.IsValid(HolidayListing, validationErrorString)
            ' And rather than AndAlso makes the model validation run even when the UI check
            ' failed, so both error lists are filled.
            result = result And ApplicationSettings.MasterHolidays.Validate(validationErrors)

            If Not result Then
                ValidationHelper.RevalidateBindings(HolidayListing, validationErrors)
                For Each ValidationException As ValvivioValidationError In validationErrors
                    Dim msg As String = ""
                    ' Instance is read late-bound: its Name is used when the type has a Name
                    ' property with a non-blank value, otherwise the type name is used. For
                    ' example, an error on a holiday named Easter becomes "Easter: <message>".
                    If Not ValidationException.Instance.GetType.GetProperty("Name") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(ValidationException.Instance.Name) Then
                        msg = String.Format("{0}: {1}", ValidationException.Instance.Name, ValidationException.ErrorMessage)
                    Else
                        msg = String.Format("{0}: {1}", ValidationException.Instance.GetType.Name, ValidationException.ErrorMessage)
                    End If

                    ' An error reported by both the bindings and the model is listed once.
                    If Not validationErrorString.Contains(msg) Then
                        validationErrorString.Add(msg)
                    End If
                Next

                Dim builder As New Text.StringBuilder
                For Each message As String In validationErrorString
                    builder.AppendLine(message)
                Next
                MessageBox.Show(builder.ToString(), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                Try
                    ApplicationSettings.MasterHolidays.Save()
                    isSaved = True
                Catch ex As SecurityException
                    'User does not have write access'
                    MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), GetResource("Holidays")), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioValidationException
                    ' Errors the save itself rejects are pushed back into the listing's bindings
                    ' so the invalid fields are marked.
                    ValidationHelper.RevalidateBindings(HolidayListing, ex.InvalidPropertyErrors)
                    MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioConcurrencyException
                    'Concurrency error
                    Dim caption, msg As String
                    caption = GetResource("ConcurrencyExceptionTitle")
                    msg = GetResource("ConcurrencyExceptionMessage")

                    ' No reloads with Refresh(False) and leaves the result False. Yes reloads with
                    ' Refresh(True) and calls Save again, whose result is returned. Each new
                    ' conflict asks again.
                    If MessageBox.Show(msg, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                        ApplicationSettings.MasterHolidays.Refresh(False)
                    Else
                        ApplicationSettings.MasterHolidays.Refresh(True)
                        isSaved = Save()
                    End If
                Catch context As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    Dim msg As String = Utils.GetResource("SaveError")
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
                    MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End If

        Return isSaved
    End Function

#End Region

#Region "Page Handlers"

    ''' <summary>
    ''' Does nothing when the collection has not been loaded.
    ''' </summary>
    Public Sub Refresh()
        If Not ApplicationSettings.MasterHolidays Is Nothing Then
            ApplicationSettings.MasterHolidays.Refresh(True)
        End If
    End Sub

    ''' <summary>
    ''' Returns whether navigation may continue. It is True when nothing was modified. Yes returns
    ''' Save's result, so a failed save keeps the user on the page. No discards the edits with
    ''' RejectChanges and continues.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        Dim continueNavigation = True
        If Not ApplicationSettings.MasterHolidays Is Nothing AndAlso ApplicationSettings.MasterHolidays.WasModified Then
            Dim result As MessageBoxResult = MessageBox.Show(GetResource("SaveChangesQuestion"), GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
            Select Case result
                Case MessageBoxResult.Yes
                    Using New WaitCursor()
                        continueNavigation = Save()
                    End Using
                Case MessageBoxResult.No
                    Using New WaitCursor()
                        ApplicationSettings.MasterHolidays.RejectChanges()
                    End Using
                Case Else 'This is used for MessageBoxResult.Cancel but should break out of the case block because of other results
                    ' Cancel, or closing the dialog, keeps the user on the page.
                    continueNavigation = False
            End Select
        End If

        Return continueNavigation
    End Function

    Private Sub NavigationService_Navigating(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' While the database is unreachable every navigation away is cancelled, without prompting.
        If DatabaseState.CanConnect Then
            If ConfirmExit() Then
                ' The handler unhooks itself only when leaving is allowed; the next Loaded hooks
                ' it again.
                RemoveHandler Me.NavigationService.Navigating, AddressOf NavigationService_Navigating
            Else
                e.Cancel = True
            End If
        Else
            e.Cancel = True
        End If
    End Sub

#End Region

#Region "List Changed Handler"

    ''' <summary>
    ''' These delegates let BeginInvoke queue the list update on the listing's dispatcher thread.
    ''' The change is applied after this handler returns, not during it.
    ''' </summary>
    Private Delegate Sub AddItemDelegate(holiday As MasterHoliday, list As Collections.ObjectModel.ObservableCollection(Of MasterHoliday))
    Private Delegate Sub RemoveItemDelegate(holiday As MasterHoliday, list As Collections.ObjectModel.ObservableCollection(Of MasterHoliday))
    Private Sub MasterHolidayListChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        ' FindResource throws if "applicationSettings" cannot be found from this page.
        Dim settings As ApplicationSettingsViewModel = Me.FindResource("applicationSettings")

        ' Only Add and Remove are mirrored; Replace, Move and Reset leave the view-model
        ' collection unchanged.
        If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Add Then

            For Each mh In e.NewItems
                HolidayListing.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf AddItem), mh, settings.MasterHolidays)
            Next

        ElseIf e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove Then

            For Each mh In e.OldItems
                HolidayListing.Dispatcher.BeginInvoke(New RemoveItemDelegate(AddressOf RemoveItem), mh, settings.MasterHolidays)
            Next

        End If

    End Sub

    Private Sub AddItem(ByVal MH As MasterHoliday, ByVal list As Collections.ObjectModel.ObservableCollection(Of MasterHoliday))
        ' The Contains check stops the same holiday from being added twice, for example when both
        ' names refer to the same collection.
        If Not list.Contains(MH) Then list.Add(MH)
    End Sub

    Private Sub RemoveItem(ByVal MH As MasterHoliday, ByVal list As Collections.ObjectModel.ObservableCollection(Of MasterHoliday))
        ' Removing an item that is already gone does nothing.
        If list.Contains(MH) Then list.Remove(MH)
    End Sub

#End Region

End Class
