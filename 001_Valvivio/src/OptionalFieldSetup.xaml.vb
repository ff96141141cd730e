' Builds a page for editing two lists of optional fields, common and site, which are held in
' ApplicationSettings. On load, the page subscribes to CollectionChanged on both lists and to
' NavigationService.Navigating. It then re-reads its permission-driven bindings and refreshes both
' lists when the database is reachable. The add and delete buttons call Create or Remove on the
' matching list and turn each exception type into a localized message box. The list-change
' handlers copy those adds and removes into the view model's collections through the dispatcher.
' Save validates and persists both lists, and ConfirmExit, called from the Navigating handler,
' decides whether the page may be left and then unsubscribes its handlers.
#Region " Imports "

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Navigation
Imports System.Windows.Threading
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.HelperClasses
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

#End Region

Partial Public Class OptionalFieldSetup : Inherits System.Windows.Controls.Page

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The signature matches both AddItem and RemoveItem, so either can be wrapped in this delegate
    ''' and queued with Dispatcher.BeginInvoke with its two arguments.
    ''' </summary>
    Private Delegate Sub AddItemDelegate(ByVal optField As OptionalField,
                                         ByVal list As ObservableCollection(Of OptionalField))

    Private Delegate Sub RemoveItemDelegate(ByVal optField As OptionalField,
                                            ByVal list As ObservableCollection(Of OptionalField))

    ''' <summary>
    ''' These handlers are kept in fields so that NavigationService_Navigating can pass the same
    ''' delegate instances to RemoveHandler that OptionalFieldSetup_Loaded passed to AddHandler.
    ''' </summary>
    Private _commonListChangedHandler As System.Collections.Specialized.NotifyCollectionChangedEventHandler = AddressOf CommonOptionalFieldsListChanged
    Private _siteListChangedHandler As System.Collections.Specialized.NotifyCollectionChangedEventHandler = AddressOf SiteOptionalFieldsListChanged

#Region " Event Handlers "


    ''' <summary>
    ''' Each list is subscribed to only if it exists, but the refresh at the end calls both lists
    ''' without a null check once the database is reachable.
    ''' </summary>
    Private Sub OptionalFieldSetup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then
            AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, _commonListChangedHandler
        End If

        If ApplicationSettings.SiteOptionalFields IsNot Nothing Then
            AddHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, _siteListChangedHandler
        End If

        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        ' This runs before the lists are refreshed, so only rows whose containers already exist
        ' get their IsEnabled binding re-read here.
        UpdatePermissionBindings()

        AddCommonOptionalFieldButton.Focus()

        ' With no connection, the page still loads and keeps its handlers, but it shows an error
        ' instead of reloading the lists.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            ApplicationSettings.CommonOptionalFields.Refresh(False)
            ApplicationSettings.SiteOptionalFields.Refresh(False)
        End If
    End Sub

#End Region


#Region " Methods "

    ''' <summary>
    ''' Forces each permission-driven binding to re-read its source, covering the add button's
    ''' visibility, the delete column's visibility and each row's IsEnabled, for both grids. An item
    ''' with no generated GridViewRow is skipped, so only rows that currently have a container are
    ''' updated.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        AddCommonOptionalFieldButton.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        DeleteCommonOptionalFieldsColumn.GetBindingExpression(GridViewColumn.IsVisibleProperty).UpdateTarget()

        Dim commonItems As IEnumerable = TryCast(CommonOptionalFields.ItemsSource, IEnumerable)
        If commonItems IsNot Nothing Then
            For Each item In commonItems
                Dim row As GridViewRow = TryCast(CommonOptionalFields.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        AddSiteOptionalFieldButton.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        DeleteSiteOptionalFieldsColumn.GetBindingExpression(GridViewColumn.IsVisibleProperty).UpdateTarget()

        Dim siteItems As IEnumerable = TryCast(SiteOptionalFields.ItemsSource, IEnumerable)
        If siteItems IsNot Nothing Then
            For Each item In siteItems
                Dim row As GridViewRow = TryCast(SiteOptionalFields.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The connection is checked up front, and a lost connection raised during Create shows the
    ''' same message. A permission failure names the optional field type, and any other exception is
    ''' logged with its full text before a generic add error is shown.
    ''' </summary>
    Private Sub AddCommonOptionalFieldButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AddCommonOptionalFieldButton.Click
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ApplicationSettings.CommonOptionalFields.Create()

            Catch ex As System.Security.SecurityException
                Dim type As String = LocalizationExtension.GetResource("OptionalField", Nothing)
                MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), type),
                                type, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As Exception
                Dim errMessage As String = LocalizationExtension.GetResource("AddError", Nothing)
                ' The log text is the label, a newline, ex.ToString(), a newline and the stack
                ' trace. For example, it reads "Add Error", then the exception text on the next
                ' line, then the stack trace on the line after.
                ErrorManagement.LogError((String.Format("{0}{1}{2}{1}{3}", "Add Error", Environment.NewLine, ex.ToString(), ex.StackTrace)))
                MessageBox.Show(errMessage, LocalizationExtension.GetResource("OptionalField", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Wired from the grid's delete column rather than with Handles. The field to delete is the
    ''' DataContext of the clicked element, read late-bound from sender, and the method returns
    ''' silently when that is Nothing.
    ''' </summary>
    Private Sub DeleteCommonOptionalField_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Dim confirmTitle As String = LocalizationExtension.GetResource("CommonOptionalFields", Nothing)

            Try
                Dim optField As OptionalField = sender.DataContext
                If optField Is Nothing Then Return

                ' Deletion takes two confirmations for a field that is assigned: first the general
                ' delete prompt, then a Yes/No warning whose default is No. An unassigned field is
                ' removed after the first prompt alone.
                If HelperFunctions.ConfirmDelete(Utils.GetResource("OptionalField"), optField.Name, confirmTitle, True) Then

                    If optField.IsAssigned() Then
                        Dim confirmMessage As String = String.Format(LocalizationExtension.GetResource("ConfirmAssignedOptionalFieldDeletion", Nothing), optField.Name)
                        Dim answer As MessageBoxResult = MessageBox.Show(confirmMessage, confirmTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No)
                        If answer = MessageBoxResult.Yes Then
                            ApplicationSettings.CommonOptionalFields.Remove(optField)
                        End If
                    Else
                        ApplicationSettings.CommonOptionalFields.Remove(optField)
                    End If
                End If

            Catch ex As SecurityException
                MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), Utils.GetResource("OptionalField")),
                                confirmTitle, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As Exception
                Dim errMessage As String = LocalizationExtension.GetResource("DeleteError", Nothing)
                ErrorManagement.LogError((String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString(), ex.StackTrace)))
                MessageBox.Show(errMessage, confirmTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs whenever ApplicationSettings.CommonOptionalFields changes and mirrors the change into
    ''' the view model's CommonOptionalFields collection found in the page resources. Only Add and
    ''' Remove actions are mirrored; Replace, Move and Reset are ignored.
    ''' </summary>
    Private Sub CommonOptionalFieldsListChanged(ByVal sender As OptionalFieldList,
                                                ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        Dim vm = CType(FindResource("applicationSettings"), ApplicationSettingsViewModel)

        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Add Then
            For Each item In e.NewItems
                ' BeginInvoke queues the update rather than running it inline, so the view model
                ' collection changes after this handler returns. Items are queued in the order of
                ' NewItems.
                SiteOptionalFields.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf Me.AddItem), item, vm.CommonOptionalFields)
            Next
        ElseIf e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            For Each item In e.OldItems
                ' RemoveItem is wrapped in AddItemDelegate, which works because both methods have
                ' the same parameter list.
                SiteOptionalFields.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf Me.RemoveItem), item, vm.CommonOptionalFields)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the common add button, but it creates the entry in
    ''' ApplicationSettings.SiteOptionalFields.
    ''' </summary>
    Private Sub AddSiteOptionalFieldButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AddSiteOptionalFieldButton.Click
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ApplicationSettings.SiteOptionalFields.Create()

            Catch ex As SecurityException
                Dim type As String = LocalizationExtension.GetResource("OptionalField", Nothing)
                MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), type),
                                type, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As Exception
                Dim errMessage As String = LocalizationExtension.GetResource("AddError", Nothing)
                ErrorManagement.LogError((String.Format("{0}{1}{2}{1}{3}", "Add Error", Environment.NewLine, ex.ToString(), ex.StackTrace)))
                MessageBox.Show(errMessage, LocalizationExtension.GetResource("OptionalField", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirrors DeleteCommonOptionalField_Click for the site list, using the site list's title in
    ''' its prompts and errors.
    ''' </summary>
    Private Sub DeleteSiteOptionalField_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Else

            Dim confirmTitle As String = LocalizationExtension.GetResource("SiteOptionalFields", Nothing)

            Try
                Dim optField As OptionalField = sender.DataContext
                If optField Is Nothing Then Return

                If HelperFunctions.ConfirmDelete(Utils.GetResource("OptionalField"), optField.Name, confirmTitle, True) Then

                    If optField.IsAssigned() Then
                        Dim confirmMessage As String = String.Format(LocalizationExtension.GetResource("ConfirmAssignedOptionalFieldDeletion", Nothing), optField.Name)
                        Dim answer As MessageBoxResult = MessageBox.Show(confirmMessage, confirmTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No)
                        If answer = MessageBoxResult.Yes Then
                            ApplicationSettings.SiteOptionalFields.Remove(optField)
                        End If
                    Else
                        ApplicationSettings.SiteOptionalFields.Remove(optField)
                    End If
                End If

            Catch ex As SecurityException
                MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), Utils.GetResource("OptionalField")),
                                confirmTitle, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As Exception
                Dim errMessage As String = LocalizationExtension.GetResource("DeleteError", Nothing)
                ErrorManagement.LogError((String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString(), ex.StackTrace)))
                MessageBox.Show(errMessage, confirmTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same as CommonOptionalFieldsListChanged, but it mirrors
    ''' ApplicationSettings.SiteOptionalFields into vm.SiteOptionalFields.
    ''' </summary>
    Private Sub SiteOptionalFieldsListChanged(ByVal sender As OptionalFieldList,
                                              ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        Dim vm = CType(FindResource("applicationSettings"), ApplicationSettingsViewModel)

        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Add Then
            For Each item In e.NewItems
                SiteOptionalFields.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf Me.AddItem), item, vm.SiteOptionalFields)
            Next
        ElseIf e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            For Each item In e.OldItems
                SiteOptionalFields.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf Me.RemoveItem), item, vm.SiteOptionalFields)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The Contains check makes a repeated add notification a no-op, so an item already in the
    ''' target list is never added twice.
    ''' </summary>
    Private Sub AddItem(ByVal optField As OptionalField, ByVal list As ObservableCollection(Of OptionalField))
        If Not list.Contains(optField) Then
            list.Add(optField)
        End If
    End Sub

    ''' <summary>
    ''' Removing an item that is not in the list does nothing, so a stale or repeated remove
    ''' notification is harmless.
    ''' </summary>
    Private Sub RemoveItem(ByVal optField As OptionalField, ByVal list As ObservableCollection(Of OptionalField))
        If list.Contains(optField) Then
            list.Remove(optField)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when SaveOptionalFields completes without an exception, or when the retry
    ''' after a concurrency conflict returns True. Every other path shows a message box and returns
    ''' False.
    ''' </summary>
    Public Function Save() As Boolean
        Dim returnValue As Boolean = False

        ' The user must hold both the Master and Edit-OptionalFields roles; lacking either one
        ' ends the save before any validation or database access.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-OptionalFields") Then
            Dim type As String = LocalizationExtension.GetResource("OptionalField", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), type),
                            type, MessageBoxButton.OK, MessageBoxImage.Error)
            Return returnValue

        ElseIf Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

        Else
            Dim errors As New List(Of String)
            Dim koErrors As New List(Of ValvivioValidationError)
            ' Or, not OrElse, is used here, so all three checks run even after one fails. Errors
            ' from both lists therefore build up in koErrors and are reported together.
            If Not ValidationHelper.IsValid(Root, errors) Or Not ApplicationSettings.CommonOptionalFields.Validate(koErrors) Or Not ApplicationSettings.SiteOptionalFields.Validate(koErrors) Then
                ValidationHelper.RevalidateBindings(Root, koErrors)

                'Compile a list error messages from the koErrors list and put it into the errors list
                ' so it will be shown in the error message box below
                For Each err As ValvivioValidationError In koErrors

                    Dim errMessage As String
                    ' The Name property is checked by reflection before the late-bound
                    ' err.Instance.Name is read, so an instance without Name, or with a blank one,
                    ' falls back to its type name. For example, a field named Color with the
                    ' message Required gives "Color: Required".
                    If err.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(err.Instance.Name) Then
                        errMessage = String.Format("{0}: {1}", err.Instance.Name, err.ErrorMessage)
                    Else
                        errMessage = String.Format("{0}: {1}", err.Instance.GetType().Name, err.ErrorMessage)
                    End If

                    ' The same text can come from both the binding errors and the list errors, so
                    ' each distinct message appears only once in the box.
                    If Not errors.Contains(errMessage) Then
                        errors.Add(errMessage)
                    End If

                    'This is to reset onetime ALL ID change notifications so already invalid 
                    'items don't show the red line again
                    SiteOptionalFields.ValidatesOnDataErrors = GridViewValidationMode.Default
                    CommonOptionalFields.ValidatesOnDataErrors = GridViewValidationMode.Default
                Next

                ' Each message goes on its own line, so two errors show as two lines in a single
                ' message box.
                Dim sb As StringBuilder = New StringBuilder()
                For Each item As String In errors
                    sb.AppendLine(item)
                Next

                MessageBox.Show(sb.ToString(), LocalizationExtension.GetResource("OptionalField", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                Try
                    ApplicationSettings.SaveOptionalFields()

                    ' Set the validation mode so that it will only revalidate on save again (which we want so
                    ' already bad values don't show the redborder with every click into another row, plus
                    ' everything gets validated every time you click on something else
                    SiteOptionalFields.ValidatesOnDataErrors = GridViewValidationMode.InEditMode
                    CommonOptionalFields.ValidatesOnDataErrors = GridViewValidationMode.InEditMode
                    returnValue = True

                Catch ex As ValvivioValidationException
                    ' Errors found during the save itself are pushed back onto the bindings, and
                    ' both grids return to Default mode so those invalid cells show their error
                    ' state as they do after a failed pre-save validation.
                    ValidationHelper.RevalidateBindings(Root, ex.InvalidPropertyErrors)
                    SiteOptionalFields.ValidatesOnDataErrors = GridViewValidationMode.Default
                    CommonOptionalFields.ValidatesOnDataErrors = GridViewValidationMode.Default
                    MessageBox.Show(ex.Message, LocalizationExtension.GetResource("OptionalField", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                Catch ex As SecurityException
                    Dim type As String = LocalizationExtension.GetResource("OptionalField", Nothing)
                    Dim errorMessage As String = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), type)

                    MessageBox.Show(errorMessage, type,
                                    MessageBoxButton.OK, MessageBoxImage.Error)

                Catch ex As ValvivioConcurrencyException
                    Dim confirmTitle As String = LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing)
                    Dim confirmMessage As String = LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing)

                    Dim answer = MessageBox.Show(confirmMessage, confirmTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                    If answer = MessageBoxResult.No Then
                        ' Choosing No keeps the user's pending edits unsaved and refreshes both
                        ' lists with False, and Save returns False.
                        ApplicationSettings.CommonOptionalFields.Refresh(False)
                        ApplicationSettings.SiteOptionalFields.Refresh(False)
                    Else
                        'Reload the collection from the database and try again
                        ApplicationSettings.CommonOptionalFields.Refresh(True)
                        ApplicationSettings.SiteOptionalFields.Refresh(True)

                        ' The retry runs the whole of Save again, including the role check, the
                        ' connection check and validation. Its result becomes this call's result,
                        ' and another conflict prompts the user again.
                        returnValue = Save()
                    End If

                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                Catch ex As Exception
                    Dim errorMessage As String = LocalizationExtension.GetResource("SaveError", Nothing)
                    ErrorManagement.LogError((String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace)))
                    MessageBox.Show(errorMessage, LocalizationExtension.GetResource("OptionalField", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns True when nothing needs saving, when the user saves successfully, or when the user
    ''' discards the changes. Cancel, or closing the dialog, returns False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        Dim retValue = True

        ' Both null checks are evaluated before AndAlso, so WasModified is read only when both
        ' lists exist. A change to either list is enough to trigger the prompt.
        If (ApplicationSettings.CommonOptionalFields IsNot Nothing And ApplicationSettings.SiteOptionalFields IsNot Nothing) AndAlso (ApplicationSettings.CommonOptionalFields.WasModified Or ApplicationSettings.SiteOptionalFields.WasModified) Then
            Dim answer = MessageBox.Show(LocalizationExtension.GetResource("SaveChangesQuestion", Nothing), LocalizationExtension.GetResource("ConfirmExit", Nothing), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)

            Select Case answer
                Case MessageBoxResult.Yes
                    Using New WaitCursor()
                        retValue = Save()
                    End Using
                ' Discarding calls RejectChanges on both lists and leaves retValue True, so
                ' leaving the page goes ahead.
                Case MessageBoxResult.No
                    Using New WaitCursor()
                        ApplicationSettings.CommonOptionalFields.RejectChanges()
                        ApplicationSettings.SiteOptionalFields.RejectChanges()
                    End Using
                Case Else
                    retValue = False
            End Select
        End If
        Return retValue
    End Function

#End Region


#Region " Methods "

    ''' <summary>
    ''' Navigation is allowed only while the database is reachable and ConfirmExit agrees;
    ''' otherwise, setting e.Cancel keeps the user on this page.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        If DatabaseState.CanConnect Then
            If ConfirmExit() Then
                'unsubscribe from event
                RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

                RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, _commonListChangedHandler
                RemoveHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, _siteListChangedHandler
            Else
                e.Cancel = True
            End If
        Else
            MessageBox.Show(LocalizationExtension.GetResource("NavigationCancelledDBConnection", Nothing))
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Each existing list is refreshed with True. Unlike OptionalFieldSetup_Loaded, this does not
    ''' check the database connection first.
    ''' </summary>
    Public Sub Refresh()
        'make sure the localized values get updated

        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then
            ApplicationSettings.CommonOptionalFields.Refresh(True)
        End If

        If ApplicationSettings.SiteOptionalFields IsNot Nothing Then
            ApplicationSettings.SiteOptionalFields.Refresh(True)
        End If
    End Sub

#End Region

End Class
