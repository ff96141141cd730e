Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Navigation
Imports Valvivio.Enums
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class CustomTransactionNameSetup

#Region "Constructors & Destructors"

    Public Sub New()
        ' This call is required by designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub CustomTransactionNameSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' When the page loads, subscribe to the CustomTransactionNameList CollectionChanged event.
        If ApplicationSettings.CustomTransactionNames IsNot Nothing Then
            ' The handler is attached only when the list exists. If it is Nothing at load, later
            ' changes are not mirrored into the view model.
            AddHandler ApplicationSettings.CustomTransactionNames.CollectionChanged, AddressOf CustomTransactionNameListChanged
        End If

        ' Subscribe to the Navigating event.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        ' Set the initial focus of the page.
        AddToggleButton.Focus()

        ' If the database connection has been lost, let the user know.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub CustomTransactionNameSetup_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' When the page unloads, unsubscribe from the CustomTransactionNameList CollectionChanged event.
        If ApplicationSettings.CustomTransactionNames IsNot Nothing Then
            RemoveHandler ApplicationSettings.CustomTransactionNames.CollectionChanged, AddressOf CustomTransactionNameListChanged
        End If
    End Sub

    ''' <summary>
    ''' Filters the list of device types.
    ''' </summary>
    Private Sub DeviceType_Filter(sender As Object, e As FilterEventArgs)
        ' These four device types are left out of the device list, so no custom names can be added
        ' for them.
        Select Case CType(e.Item, DeviceType)
            Case DeviceType.DualReader, DeviceType.IntellitrolMaster, DeviceType.PC, DeviceType.System
                e.Accepted = False
            Case Else
                e.Accepted = True
        End Select
    End Sub

    ''' <summary>
    ''' Opens the add name popup.
    ''' </summary>
    Private Sub AddToggleButton_Click(sender As Object, e As RoutedEventArgs) Handles AddToggleButton.Click
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        If AddToggleButton.IsChecked Then
            ' Clearing the device each time the popup opens means every add starts with no device
            ' chosen.
            DeviceComboBox.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim customName As CustomTransactionName = TryCast(sender.DataContext, CustomTransactionName)

        If customName Is Nothing Then
            Exit Sub
        End If

        If HelperFunctions.ConfirmDelete(Title, customName.Name, Nothing, True) Then
            ' Removing the item raises CollectionChanged, which queues the matching removal from
            ' the view model list.
            ApplicationSettings.CustomTransactionNames.Remove(customName)
        End If
    End Sub

    Private Sub CloseNamePopupButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseNamePopupButton.Click
        AddToggleButton.IsChecked = False
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns True only when the list was saved, either directly or on the retry after a conflict.
    ''' </summary>
    Public Function Save() As Boolean
        ' Exit the function if a databaase is not open or a database connection has been lost.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        If ApplicationSettings.CustomTransactionNames Is Nothing Then Return False

        Dim saved As Boolean = False

        ' Setup variables.
        Dim errors As New List(Of String)

        ' Both checks below are joined with Or, not OrElse, so the list's own Validate always runs
        ' and fills this list even when the grid check has already failed.
        Dim validationErrors As New List(Of ValvivioValidationError)

        ' Validate the widget first.
        If Not ValidationHelper.IsValid(TransactionListing, errors) Or Not ApplicationSettings.CustomTransactionNames.Validate(validationErrors) Then
            ' The widget failed validation, display errors.
            ValidationHelper.RevalidateBindings(TransactionListing, validationErrors)

            ' Build a list of errors.
            For Each validationError As ValvivioValidationError In validationErrors
                Dim errorMessage As String = String.Format("{0}: {1}", validationError.InstanceName, validationError.ErrorMessage)

                ' The same message can come from both validations, so each text is listed once.
                If Not errors.Contains(errorMessage) Then
                    errors.Add(errorMessage)
                End If
            Next

            ' Build the message.
            Dim builder As New Text.StringBuilder

            For Each err As String In errors
                builder.AppendLine(err)
            Next

            ' Display the errors to the user.
            MessageBox.Show(builder.ToString, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            ' Valid change are made, try to save.
            Try
                ApplicationSettings.CustomTransactionNames.Save()
                saved = True
            Catch ex As ValvivioValidationException
                ' Display the exception.
                ValidationHelper.RevalidateBindings(TransactionListing, ex.InvalidPropertyErrors)

                MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                Dim caption As String = GetResource("ConcurrencyExceptionTitle")
                Dim message As String = GetResource("ConcurrencyExceptionMessage")

                ' No calls Refresh() and leaves saved False. Yes calls Refresh(True) and then
                ' calls Save again. Each further conflict asks again, so the recursion ends only
                ' when a save succeeds, fails another way, or the user picks No.
                If MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                    ApplicationSettings.CustomTransactionNames.Refresh()
                Else
                    ApplicationSettings.CustomTransactionNames.Refresh(True)
                    saved = Save()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                'If the database connection has been lost, let the user know that the save failed.
                MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim message As String = GetResource("SaveError")

                ' The log entry is "Save Error", a newline, ex.ToString(), a newline, then the
                ' stack trace.
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace))

                MessageBox.Show(message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        Return saved
    End Function

    Public Sub Refresh()
        If ApplicationSettings.CustomTransactionNames Is Nothing Then Exit Sub
        ' Refresh(True) is also the call Save makes before it retries after a conflict.
        ApplicationSettings.CustomTransactionNames.Refresh(True)
    End Sub

    ''' <summary>
    ''' Returns True when there is nothing to keep or the user chose No. Yes returns the Save
    ''' result, so a failed save keeps the user on the page. Cancel or closing the box returns
    ''' False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        If ApplicationSettings.CustomTransactionNames Is Nothing Then Return True

        ' If no changes have been made to the ApplicationSettings, just close.
        If Not ApplicationSettings.CustomTransactionNames.WasModified Then Return True

        Dim exiting = True

        Select Case MessageBox.Show(GetResource("SaveChangesQuestion"), GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
            Case MessageBoxResult.Yes
                Using New WaitCursor()
                    exiting = Save()
                End Using
            Case MessageBoxResult.No
                Using New WaitCursor()
                    ' RejectChanges drops the unsaved edits so that leaving does not keep them.
                    ApplicationSettings.CustomTransactionNames.RejectChanges()
                End Using
            Case Else
                exiting = False
        End Select

        Return exiting
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The handler is removed only after ConfirmExit returns True, so later navigations from this
    ''' page are not prompted a second time.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' Only close if there isn't a database connection.
        If DatabaseState.CanConnect Then
            'If the user wants to close but not save, close.
            If ConfirmExit() Then
                ' Unsubscribe from the navigating event.
                RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
            Else
                ' Cancel the closing.
                e.Cancel = True
            End If
        Else
            ' Without a connection, navigation away is always cancelled, whether or not there are
            ' changes.
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Only Add and Remove are mirrored into the view model list. Replace, Move and Reset leave it
    ''' as it is.
    ''' </summary>
    Private Sub CustomTransactionNameListChanged(sender As CustomTransactionNameList, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Get the view model which contains the CustomTransactionNames property.
        Dim vm As ApplicationSettingsViewModel = CType(FindResource("ApplicationSettingsVM"), ApplicationSettingsViewModel)

        ' If there is an added item update the UI.
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            ' Add the new items.
            For Each item As Object In e.NewItems
                ' Each change is queued on the grid's dispatcher rather than applied here.
                ' AddItem's Contains check keeps repeated events from adding the same name twice.
                TransactionListing.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf AddItem), item, vm.CustomTransactionNames)
            Next
        ElseIf e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
            ' Remove the old items.
            For Each item As Object In e.OldItems
                TransactionListing.Dispatcher.BeginInvoke(New RemoveItemDelegate(AddressOf RemoveItem), item, vm.CustomTransactionNames)
            Next
        End If
    End Sub

    Private Delegate Sub AddItemDelegate(name As CustomTransactionName, list As ObjectModel.ObservableCollection(Of CustomTransactionName))

    Private Sub AddItem(name As CustomTransactionName, list As ObjectModel.ObservableCollection(Of CustomTransactionName))
        ' Add the item to the list on the UI dispatcher.
        If Not list.Contains(name) Then
            list.Add(name)
        End If
    End Sub

    Private Delegate Sub RemoveItemDelegate(name As CustomTransactionName, list As ObjectModel.ObservableCollection(Of CustomTransactionName))

    Private Sub RemoveItem(name As CustomTransactionName, list As ObjectModel.ObservableCollection(Of CustomTransactionName))
        ' Remove the item to the list on the UI dispatcher.
        If list.Contains(name) Then
            list.Remove(name)
        End If
    End Sub

    Private Sub AddNameButton_Click(sender As Object, e As RoutedEventArgs)
        ' IsChecked is a nullable Boolean. Only an unchecked toggle exits here, and a Nothing
        ' state carries on.
        If AddToggleButton.IsChecked = Not True Then
            Exit Sub
        End If

        Dim selectedDevice As DeviceType = CType(DeviceComboBox.SelectedItem, DeviceType)

        ' If nothing is selected, let the user know the problem.
        If DeviceComboBox.SelectedItem Is Nothing OrElse selectedDevice = -1 Then
            MessageBox.Show(GetResource("SelectDevice"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim transactionEnum As TransactionEnumListItem = TryCast(sender.DataContext, TransactionEnumListItem)

        If transactionEnum Is Nothing Then Exit Sub

        Try
            ' Add the value to VIR
            ApplicationSettings.CustomTransactionNames.Create(selectedDevice, transactionEnum.TheEnum)

            ' Update the name property text for the first time.
            TransactionListBox.Items.Refresh()
        Catch ex As ArgumentException
            ' Argument errors from Create are shown as they are and not logged. All other errors
            ' are logged and shown with a general message.
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = GetResource("AddCustomTransactionNameError")

            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Error", Environment.NewLine, ex.ToString(), ex.StackTrace))

            MessageBox.Show(message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

End Class

Public Class TransactionName
    Implements System.Windows.Data.IMultiValueConverter

    ''' <summary>
    ''' values(0) is the device enum and values(1) the transaction item. A custom name for this
    ''' device and transaction gives an empty string. So does a custom name for the same transaction
    ''' type on any device, because the loop compares only TransactionType text. Only when neither
    ''' exists is the item's default Name returned.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim deviceValue As [Enum] = TryCast(values(0), [Enum])
        Dim transactionEnum As TransactionEnumListItem = TryCast(values(1), TransactionEnumListItem)
        Dim customName As String = String.Empty
        Dim found As Boolean

        If transactionEnum IsNot Nothing Then
            ' Since the grids rows are reused, we have to blank out the value.
            customName = String.Empty

            If deviceValue IsNot Nothing Then
                customName = CustomTransactionName.CustomNameExists(deviceValue, transactionEnum.TheEnum)
            End If

            If String.IsNullOrEmpty(customName) Then
                ' Only try if there isn't an existing name
                If ApplicationSettings.CustomTransactionNames IsNot Nothing Then
                    ' While CustomTransactionNames is Nothing, the result stays empty.
                    For x As Integer = 0 To ApplicationSettings.CustomTransactionNames.Count - 1
                        If ApplicationSettings.CustomTransactionNames(x).TransactionType.ToString = transactionEnum.TheEnum.ToString Then
                            found = True
                            Exit For
                        End If
                    Next x

                    If found = True Then
                        customName = String.Empty
                    Else
                        customName = transactionEnum.Name
                    End If
                End If
            Else
                customName = String.Empty
            End If
        End If

        Return customName
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        ' This always throws, so any binding that uses this converter must be one-way.
        Throw New NotImplementedException
    End Function
End Class
