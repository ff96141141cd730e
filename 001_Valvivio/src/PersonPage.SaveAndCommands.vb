' Edits a single person on the page. It saves the person with validation and concurrency handling,
' reloads optional-field settings, prints credential and visitor cards, pages between people, and
' starts scans. It also supports drag-and-drop between item lists. Save validates the page
' bindings and the person, then hands off to WorkerSave, which persists the data and turns
' exceptions into messages. ConfirmExit runs before paging; depending on the user's answer it
' saves, discards or cancels. Most members share _person, SelectedCredential, PersonHasErrors,
' _pagingSource and the per-site view model lists, so changing any of them affects saving,
' printing and navigation together.
#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.IO
Imports System.Data
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.Composition
Imports System.Windows.Controls.Primitives
Imports System.Security
Imports System.Security.Principal
Imports System.Security.Permissions
Imports Valvivio.DAL
Imports System.Text.RegularExpressions
Imports Telerik.Windows.Controls.ScheduleView
Imports Telerik.Windows.Controls
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Windows.Data
Imports Telerik.Windows.Documents.Spreadsheet.PropertyBags
Imports System.Windows
Imports Microsoft.Expression.Encoder.Devices
Imports Microsoft.Expression.Encoder.Live
Imports System.Windows.Media
Imports System.Text
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Input

#End Region

Partial Public Class PersonPage
    Inherits System.Windows.Controls.Page
    Implements INotifyPropertyChanged

#Region "Drag Drop"

    ''' <summary>
    ''' Starts a drag only while the left button is down and the pointer has moved past the system
    ''' drag threshold from _startPosition on either axis. For example, with a 4-pixel threshold, a
    ''' 5-pixel horizontal move starts it. _isDragging is set before DoDragDrop so further move
    ''' events during the drag don't start a second one. The sender itself is the drag data, so
    ''' ItemsControl_DragOver only accepts it when the sender is a Grid.
    ''' </summary>
    Private Sub DockPanel_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Not _isDragging Then
            Dim position As Point = e.GetPosition(Nothing)

            If Math.Abs(position.X - _startPosition.X) > SystemParameters.MinimumHorizontalDragDistance OrElse Math.Abs(position.Y - _startPosition.Y) > SystemParameters.MinimumVerticalDragDistance Then

                _isDragging = True
                DragDrop.DoDragDrop(TryCast(sender, DependencyObject), sender, System.Windows.DragDropEffects.Move)
            End If
        End If
    End Sub

    Private Sub DockPanel_GiveFeedback(sender As Object, e As GiveFeedbackEventArgs)

    End Sub

    ''' <summary>
    ''' The effect defaults to None and becomes Move only when three things hold: the data is a
    ''' Grid, the Grid's nearest ItemsControl ancestor is not the target, and both controls'
    ''' ItemsSource have the same runtime type. For example, moving between two lists bound to the
    ''' same collection type is allowed, while reordering inside one list is not.
    ''' </summary>
    Private Sub ItemsControl_DragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        e.Effects = DragDropEffects.None
        If e.Data.GetDataPresent(GetType(Grid)) Then

            Dim draggedItem As Grid = DirectCast(e.Data.GetData(GetType(Grid)), Grid)

            Dim draggedItemsContainer As ItemsControl = draggedItem.ParentOfType(Of ItemsControl)()
            '  Allow dragging between itemscontrols but not within one
            '  Also activate only if source is of the same data type as target

            If (Not Object.Equals(sender, draggedItemsContainer)) AndAlso
                Object.Equals(DirectCast(sender, ItemsControl).ItemsSource.GetType, draggedItemsContainer.ItemsSource.GetType) Then
                e.Effects = DragDropEffects.Move

            End If
        End If

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Persists _person and returns True only if the save and the post-save cleanup finish without
    ''' an exception. On a concurrency conflict the user chooses whether to refresh and stop or
    ''' refresh and retry. Yes calls WorkerSave recursively and returns that result, so repeated
    ''' conflicts keep prompting. Every other caught exception shows a message and returns False.
    ''' </summary>
    Private Function WorkerSave() As Boolean
        Dim saveError As String
        Dim SaveErrorTitle As String
        Dim success As Boolean = False
        Dim errorList As New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)


        Try
            _person.Save()

            'clear all validation errors in the required items
            HelperFunctions.ResetValidationErrors(ScheduledVisitsGridView)

            ' Restore the status of the SAM backing to match that of the personsite entries.
            For Each csentry As CredentialSiteViewModel In _credentialsiteVMs
                If csentry.Credential IsNot Nothing Then
                    If Not csentry.Credential.HasSettingsForSite(csentry.Site) Then csentry.ClearSettings()
                End If
            Next

            ' Reached only when the save and the loop above threw nothing; every catch path leaves
            ' this False unless the retry succeeds.
            success = True
        Catch exC As ValvivioConcurrencyException
            SaveErrorTitle = ResourceTools.GetResource("ConcurrencyExceptionTitle")
            saveError = ResourceTools.GetResource("ConcurrencyExceptionMessage")
            ' No refreshes with False and ends the save as failed; Yes refreshes with True and
            ' tries the whole save again.
            If MessageBox.Show(saveError, SaveErrorTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                _person.Refresh(False)
            Else
                _person.Refresh(True)
                success = WorkerSave()
            End If
        Catch exDB As ValvivioDatabaseConnectionLostException
            MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch exSec As SecurityException
            MessageBox.Show(exSec.Message, ResourceTools.GetResource("NoFeaturePermission"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim errorMsg As String = ResourceTools.GetResource("SaveError")
            ' The log gets the full exception text and stack trace, while the user sees only the
            ' generic SaveError resource.
            ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(errorMsg, ResourceTools.GetResource("Person"), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

        Return success
    End Function

    ''' <summary>
    ''' Order matters here. The PIN is pushed first, the connection is checked next, then the card
    ''' number error is collected, then the page bindings and the person are validated. Because of
    ''' AndAlso, _person.Validate runs only if the page bindings pass, so validationErrors stays
    ''' empty when the bindings fail. On success the credential view and selector are refreshed; on
    ''' failure one deduplicated message lists every error.
    ''' </summary>
    Public Function Save() As Boolean
        ' Pushes the typed PIN from the box into the bound value before validation, so the box and the rules below
        ' see the same value.
        If CardPin.GetBindingExpression(TextBox.TextProperty) IsNot Nothing Then CardPin.GetBindingExpression(TextBox.TextProperty).UpdateSource()
        Dim errorMsg As New StringBuilder()
        Dim errorList As New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)
        Dim success As Boolean = False

        ' Returns False without validating or saving when the database can't be reached.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return success
        End If
        ' Add on a specific message that handles the validation errors in the anonymous templates 
        If CardNumberDetails.DataContext IsNot Nothing Then
            ' The card number box's tooltip carries its validation message, so a non-empty tooltip
            ' is counted as an error.
            If CardNumberDetails.ToolTip IsNot Nothing Then
                If Not String.IsNullOrEmpty(CardNumberDetails.ToolTip) Then
                    errorList.Add(CardNumberDetails.ToolTip)
                End If
            End If
        End If

        ' With no person loaded, Save returns False and shows nothing.
        If _person IsNot Nothing Then
            ' Validation using the framework insists that the object is dirty in order to validate.  EG clean objects automatically pass validation.
            If ValidationHelper.IsValid(Me, errorList) AndAlso _person.Validate(validationErrors) Then
                success = WorkerSave()

                If success Then
                    If _person IsNot Nothing Then
                        PersonHasErrors = False
                        'use the CollectionViewSource to refresh the Person's Credential collection. This makes sure that the correct credential is displayed in the CardNumberDetails box after the SelectedPerson.Save() 
                        CollectionViewSource.GetDefaultView(_person.Credentials).Refresh()
                        'Refresh Credential drop-down list here instead of in the WorkerSave() so that this only occurs on the Xaml thread
                        Windows.Data.BindingOperations.GetBindingExpressionBase(CredentialPageSelector, System.Windows.Controls.ItemsControl.ItemsSourceProperty).UpdateTarget()
                    End If
                End If
            Else

                ' ErrorList2 deduplicates across both error sources. If errorList holds the same
                ' text twice, or a formatted validation error equals an earlier line, only the
                ' first copy is appended.
                Dim ErrorList2 As New List(Of String)
                ' Rerun validation to update any visual feedback and alert anyone out there so they can handle the exception.
                ValidationHelper.RevalidateBindings(Me, validationErrors)

                ' Repopulate the validation errors for dependent objects 
                HelperFunctions.DisplayDependentValidationErrors(ScheduledVisitsGridView)

                For Each errorstring In errorList
                    If Not ErrorList2.Contains(errorstring) Then
                        errorMsg.AppendLine(errorstring)
                        ErrorList2.Add(errorstring)
                    End If
                Next

                For Each valError As ValvivioValidationError In validationErrors
                    Dim valErrorString as string
                    ' Picks the line's prefix. When the instance's ToString is blank, the
                    ' localized name of the first property is used, for example "<resource for
                    ' PropertyNames(0)>: message"; otherwise the instance text is used. The first
                    ' branch assumes PropertyNames has at least one entry.
                    If String.IsNullOrWhiteSpace(valError.Instance.ToString) Then
                        valErrorString = $"{Utils.GetResource(valError.PropertyNames(0))}: {valError.ErrorMessage}"
                    Else
                        valErrorString = $"{valError.Instance}: {valError.ErrorMessage}"
                    End If
                    If Not ErrorList2.Contains(valErrorString) Then
                        ErrorList2.Add(valErrorString)
                        errorMsg.AppendLine(valErrorString)
                    End If
                Next

                MessageBox.Show(errorMsg.ToString, ResourceTools.GetResource("Person"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If

        Return success
    End Function

    ''' <summary>
    ''' Reloads the optional-field settings in order: the application-wide common and site lists,
    ''' then each site of the current principal, then the person. The photo selector items are
    ''' refreshed and the image binding is re-read so a changed photo is shown.
    ''' </summary>
    Public Sub Refresh()
        'Need to refresh the entire object graph SAM settings
        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then ApplicationSettings.CommonOptionalFields.Refresh()

        If ApplicationSettings.SiteOptionalFields IsNot Nothing Then ApplicationSettings.SiteOptionalFields.Refresh()

        If _currentPrincipal IsNot Nothing Then
            If _currentPrincipal.Sites IsNot Nothing Then
                For Each _site As Site In _currentPrincipal.Sites
                    _site.OptionalFields.Refresh()
                Next _site
            End If
        End If

        If _person IsNot Nothing Then
            _person.Refresh()
            Dim uet As System.Windows.Data.BindingExpression
            PhotoSelector.Items.Refresh()
            uet = DisplayPhoto.GetBindingExpression(Image.SourceProperty)
            If uet IsNot Nothing Then uet.UpdateTarget()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Rebinds the per-site credential list whenever the credential section gets a new data
    ''' context, then selects the current site in it.
    ''' </summary>
    Private Sub CredentialInfoSection_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        CredentialSettingsBySiteItemsControl.ItemsSource = CredentialSiteEnrollmentPossibilities
        ChangeSelectedSite()
    End Sub

#Region "Constructors and Initializers"

    ''' <summary>
    ''' Subscribes to each site's optional-field collection changes and to each person field view
    ''' model's property changes. If the database is unreachable it shows a message, but
    ''' construction still completes.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' The current principal must be a ValvivioPrincipal; CType throws InvalidCastException for
        ' any other principal type.
        For Each _site As Site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
            If _site.OptionalFields IsNot Nothing Then
                AddHandler _site.OptionalFields.CollectionChanged, AddressOf UpdatePreviewOptionalFields
            End If
        Next _site

        For Each pofVM As PersonOptionalFieldViewModel In _personfieldVMs
            AddHandler pofVM.PropertyChanged, AddressOf POFVMChanged
        Next

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Matches the current site by reference (Is), not by value. With no current site, or no match,
    ''' the first item is selected instead.
    ''' </summary>
    Private Sub ChangeSelectedSite()
        If PersistantData.CurrentSite IsNot Nothing Then
            Dim mySite = CredentialSiteEnrollmentPossibilities.FirstOrDefault(Function(csvm) csvm.Site Is PersistantData.CurrentSite)
            If mySite IsNot Nothing Then
                CredentialSettingsBySiteItemsControl.SelectedItem = mySite
            Else
                ' Need to select something to prevent a null reference of the items control
                CredentialSettingsBySiteItemsControl.SelectedIndex = 0
            End If
        Else
            ' Need to select something to prevent a null reference of the items control
            CredentialSettingsBySiteItemsControl.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Uses the same site-selection rule as ChangeSelectedSite, but for the OptionalFields ListBox
    ''' found by name inside the GroupBox and matched against _personsiteVMs.
    ''' </summary>
    Private Sub OptionalFields_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim myFields = CType(sender, GroupBox).FindName("OptionalFields")

        If PersistantData.CurrentSite IsNot Nothing Then
            Dim mySite = _personsiteVMs.FirstOrDefault(Function(psvm) psvm.Site Is PersistantData.CurrentSite)
            If mySite IsNot Nothing Then
                CType(myFields, ListBox).SelectedItem = mySite
            Else
                ' Need to select something to prevent a null reference of the items control
                CType(myFields, ListBox).SelectedIndex = 0
            End If
        Else
            ' Need to select something to prevent a null reference of the items control
            CType(myFields, ListBox).SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Accepts only Label drops and adds an entry only while the list holds fewer than 4. For
    ''' example, at 3 entries a drop makes it 4 and the next drop is ignored. Select Case compares
    ''' exact runtime types, so a DataContext of any other type adds nothing.
    ''' </summary>
    Private Sub PreviewOptionalFieldsItemsControl_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        If e.Data.GetDataPresent(GetType(Label)) Then
            Dim myList = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields
            If myList.Count < 4 Then
                Dim myLabelDataContext = CType(e.Data.GetData(GetType(Label)), Label).DataContext
                ' An InvalidOperationException while adding is ignored, so the drop simply has no
                ' effect.
                Try
                    Select Case myLabelDataContext.GetType
                        Case GetType(PersonOptionalFieldViewModel)
                            myList.Add(New PreviewOptionalField(CType(myLabelDataContext, PersonOptionalFieldViewModel).OptionalField))
                        Case GetType(PersonSiteOptionalFieldViewModel)
                            With CType(myLabelDataContext, PersonSiteOptionalFieldViewModel)
                                myList.Add(New PreviewOptionalField(.OptionalField, .Site))
                            End With
                    End Select
                Catch ex As InvalidOperationException
                    ' do nothing
                End Try
            End If
        End If
    End Sub

#End Region

#Region "Commands"

    ''' <summary>
    ''' Removes the entry from the current principal's preferences only after the user confirms the
    ''' delete, which names the field.
    ''' </summary>
    Private Sub RemovePreviewOptionalField(sender As Object, e As RoutedEventArgs)
        Dim pofVM As PreviewOptionalFieldViewModel = CType(sender, FrameworkElement).DataContext
        Dim pof As PreviewOptionalField = pofVM.PreviewOptionalField
        If HelperFunctions.ConfirmInstantDelete(ResourceTools.GetResource("PreviewOptionalField"), pof.OptionalField.Name) Then
            CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields.Remove(pof)
        End If
    End Sub

    ''' <summary>
    ''' Printing needs a selected person with no unsaved changes. The dialog style dictionary is
    ''' loaded on first use only. The selected credential is passed when there is one so the card
    ''' template can print its number. A fixed 500×768 size with Manual SizeToContent keeps that
    ''' size.
    ''' </summary>
    Private Sub PrintCredential_Click(sender As Object, e As RoutedEventArgs)
        If _person Is Nothing Then
            HelperFunctions.DisplayErrorMessage(ResourceTools.GetResource("PleaseSelectCredential"), ResourceTools.GetResource("Credential"))
        ElseIf _person.WasModified Then
            HelperFunctions.DisplayErrorMessage(ResourceTools.GetResource("SaveRequiredBeforePrint"), ResourceTools.GetResource("Credential"))
        Else
            Dim window = New ValvivioDialogWindow()

            If stylesDictionary.Source Is Nothing Then
                stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
            End If

            'Pass the SelectedCredential to the new CardPrintPreviewViewModel.  That way the Credential is not null the CardTemplate can print the credential number.
            Dim cardPreviewModel As CardPrintPreviewViewModel
            If SelectedCredential IsNot Nothing Then
                cardPreviewModel = New CardPrintPreviewViewModel(_person, SelectedCredential)
            Else
                cardPreviewModel = New CardPrintPreviewViewModel(_person)
            End If
            window.DataContext = cardPreviewModel


            window.Title = ResourceTools.GetResource("PrintCredential")
            window.Style = stylesDictionary("CardPrintPreview")
            window.Height = 768
            window.Width = 500
            window.SizeToContent = Windows.SizeToContent.Manual
            window.ShowDialog()
        End If

    End Sub

    Private Sub PrintCredential_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' This implementation has been changed from a standard execute/canexecute command because the Print options 
        ' no longer sit at the page level and are now in individual command bars on type specific (ie visitor, credential) 
        ' data templates.  The PrintVisitor command sits on a datagrid command bar and commands pop up from rows and as 
        ' commands cannot easily be passed through to cells on command bars, this execute is needed to collect the data from
        ' a row in the grid for printing.
        ' Therefore any new print commands will need to be enabled in the same way as shown below (passing the parameter from 
        ' the command).
        Dim thisPerson As Person = Nothing
        Dim thisVisit As Visit = Nothing

        ' TryCast turns a parameter of any other type into Nothing, which leads to the
        ' PleaseSelectPerson message. Checks then run in order: no person, unsaved person, no
        ' visit.
        Dim LogDetails As AttendeeVisitPrintInfo = TryCast(e.Parameter, AttendeeVisitPrintInfo)

        If LogDetails IsNot Nothing Then
            thisPerson = LogDetails.Attendee
            thisVisit = LogDetails.Visit
        End If

        If thisPerson Is Nothing Then
            HelperFunctions.DisplayErrorMessage(ResourceTools.GetResource("PleaseSelectPerson"), ResourceTools.GetResource("PrintVisitor"))

        ElseIf thisPerson.WasModified Then
            HelperFunctions.DisplayErrorMessage(ResourceTools.GetResource("SaveRequiredBeforePrint"), ResourceTools.GetResource("PrintVisitor"))

        ElseIf thisVisit Is Nothing Then
            HelperFunctions.DisplayErrorMessage(ResourceTools.GetResource("MustSelectAVisit"), ResourceTools.GetResource("PrintVisitor"))

        Else

            Dim window = New ValvivioDialogWindow()

            If stylesDictionary.Source Is Nothing Then
                stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
            End If

            Dim cardPreviewModel As New CardPrintPreviewViewModel(thisPerson, thisVisit)
            window.DataContext = cardPreviewModel


            window.Title = ResourceTools.GetResource("PrintCredential")
            window.Style = stylesDictionary("CardPrintPreview")
            window.Height = 768
            window.Width = 500
            window.SizeToContent = System.Windows.SizeToContent.Manual
            window.ShowDialog()

        End If

    End Sub

    ''' <summary>
    ''' Enabled only for principals in the CanPrint role.
    ''' </summary>
    Private Sub PrintCredential_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("CanPrint") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' Copies the current photo into the full-size image on every click and toggles the popup open
    ''' or closed.
    ''' </summary>
    Private Sub PhotoControls_MouseDown(sender As Object, e As MouseButtonEventArgs)
        FullSizeImage.Source = DisplayPhoto.Source
        FullSizeImagePopup.IsOpen = Not FullSizeImagePopup.IsOpen
    End Sub

    ''' <summary>
    ''' Runs only when the database is reachable and ConfirmExit allows leaving, which may save or
    ''' discard changes first. DataContext changes only if the move succeeds; a failed move before
    ''' the start is put back on the first item.
    ''' </summary>
    Private Sub PreviousPerson_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            If _pagingSource.MoveCurrentToPrevious() Then
                Me.DataContext = _pagingSource.CurrentItem
            Else
                _pagingSource.MoveCurrentToFirst()
            End If
        End If
    End Sub

    Private Sub PreviousPerson_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If _pagingSource Is Nothing Then
            e.CanExecute = False
        Else
            ' Disabled at position 0, so Previous can't run from the first person.
            e.CanExecute = _pagingSource.CurrentPosition > 0
        End If
    End Sub

    Private Sub NextPerson_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            If _pagingSource.MoveCurrentToNext() Then
                Me.DataContext = _pagingSource.CurrentItem
            Else
                _pagingSource.MoveCurrentToLast()
            End If
        End If
    End Sub

    Private Sub NextPerson_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If _pagingSource Is Nothing Then
            e.CanExecute = False
        Else
            ' For example, with Count 5 the positions are 0–4, so Next is enabled for 0–3 and
            ' disabled at 4.
            e.CanExecute = _pagingSource.CurrentPosition < _pagingSource.Count - 1
        End If
    End Sub

#End Region

#Region "INotifyPropertyChanged"

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#End Region

#Region "Navigation"

    ''' <summary>
    ''' Returns True when it is fine to leave the current person. The user is prompted when the
    ''' person was modified, when a modified credential fails card number validation, or when
    ''' PersonHasErrors is set. Yes returns the result of Save; No discards the changes and returns
    ''' True; Cancel returns False. A new person with nothing to prompt about is discarded silently.
    ''' </summary>
    Friend Function ConfirmExit() As Boolean
        If _person Is Nothing Then Return True

        Dim credentialModified As Boolean
        Dim saved As Boolean
        Dim errorList As New List(Of String)
        credentialModified = False

        If _person.Credentials IsNot Nothing Then
            For Each cred As Credential In _person.Credentials
                If cred.WasModified Then
                    credentialModified = True
                    Exit For
                End If
            Next
        End If

        ' OrElse means ValidateCardNumber runs only when some credential was modified and the
        ' person itself wasn't.
        If _person.WasModified OrElse (credentialModified AndAlso Not ValidateCardNumber(errorList)) OrElse PersonHasErrors Then
            Dim title As String = ResourceTools.GetResource("ConfirmExit")
            Dim message As String = String.Format(ResourceTools.GetResource("SaveChangesToQuestion"), _person.Name)
            Dim result As MessageBoxResult = MessageBox.Show(message, title, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)

            Select Case result
                Case MessageBoxResult.Yes
                    Try
                        Using New WaitCursor()
                            saved = Save()
                        End Using
                    Catch ex As Exception
                        Dim errorMsg As String = ResourceTools.GetResource("SaveError")
                        ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                        MessageBox.Show(errorMsg, ResourceTools.GetResource("Person"), MessageBoxButton.OK, MessageBoxImage.Error)
                        saved = False
                    End Try
                    Return saved

                Case MessageBoxResult.No
                    Using New WaitCursor()
                        ' Both flags are held True only around RejectChanges and cleared right
                        ' after.
                        _deletingCredential = True
                        _addingCredential = True
                        _person.RejectChanges()
                        _deletingCredential = False
                        _addingCredential = False
                        PersonHasErrors = False
                    End Using

                    Dim bindingExpressions As New List(Of System.Windows.Data.BindingExpression)
                    ValidationHelper.GetBindingExpressions(Me, bindingExpressions)
                    ' Re-reading the source into bindings that still show errors replaces leftover
                    ' invalid text with the reverted values.
                    For Each expression As System.Windows.Data.BindingExpression In bindingExpressions
                        If expression.HasError Then expression.UpdateTarget()
                    Next

                    ' After the revert, the first credential is selected if none is selected.
                    If SelectedCredential Is Nothing AndAlso _person.Credentials.Count > 0 Then
                        SelectedCredential = _person.Credentials(0)
                    End If

                    ' A new person that was rejected is dropped, so the page no longer refers to
                    ' it.
                    If _person.IsNew Then
                        _person = Nothing
                    End If

                ' Cancel, or closing the message box, keeps the user on the current person.
                Case Else
                    Return False
            End Select
        ElseIf _person.IsNew Then
            _person.RejectChanges()
            _person = Nothing
            PersonHasErrors = False
        End If

        Return True
    End Function

    Private Sub TransRefresh_Click(sender As Object, e As RoutedEventArgs) Handles TransRefresh.Click
        _transactions.Refresh()
    End Sub

    ''' <summary>
    ''' Rebuilds both per-site view model lists from the principal's current sites, clearing them
    ''' first so there are no duplicates. Each new pair gets the current person, and the selected
    ''' credential when there is one.
    ''' </summary>
    Private Sub PrincipalSitesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        _credentialsiteVMs.Clear()
        _personsiteVMs.Clear()

        For Each _site As Site In _currentPrincipal.Sites
            Dim psVM As New PersonSiteViewModel(_site)
            Dim csVM As New CredentialSiteViewModel(_site)
            If _person IsNot Nothing Then
                psVM.Person = _person
                If SelectedCredential IsNot Nothing Then
                    csVM.Credential = SelectedCredential
                End If
            End If
            _personsiteVMs.Add(psVM)
            _credentialsiteVMs.Add(csVM)
        Next _site
    End Sub

#End Region

#Region "Scanning"

    ''' <summary>
    ''' Created on first access; the handler is attached only at creation, so it is never attached
    ''' twice.
    ''' </summary>
    Public ReadOnly Property ScanTypes As ScanTypeVM
        Get
            If _scanTypes Is Nothing Then
                _scanTypes = New ScanTypeVM()
                AddHandler _scanTypes.PropertyChanged, AddressOf SelectedScanTypeChanged
            End If
            Return _scanTypes
        End Get
    End Property

    ''' <summary>
    ''' Any property change on the scan type view model, not only a selection, closes the dropdown
    ''' and starts a scan.
    ''' </summary>
    Private Sub SelectedScanTypeChanged(sender As Object, e As PropertyChangedEventArgs)
        ScanTypeButton.IsOpen = False
        Scan_Executed()
    End Sub

    ''' <summary>
    ''' Enabled only when the software is licensed for scanning.
    ''' </summary>
    Private Sub Scan_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.Scanning) Then
            e.CanExecute = True
        End If
    End Sub

    ''' <summary>
    ''' Queued at Loaded priority, which is below Render, so PerformScan runs after pending layout
    ''' and rendering such as the dropdown closing.
    ''' </summary>
    Private Sub Scan_Executed()
        Me.Dispatcher.BeginInvoke(New Action(AddressOf PerformScan), System.Windows.Threading.DispatcherPriority.Loaded)
    End Sub

#End Region

End Class
