Option Infer On

Imports System.ComponentModel
Imports System.Data.Objects
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Permissions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports Valvivio.Enums
Imports System.Collections.Generic

Partial Public Class PersonPage
    Inherits Page

#Region "BindingHandlers"
    Private Sub Attendees_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim visit = TryCast(e.NewValue, Visit)
        If visit IsNot Nothing Then
            If visit.Attendees IsNot Nothing Then
                ' All bindings to the same collection share its default view. Clearing first keeps
                ' repeated DataContext changes from stacking duplicate sort keys.
                Dim attendeeView = CollectionViewSource.GetDefaultView(visit.Attendees)
                attendeeView.SortDescriptions.Clear()
                ' The sort is by surname, and then by given name when surnames are equal.
                attendeeView.SortDescriptions.Add(New SortDescription("Surname", ListSortDirection.Ascending))
                attendeeView.SortDescriptions.Add(New SortDescription("GivenName", ListSortDirection.Ascending))
            End If
        End If
    End Sub
#End Region

#Region "Loaded"

    Private Sub OptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        ' The handler reads e.Source rather than sender, and it acts only when the box's
        ' DataContext is a PersonOptionalFieldViewModel. Other auto-complete boxes that raise
        ' LostFocus through the same handler are left alone.
        Dim AutoCompleteBox = TryCast(e.Source, Telerik.Windows.Controls.RadAutoCompleteBox)
        If (AutoCompleteBox IsNot Nothing) Then
            Dim fieldVM = TryCast(AutoCompleteBox.DataContext, PersonOptionalFieldViewModel)
            If fieldVM IsNot Nothing Then
                If AutoCompleteBox.SelectedItem IsNot Nothing Then
                    ' SetValue checks the value against the property type, so this works only
                    ' while the box's items are strings. If an item is selected when focus leaves,
                    ' it is copied into SearchText so the box shows the chosen value.
                    AutoCompleteBox.SetValue(Telerik.Windows.Controls.RadAutoCompleteBox.SearchTextProperty, AutoCompleteBox.GetValue(Telerik.Windows.Controls.RadAutoCompleteBox.SelectedItemProperty))
                End If
            End If
        End If
    End Sub

    Private Sub SiteOptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        ' This is the same rule as the person optional-field handler, but it applies only to boxes
        ' bound to a PersonSiteOptionalFieldViewModel.
        Dim AutoCompleteBox = TryCast(e.Source, Telerik.Windows.Controls.RadAutoCompleteBox)
        If (AutoCompleteBox IsNot Nothing) Then
            Dim sitefieldVM = TryCast(AutoCompleteBox.DataContext, PersonSiteOptionalFieldViewModel)
            If sitefieldVM IsNot Nothing Then
                If AutoCompleteBox.SelectedItem IsNot Nothing Then
                    AutoCompleteBox.SetValue(Telerik.Windows.Controls.RadAutoCompleteBox.SearchTextProperty, AutoCompleteBox.GetValue(Telerik.Windows.Controls.RadAutoCompleteBox.SelectedItemProperty))
                End If
            End If
        End If
    End Sub

    Private Sub PreviewOptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        ' This is the same rule again, but it applies only to boxes bound to a
        ' PreviewOptionalFieldViewModel.
        Dim AutoCompleteBox = TryCast(e.Source, Telerik.Windows.Controls.RadAutoCompleteBox)
        If (AutoCompleteBox IsNot Nothing) Then
            Dim previewVM = TryCast(AutoCompleteBox.DataContext, PreviewOptionalFieldViewModel)
            If previewVM IsNot Nothing Then
                If AutoCompleteBox.SelectedItem IsNot Nothing Then
                    AutoCompleteBox.SetValue(Telerik.Windows.Controls.RadAutoCompleteBox.SearchTextProperty, AutoCompleteBox.GetValue(Telerik.Windows.Controls.RadAutoCompleteBox.SelectedItemProperty))
                End If
            End If
        End If
    End Sub
#End Region

#Region "TreeViewAttendees"
    Private Sub PossibleAttendeesCVS_Filter(sender As Object, e As FilterEventArgs)
        ' Only the name is lower-cased here, so _filterText must already be stored in lower case
        ' to match. Items that are already attendees are always hidden. DirectCast throws if an
        ' item is not a Person.
        If Attendees.Items.Contains(e.Item) OrElse (Not String.IsNullOrWhiteSpace(_filterText) AndAlso Not DirectCast(e.Item, Person).Name.ToLower.Contains(_filterText)) Then
            e.Accepted = False
        End If
    End Sub
    Private Sub ListBox_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The filter is evaluated only when the view refreshes. This re-applies it against the
        ' current attendees and filter text.
        CType(sender.FindResource("PossibleAttendeesCVS"), CollectionViewSource).View.Refresh()
    End Sub
#End Region

#Region "validation"
    ''' <summary>
    ''' Triggers validation of the cardnumbertextbox.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CardNumberDetails_LostFocus(sender As Object, e As RoutedEventArgs)
        ' LostFocus bubbles up from the inner editors, so validation runs only after focus has
        ' left the whole card number control.
        If Not CardNumberDetails.IsKeyboardFocusWithin Then
            ValidateCardNumber(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Validates the cardnumbertextbox control.
    ''' </summary>
    ''' <param name="errorMessages"></param>
    ''' <returns>Whether the controls are valid. If there are validation errors they will
    ''' be added to the provided list.</returns>
    Private Function ValidateCardNumber(ByVal errorMessages As List(Of String)) As Boolean
        ' The function returns False on any error. When errorMessages is Nothing, as from the
        ' LostFocus handler, the caller only gets the flag.
        Dim valid As Boolean = False

        ' CType throws unless the first rule in the binding group is a CardNumberValidationRule.
        ' The rule needs OwnerParent set before it runs.
        CType(CardNumberDetails.BindingGroup.ValidationRules(0), CardNumberValidationRule).OwnerParent = CardNumberDetails

        ' Clearing earlier errors first makes GetErrors below reflect only this run.
        For Each binding In CardNumberDetails.BindingGroup.BindingExpressions
            Validation.ClearInvalid(binding)
        Next
        ' This runs the rules without writing to the source. Values are committed only when there
        ' are no errors.
        CardNumberDetails.BindingGroup.ValidateWithoutUpdate()
        If (Validation.GetErrors(CardNumberDetails).Count = 0) Then
            CardNumberDetails.BindingGroup.CommitEdit()
            valid = True
        ElseIf errorMessages IsNot Nothing Then
            'validation errors
            errorMessages.Add(Validation.GetErrors(CardNumberDetails)(0).ErrorContent)
        End If
        Return valid
    End Function
#End Region


#Region "Person Form"
    ''' <summary>
    ''' Synchronizes the person with all the controllers
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SyncPerson(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dataContext = TryCast(sender.datacontext, PersonSiteViewModel)
        If (dataContext IsNot Nothing) Then
            ' Sync runs only when the person has no unsaved changes. Otherwise the user gets an
            ' error naming the person.
            If Not dataContext.Person.WasModified Then
                For Each cred As Credential In dataContext.Person.Credentials
                    dataContext.Settings.PersonSync(cred)
                Next
            Else
                Dim message = [String].Format(ResourceTools.GetResource("PersonBeingModified"), dataContext.Person.GivenName, dataContext.Person.Surname)
                MessageBox.Show(message, ResourceTools.GetResource("PersonSiteSync"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' routed event handler that is triggered when the person details control raises a Validation event to indicate the 
    ''' existence of an error. This marks the person as invalid in the client.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e">the validation action.</param>
    ''' <remarks></remarks>
    Private Sub Person_UI_Error(sender As Object, e As ValidationErrorEventArgs)
        ' Removed actions are ignored, so this handler never resets PersonHasErrors.
        If e.Action = ValidationErrorEventAction.Added Then
            PersonHasErrors = True
        End If
    End Sub

#Region "Property Changed Handlers"
    Private Sub PersonPropertyChangedHandler(sender As System.Object, e As System.ComponentModel.PropertyChangedEventArgs)

        If e.PropertyName = "IsDeleted" Then
            PersonIsDeleted = True
            ' NavigationService is Nothing when the page is not hosted in a navigating frame. In
            ' that case there is no message and no navigation, but the DataContext is still
            ' cleared.
            If Not Me.NavigationService Is Nothing Then
                'this only occurs when someone is deleted using the contact manager datagrid. 
                MessageBox.Show(ResourceTools.GetResource("PersonDeletedMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                ' GoBack needs an entry in the back journal.
                Me.NavigationService.GoBack()
            End If
            'Before OK button is pressed, the above Binding removes the Credentialgrid from the UI. We must clear the Datacontext to disable
            'any UI element (button) that causes a processor intensive Reload
            Me.DataContext = Nothing

            'Credential information doesn't show up when entering a number from the keypadenter.  Changing arguments for the updatetarget function.
            BindingOperations.GetBindingExpressionBase(CredentialInfo, FrameworkElement.DataContextProperty).UpdateTarget()
        End If

    End Sub

    Private Sub POFVMChanged(sender As System.Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a change to the field name affects the item's place in the view.
        If e.PropertyName = "OptionalFieldName" Then
            'Refreshing the whole view blows up and causes a phantom add message.
            'I manually tell the grid to refresh which is safe and doesnt cause the VS crash that causes phantom add message.
            Dim cv As IEditableCollectionView = CollectionViewSource.GetDefaultView(_personfieldVMs)
            ' EditItem and CommitEdit on one item make the view re-place only that item. sender
            ' must be an item of _personfieldVMs.
            cv.EditItem(sender)
            cv.CommitEdit()

        End If
    End Sub

#End Region

#Region "Credential Section"


    ''' <summary>
    ''' Expands site enrollment section when user enrolls a user to a site for an existing credential.
    ''' </summary>
    Private Sub CredentialSiteEnrollment_Checked(sender As Object, e As RoutedEventArgs)
        ' This is late-bound. The checkbox's parent must expose FindName within the expander's
        ' name scope, or nothing expands.
        Dim item = e.OriginalSource.parent
        Dim expander = TryCast(item.FindName("SiteEnrollmentExpander"), Expander)
        If expander IsNot Nothing Then
            expander.IsExpanded = True
        End If
    End Sub

    Private Sub Status_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)

    End Sub
#End Region

#Region "Filtering"


    Private Sub CredentialTypeViewSource_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)

        ' Items are expected to be CredentialType values. Any type not listed below is always
        ' offered.
        Select Case CType(TryCast(e.Item, [Enum]), Enums.CredentialType)
            Case Valvivio.Enums.CredentialType.Kaba
                e.Accepted = ApplicationSettings.AppSettings.KabaIntegratedMode
            Case Valvivio.Enums.CredentialType.MobileBLE
                ' Show MobileBLE as an option only if the RSA key exists
                e.Accepted = ApplicationSettings.AppSettings.RSAKeyExists()
            Case Valvivio.Enums.CredentialType.AgencyCard
                ' Show Agency as an Option under credential type only if a license has been purchased
                e.Accepted = SoftwareRegistration.IsCYVORIALicense
            Case Else
                e.Accepted = True
        End Select
    End Sub

    Private Sub TransCredentialTypeViewSource_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)

        ' Unlike the main list, no licence or key check applies here, because these two types are
        ' never offered as transient.
        Select Case CType(TryCast(e.Item, [Enum]), Enums.CredentialType)
            Case Valvivio.Enums.CredentialType.Kaba
                e.Accepted = ApplicationSettings.AppSettings.KabaIntegratedMode
            Case Valvivio.Enums.CredentialType.MobileBLE,
                 Valvivio.Enums.CredentialType.AgencyCard
                ' No transient credentials for MobileBLE, and not for AgencyCard either.
                e.Accepted = False
            Case Else
                e.Accepted = True
        End Select
    End Sub

#End Region

#Region "Enrollment"
    ''' <summary>
    ''' enrolls the associated person in an individual site or all sites.
    ''' </summary>
    ''' <param name="sender">the EnrollInALlSites Checkbox.</param>
    ''' <param name="e"></param>
    ''' <remarks>When checked the person is enrolled. When unchecked all the site enrollments for the selected person
    ''' are deleted and the credentials purged. When the parent credential is saved, so will all the site enrollments
    ''' marked for deletion.
    ''' </remarks>
    Private Sub EnrollInAllSitesCheckBox_Click(sender As Object, _
                                           e As System.Windows.RoutedEventArgs)
        ' DirectCast throws if the handler is attached to anything other than a CheckBox.
        Dim box As CheckBox = DirectCast(sender, CheckBox)
        Using waitCursor As New WaitCursor
            ' Nothing happens while the enrolment grid is disabled or no person is loaded.
            If SiteEnrolmentGridView.IsEnabled AndAlso _person IsNot Nothing Then
                ' Only the sites of the current principal are changed. Unlike the visibility
                ' handler, this DirectCast throws when the principal is not a ValvivioPrincipal.
                For Each site As Site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                    If box.IsChecked.GetValueOrDefault Then
                        Try
                            ' An ArgumentException for one site is ignored and the loop moves on
                            ' to the next site.
                            _person.EnrollInSite(site)
                        Catch ex As ArgumentException
                            ' user already explicitly enrolled in site.
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            If box.IsChecked.GetValueOrDefault Then
                                MessageBox.Show(ResourceTools.GetResource("AddError"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Else
                                MessageBox.Show(ResourceTools.GetResource("DeleteError"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                            ' The first unexpected failure stops the loop. Sites handled before it
                            ' keep their change.
                            Exit For
                        End Try
                    Else
                        Try
                            _person.RemoveFromSite(site)
                        Catch ex As ArgumentException
                            'if site was not explicitly enrolled in us will get this exception.
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            If box.IsChecked.GetValueOrDefault Then
                                MessageBox.Show(ResourceTools.GetResource("AddError"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Else
                                MessageBox.Show(ResourceTools.GetResource("DeleteError"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                            ' As with enrolling, removals already made stay in place after a
                            ' failure.
                            Exit For
                        End Try
                    End If
                Next
            End If
        End Using
    End Sub

    Private Sub EnrollInAllSitesCheckBox_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' The checkbox is bound only when it is shown, a person is loaded and the principal has
        ' the expected type.
        If CType(sender, CheckBox).IsVisible AndAlso _person IsNot Nothing AndAlso TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            'The page does not load the site enrollment
            EnrollInAllSitesCheckBox.DataContext = _person
            Dim expression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(EnrollInAllSitesCheckBox, ToggleButton.IsCheckedProperty)
            ' Re-reading the target recomputes IsChecked from the person's current enrolments.
            If expression IsNot Nothing Then expression.UpdateTarget()
        End If
    End Sub

    Private Sub SiteSelectionChange_Executed(sender As System.Object, e As ExecutedRoutedEventArgs)
        'This function is triggered when the selection of the sites changes. This could happen
        'when any site attribute changes (i.e name, or a new site changes to the group).
        'When the selection changes, the EnrollInAllSitesCheckBox might have to be changed
        '(i.e: set to true).
        'It finds the expression for the IsCheckedProperty attaced to the EnrollInAllSitesCheckBox,
        'And ask it to validate itself (which triggers the recalculation of the IsChecked property
        Dim Expression As BindingExpressionBase
        Expression = BindingOperations.GetBindingExpressionBase(EnrollInAllSitesCheckBox,
                                                                ToggleButton.IsCheckedProperty)
        ' The expression is Nothing if IsChecked has no binding.
        If Expression IsNot Nothing Then
            Expression.UpdateTarget()
        End If
    End Sub

    Private Sub SiteSelectionChange_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        'We can always execute this...
        e.CanExecute = True
    End Sub

    Private Sub OpenMobileBLECredentialsFile_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)

        ' DirectCast throws if the command source is not a FrameworkElement. CanExecute stays
        ' False unless the test below passes.
        Dim credential As Credential = TryCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, Credential)

        If ApplicationSettings.AppSettings.RSAKeyExists AndAlso credential IsNot Nothing AndAlso credential.Type = CredentialType.MobileBLE Then
            e.CanExecute = True
        End If

    End Sub


    Private Sub OpenMobileBLECredentialsFile_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim credential As Credential = TryCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, Credential)
        Dim mobileBLECredentialsFile As MobileBLECredentialFile = Nothing
        Dim selectionVM As MobileBLESelectionViewModel
        Dim dialog As ValvivioDialogWindow

        If credential IsNot Nothing AndAlso credential.Type = CredentialType.MobileBLE Then
            Dim openfiledialog = New Microsoft.Win32.OpenFileDialog
            openfiledialog.DefaultExt = ".kbmc"
            openfiledialog.Filter = "Valvivio BLE Mobile Credential (.kbmc)|*.kbmc"

            ' Cancelling or closing the dialog gives False, so no file is read.
            Dim result As Boolean = openfiledialog.ShowDialog()

            If result = True Then
                Try
                    mobileBLECredentialsFile = MobileBLECredentialFile.DecryptMobileBLECredentialFile(openfiledialog.FileName)
                Catch ex As InvalidDataException
                    MessageBox.Show(ex.Message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                Catch ex As Exception
                    Dim message As String = ResourceTools.GetResource("MobileBLEFileError")
                    MessageBox.Show(message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End Try

                selectionVM = New MobileBLESelectionViewModel(mobileBLECredentialsFile)
                dialog = New ValvivioDialogWindow With {.DataContext = selectionVM}

                ' A missing style key yields Nothing for the style.
                dialog.Style = (New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")})("MobileBLESelectionStyle")
                ' This is set before ShowDialog, which blocks until the dialog closes.
                selectionVM.ParentVisual = dialog
                dialog.Title = FileAttributes.AssemblyProduct
                dialog.ShowDialog()
                ' Closing the dialog without a result leaves DialogResult as Nothing, which counts
                ' as cancel.
                If dialog.DialogResult.GetValueOrDefault = True AndAlso selectionVM.SelectedCredential IsNot Nothing Then
                    Try
                        ' If setting CardNumber throws, RegistrationKey is not set, and the error
                        ' text is shown as a warning.
                        credential.CardNumber = selectionVM.SelectedCredential.OemInfo
                        credential.RegistrationKey = selectionVM.SelectedCredential.RegistrationKey
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Finally
                        ' Visibility depends on the credential state, so it is re-read even when
                        ' an assignment failed.
                        CardNumberDetails.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
                        MobileBLEPanel.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
                    End Try

                End If
            End If

        End If

    End Sub


    Private Sub SendToPhone_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)

        ' Only MobileBLE credentials that are already saved can be sent. DirectCast throws if the
        ' credential is not a Base.
        If SelectedCredential IsNot Nothing AndAlso SelectedCredential.Type = CredentialType.MobileBLE AndAlso Not DirectCast(SelectedCredential, Base).IsNew Then
            e.CanExecute = True
        End If

    End Sub


    Private Sub SendToPhone_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim sendToPhoneVM As New MobileBLESendToPhoneViewModel
        Dim dialog As New ValvivioDialogWindow With {.DataContext = sendToPhoneVM}
        dialog.Style = (New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")})("MobileBLESendToPhoneStyle")
        sendToPhoneVM.ParentVisual = dialog
        dialog.Title = FileAttributes.AssemblyProduct
        dialog.ShowDialog()
        If dialog.DialogResult.GetValueOrDefault = True Then
            ' This runs outside the Try below, so RegistrationKey must not be Nothing. The
            ' upper-cased key is used both for display and for the e-mail.
            Dim selectedCredKey = SelectedCredential.RegistrationKey.ToUpper
            If sendToPhoneVM.ShowKey Then
                Dim showKeyDialog = New ValvivioDialogWindow()
                Dim showKeyVM = New MobileBLEShowKeyViewModel(selectedCredKey)
                showKeyDialog.DataContext = showKeyVM
                showKeyDialog.Style = (New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")})("MobileBLEShowKeyStyle")
                showKeyDialog.Title = FileAttributes.AssemblyProduct
                ' Show is not modal, so this method returns while the key is still on screen.
                showKeyDialog.Show()
            Else
                Try
                    ' If the DataContext is not a Person, p is Nothing and the Catch below shows
                    ' the resulting error.
                    Dim p As Person = TryCast(DataContext, Person)
                    Dim s As String = Utils.GetResource("MobileBLEEmailSubject")
                    Dim b As String = String.Format(Utils.GetResource("MobileBLEEmailBody"), p.Name, selectedCredKey)
                    Dim receipts = New List(Of String)
                    Dim recipient = p.Email

                    ' An address made only of white space counts as no address.
                    If recipient IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(recipient) Then
                        receipts.Add(recipient)
                    End If

                    If receipts.Count > 0 Then
                        If Not ApplicationSettings.SMTP.SendEmail(receipts.ToArray, s, b, Nothing, False) Then
                            MessageBox.Show(String.Format(Utils.GetResource("CouldNotSendEmail"), p.Name), FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Warning)
                            Return
                        End If
                    Else
                        MessageBox.Show(String.Format(Utils.GetResource("MobileBLENoEmail"), p.Name), FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Warning)
                        ' Focus moves to the address field so that an address can be entered
                        ' before retrying.
                        EmailAddress.Focus()
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Warning)
                End Try
            End If
        End If

    End Sub

    Private Sub GeneratePIN_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim credential = TryCast(sender.DataContext, Credential)
        If credential IsNot Nothing Then
            Try
                ' The text of a SecurityException is shown directly. Any other error is logged and
                ' replaced by a generic message.
                credential.GeneratePIN()
            Catch ex As Security.SecurityException
                MessageBox.Show(ex.Message, ResourceTools.GetResource("Credential"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                MessageBox.Show(ResourceTools.GetResource("GeneratePINError"), ResourceTools.GetResource("Credential"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

#End Region
#End Region

End Class
