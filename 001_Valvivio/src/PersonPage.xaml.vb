' Drives the person editing page: loading, leaving, refreshing permission-dependent bindings,
' keeping optional-field view models in step with their source collections, and selecting or
' adding credentials. On Loaded the page checks the database, picks a default credential type from
' the principal's site, hooks navigation and culture events, chooses a photo, syncs the selected
' credential and refreshes every permission binding. The _person, _selectedCredential and the
' _deletingCredential and _addingCredential flags are shared by the SelectedCredential setter,
' CredentialCollectionChanged and AddNewCredential. The flags tell the collection handler whether
' a change came from this page. NavigationService_Navigating undoes the Loaded wiring and resets
' that credential state when the user leaves.
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports BCL
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Microsoft.Win32
Imports System.Collections.Specialized
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls.Navigation

Partial Public Class PersonPage
    Inherits Page
    Implements INotifyPropertyChanged


#Region "NavigationAndLoad"
    ''' <summary>
    ''' Runs on every load, including when returning to the page, so any setup here must tolerate
    ''' running more than once.
    ''' </summary>
    Private Sub PersonPage_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseNotFoundMessage"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            ' Without a database connection none of the later setup runs, so handlers, photo
            ' selection and bindings stay unset.
            Exit Sub
        End If

        ' Keeps the paging source's current item pointing at the person this page displays.
        If _pagingSource IsNot Nothing Then _pagingSource.MoveCurrentTo(DataContext)
        ' UpdateTarget makes the target re-read its source, so the custom ID field's visibility
        ' and label reflect current settings on each load.
        CustomPersonIDFields.GetBindingExpression(VisibilityProperty).UpdateTarget()
        CustomPersonIDLabel.GetBindingExpression(ContentControl.ContentProperty).UpdateTarget()

        ' When there is exactly one site, or exactly one enrolled site, that site's default
        ' credential type becomes the preselected type for adding.
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso (DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)).Sites.Count = 1 OrElse (DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)).EnrolledSites.Count = 1 Then
            ' Sites is preferred when it has exactly one entry; otherwise the single EnrolledSites
            ' entry is used.
            Dim site = If((DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)).Sites.Count = 1, (DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)).Sites(0), (DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)).EnrolledSites(0))
            If site IsNot Nothing Then
                OtherCredentialTypes.SelectedItem = site.DefaultCredentialType
                ' AddCredential_Click reads the type to create from AddCredential's DataContext,
                ' so this sets what a plain Add click creates.
                AddCredential.SetValue(DataContextProperty, site.DefaultCredentialType)
            End If
        End If

        ' Paired with the RemoveHandler in NavigationService_Navigating, so handlers do not stack
        ' across repeated loads once navigation proceeds.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        ' A culture change rebuilds the per-site credential settings through CultureChanged.
        AddHandler LocalizationExtension.CurrentCultureChanged, AddressOf CultureChanged


        If _person IsNot Nothing AndAlso _person.Photos.Count > 0 Then
            ' Only picks a photo when none is selected yet, so a user's choice survives reloading
            ' the page.
            If PhotoSelector.SelectedIndex = -1 Then
                ' Falls back to the first photo when DefaultPhoto is not found in Photos. For
                ' example, with three photos and DefaultPhoto equal to the second, the loop leaves
                ' index 1 selected.
                PhotoSelector.SelectedIndex = 0
                For i As Integer = 0 To _person.Photos.Count - 1
                    If _person.Photos(i) = _person.DefaultPhoto Then
                        PhotoSelector.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
            RefreshPhotoBinding(PhotoSelector.SelectedIndex)
        End If

        ' Routes the selector's current item through the property setter, so credential-site view
        ' models and listeners are updated.
        SelectedCredential = CredentialPageSelector.SelectedItem

        MaskedPINNumber.Password = "99999"
        UpdatePermissionBindings()
        ' Refresh re-evaluates the view's filter and sort over the credential types.
        DirectCast(FindResource("CredentialTypeCVS"), CollectionViewSource).View.Refresh()
        GivenName.Focus()
    End Sub

    ''' <summary>
    ''' Clearing ItemsSource before reassigning the same collection forces the item templates to be
    ''' regenerated, so localized text is rebuilt in the new culture.
    ''' </summary>
    Private Sub CultureChanged()
        CredentialSettingsBySiteItemsControl.ItemsSource = Nothing
        CredentialSettingsBySiteItemsControl.ItemsSource = CredentialSiteEnrollmentPossibilities
        ChangeSelectedSite()
    End Sub

    ''' <summary>
    ''' Forces every permission-dependent Visibility or IsEnabled binding to re-read its source,
    ''' grouped by tab: person info, credentials, optional fields and visits.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        PersonInfoDockPanel.GetBindingExpression(VisibilityProperty).UpdateTarget()
        AddPhoto.GetBindingExpression(VisibilityProperty).UpdateTarget()
        EditPhoto.GetBindingExpression(VisibilityProperty).UpdateTarget()
        DeletePhoto.GetBindingExpression(VisibilityProperty).UpdateTarget()
        PersonInfoStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        ScanningControls.GetBindingExpression(VisibilityProperty).UpdateTarget()


        CredentialsTab.GetBindingExpression(VisibilityProperty).UpdateTarget()
        CredentialInfoSection.GetBindingExpression(VisibilityProperty).UpdateTarget()
        ' GetBindingExpression returns Nothing when the property has no binding on that element,
        ' so these lines check before updating.
        If AddCredential.GetBindingExpression(VisibilityProperty) IsNot Nothing Then AddCredential.GetBindingExpression(VisibilityProperty).UpdateTarget()
        PrintCredential.GetBindingExpression(VisibilityProperty).UpdateTarget()
        If DeleteCredential.GetBindingExpression(VisibilityProperty) IsNot Nothing Then DeleteCredential.GetBindingExpression(VisibilityProperty).UpdateTarget()

        BatchDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        CardNumberDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        PINDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        CredentialNameDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        CloneCredential.GetBindingExpression(VisibilityProperty).UpdateTarget()
        ActiveCheckBox.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        ChangeSelectedSite()
        'OptionalFields
        OptionalFieldsTab.GetBindingExpression(VisibilityProperty).UpdateTarget()
        CommonOptionalFieldsItemsControl.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        If OptionalFields.GetBindingExpression(IsEnabledProperty) IsNot Nothing Then OptionalFields.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        CommentDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        ' Grid rows are handled one by one because each row carries its own IsEnabled binding.
        Dim enrolmentItems = TryCast(SiteEnrolmentGridView.ItemsSource, IEnumerable)
        Dim visitItems As IEnumerable
        If enrolmentItems IsNot Nothing Then
            For Each item In enrolmentItems
                ' ContainerFromItem returns Nothing for rows that have no generated container,
                ' such as rows virtualized out of view, so those are skipped.
                Dim row = TryCast(SiteEnrolmentGridView.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
            Next
        End If
        IntrusionUserComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        'Visits
        Visits.GetBindingExpression(VisibilityProperty).UpdateTarget()
        ScheduleVisit.GetBindingExpression(VisibilityProperty).UpdateTarget()
        visitItems = TryCast(ScheduledVisitsGridView.ItemsSource, IEnumerable)
        If visitItems IsNot Nothing Then
            For Each item In visitItems
                Dim row = TryCast(ScheduledVisitsGridView.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    ' The split button lives inside the row template, so it is found by searching
                    ' the row's visual children.
                    Dim splitbutton = row.FindChildByType(Of RadSplitButton)()
                    If splitbutton IsNot Nothing Then splitbutton.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        ShowAddAttendeePopUp.GetBindingExpression(VisibilityProperty).UpdateTarget()
        Attendees.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        VisitCommentDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        PreviewOptionalFieldsGroupBox.GetBindingExpression(VisibilityProperty).UpdateTarget()
        PreviewOptionalFieldsItemsControl.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' Leaving needs no confirmation only when the database is reachable and the person is deleted;
    ''' in every other case ConfirmExit decides, and a refusal cancels the navigation and keeps the
    ''' page.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        If DbExtensions.DatabaseState.CanConnect AndAlso PersonIsDeleted Then
        ElseIf Not ConfirmExit() Then
            e.Cancel = True
            Exit Sub
        End If
        RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        ' Direct field assignments bypass the SelectedCredential setter, so leaving does not
        ' trigger credential validation or its error dialog.
        ResetValidationErrors(ScheduledVisitsGridView)
        _selectedCredential = Nothing
        _deletingCredential = False
        _addingCredential = False

        ' With no person loaded, the back entry is removed once the navigation reaches Loaded
        ' priority, so Back does not return to this page.
        If _person Is Nothing AndAlso (e.NavigationMode = NavigationMode.[New] Or e.NavigationMode = NavigationMode.Forward) Then
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded, New Action(AddressOf NavigationService.RemoveBackEntry))
        End If
    End Sub

#End Region

#Region "Person TeleriK Grid Views Setup"
    ''' <summary>
    ''' Keeps _personfieldVMs matching the common optional fields; nothing happens while no person
    ''' is loaded.
    ''' </summary>
    Private Sub UpdateCommonOptionalFields(sender As Object, e As NotifyCollectionChangedEventArgs)
        'ensures that when a new optional field is created or a optional field is deleted it is removed from the UI immediately 
        If _person IsNot Nothing Then
            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    ' Each new field gets a view model tied to the current person and subscribed
                    ' to POFVMChanged.
                    For Each field As OptionalField In e.NewItems
                        Dim fieldvm = New PersonOptionalFieldViewModel(field) With {
                            .Person = _person
                        }
                        AddHandler fieldvm.PropertyChanged, AddressOf POFVMChanged
                        _personfieldVMs.Add(fieldvm)
                    Next
                Case NotifyCollectionChangedAction.Remove
                    For Each field As OptionalField In e.OldItems
                        ' Only the first view model for the field is removed; Exit For stops the
                        ' loop right after RemoveAt, so the shifted indices are never read.
                        For i As Integer = 0 To _personfieldVMs.Count - 1
                            If Object.Equals(_personfieldVMs(i).OptionalField, field) Then
                                RemoveHandler _personfieldVMs(i).PropertyChanged, AddressOf POFVMChanged
                                _personfieldVMs.RemoveAt(i)
                                Exit For
                            End If
                        Next
                        'remove optional field from preview optional field 
                        Dim p = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
                        ' The same field is also dropped from the user's preview preferences,
                        ' removing only the first matching entry.
                        For i As Integer = 0 To p.Preferences.PreviewOptionalFields.Count - 1
                            If Object.Equals(p.Preferences.PreviewOptionalFields(i).OptionalField, field) Then
                                p.Preferences.PreviewOptionalFields.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    Next
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The sender's Parent is the owning site; a list without a parent is handled as the common
    ''' fields.
    ''' </summary>
    Private Sub UpdatePreviewOptionalFields(sender As Object, e As NotifyCollectionChangedEventArgs)
        Dim site = CType(sender, OptionalFieldList).Parent
        Dim p = CType(Thread.CurrentPrincipal, ValvivioPrincipal)

        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each field As OptionalField In e.OldItems
                ' Walks backwards so that RemoveAt does not shift entries that are still to be
                ' checked, which lets the common-field case remove every matching entry.
                For index As Integer = p.Preferences.PreviewOptionalFields.Count - 1 To 0 Step -1
                    If site Is Nothing Then
                        If Object.Equals(field, p.Preferences.PreviewOptionalFields(index).OptionalField) Then
                            p.Preferences.PreviewOptionalFields.RemoveAt(index)
                        End If
                    Else
                        ' For a site's list, only the first entry matching both the site and the
                        ' field is removed.
                        If Object.Equals(site, p.Preferences.PreviewOptionalFields(index).Site) AndAlso Object.Equals(field, p.Preferences.PreviewOptionalFields(index).OptionalField) Then
                            p.Preferences.PreviewOptionalFields.RemoveAt(index)
                            Exit For
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors additions and removals in the preview optional fields into _previewfieldVMs; new
    ''' view models are bound to the person in DataContext.
    ''' </summary>
    Private Sub UpdatePreviewOptionalFieldVMs(sender As Object, e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each field As PreviewOptionalField In e.NewItems
                    _previewfieldVMs.Add(New PreviewOptionalFieldViewModel(field) With {.Person = (DirectCast(DataContext, Person))})
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each field As PreviewOptionalField In e.OldItems
                    For index As Integer = 0 To _previewfieldVMs.Count - 1
                        If Object.Equals(field, _previewfieldVMs(index).PreviewOptionalField) Then
                            _previewfieldVMs.RemoveAt(index)
                            Exit For
                        End If
                    Next
                Next
        End Select

    End Sub

#End Region

#Region "Credential Selector Methods"
    ''' <summary>
    ''' The setter validates the credential being left, reverts the selection on failure, and pushes
    ''' the new credential to every credential-site view model.
    ''' </summary>
    Public Property SelectedCredential As Credential
        Get
            Return _selectedCredential
        End Get
        Set(value As Credential)
            ' Setting the same value changes nothing; when both are Nothing, a change notification
            ' is still raised so bound targets re-read the empty selection.
            If Object.Equals(_selectedCredential, value) Then
                If value Is Nothing Then
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCredential"))
                End If
                Return
            End If

            Dim cardnumbervalidationlist As New List(Of String)
            Dim validationerrors As New List(Of ValvivioValidationError)
            'need to manual validate the selected credential before switching to the next credential 
            If Not _deletingCredential AndAlso _selectedCredential IsNot Nothing Then
                ' Card-number checks fill cardnumbervalidationlist and credential checks fill
                ' validationerrors, and both lists feed the combined message below.
                If Not ValidateCardNumber(cardnumbervalidationlist) OrElse Not _selectedCredential.Validate(validationerrors) Then
                    If CardPin.GetBindingExpression(TextBox.TextProperty) IsNot Nothing Then CardPin.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
                    ValidationHelper.RevalidateBindings(CredentialInfo, validationerrors)
                    Dim str As New StringBuilder
                    For Each errorstring In cardnumbervalidationlist
                        str.AppendLine(errorstring)
                    Next
                    For Each err As ValvivioValidationError In validationerrors
                        ' Each credential error is shown as "DisplayName: message" and skipped
                        ' when the card-number list already holds the same text.
                        Dim error_string As String = String.Format("{0}: {1}", DirectCast(err.Instance, Credential).DisplayName, err.ErrorMessage)
                        If Not cardnumbervalidationlist.Contains(error_string) Then str.AppendLine(error_string)
                    Next
                    MessageBox.Show(str.ToString, CStr(LocalizationExtension.GetResource("Person", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    ' The old credential is reselected through the dispatcher, so the reset runs
                    ' after the current selection change has finished.
                    Dispatcher.BeginInvoke(Sub()
                                               CredentialPageSelector.SelectedItem = _selectedCredential
                                           End Sub)
                    Exit Property
                End If

            End If
            'update all the credential site view models 
            _selectedCredential = value
            ' Every credential-site view model receives the new credential, so the per-site
            ' settings show the selected credential.
            For Each credsiteVM In _credentialsiteVMs
                credsiteVM.Credential = value
            Next
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCredential"))
            If _deletingCredential Then
                ValidateCardNumber(Nothing) 'if a credential is deleted set the card number valid (so that add wont be disabled) 
            End If
        End Set
    End Property

    ''' <summary>
    ''' On removal, if nothing was selected or the selected credential was removed, the last
    ''' remaining credential is selected, or Nothing when none remain. On addition, the newest item
    ''' is selected when this page is adding or nothing is selected.
    ''' </summary>
    Private Sub CredentialCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            If SelectedCredential Is Nothing OrElse e.OldItems.Contains(SelectedCredential) Then
                '!deletingCredential is used in cases where the credential has been deleted on another machine but it is still in the grid
                '_addingcredential is used when a credential is duplicate or temp added 
                Dim isnew As Boolean = False
                ' IsNew is read before reselecting, because the setter replaces
                ' SelectedCredential.
                If SelectedCredential IsNot Nothing Then
                    isnew = SelectedCredential.IsNew
                End If
                ' _deletingCredential is still True here during a local delete, so the setter
                ' skips validating the credential being removed.
                SelectedCredential = If(_person.Credentials.Count > 0, _person.Credentials(_person.Credentials.Count - 1), Nothing)
                'see comments above regarding when the credential is deleted from another database 
                If NavigationService IsNot Nothing AndAlso Not _deletingCredential AndAlso Not isnew Then
                    Dim caption As String = CStr(LocalizationExtension.GetResource("Credential", Nothing))
                    Dim message As String = CStr(LocalizationExtension.GetResource("CredentialDeletedByAnotherUser", Nothing))
                    MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                _deletingCredential = False
            End If
        End If
        If e.NewItems IsNot Nothing Then
            If _addingCredential OrElse SelectedCredential Is Nothing Then
                ' The last item in NewItems is the one selected when several arrive at once.
                SelectedCredential = DirectCast(e.NewItems(e.NewItems.Count - 1), Credential)
                _addingCredential = False
            End If
        End If
    End Sub

    Private Sub PreviousCredentialPage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If CredentialPageSelector.SelectedIndex > 0 Then
            CredentialPageSelector.SelectedIndex -= 1
        End If
    End Sub

    Private Sub NextCredentialPage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If CredentialPageSelector.SelectedIndex < CredentialPageSelector.Items.Count Then
            CredentialPageSelector.SelectedIndex += 1
        End If
    End Sub

    ''' <summary>
    ''' Returns the created credential, or Nothing when the database is unreachable, the current
    ''' credential fails validation, no person or credential list is present, or creation throws.
    ''' </summary>
    Private Function AddNewCredential(type As CredentialType) As Credential
        'do a db connection check because credentials might be deleted from machine A but it on machine B would prevent saving 
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return Nothing
        End If
        Dim cardnumbervalidationlist As New List(Of String)
        Dim validationerrors As New List(Of ValvivioValidationError)
        ' Validation runs only when CredentialInfo shows a credential rather than the person.
        If CredentialInfo.DataContext IsNot Nothing Then 'if DataContext is still person and not credential then no modifications have been made 
            If TypeOf CredentialInfo.DataContext IsNot Person AndAlso (Not ValidateCardNumber(cardnumbervalidationlist) OrElse Not DirectCast(CredentialInfo.DataContext, Credential).Validate(validationerrors)) Then
                ValidationHelper.RevalidateBindings(CredentialInfo, validationerrors)
                Dim str As New StringBuilder
                For Each errorstring In cardnumbervalidationlist
                    str.AppendLine(errorstring)
                Next
                For Each err As ValvivioValidationError In validationerrors
                    Dim error_string As String = String.Format("{0}: {1}", err.Instance, err.ErrorMessage)
                    If Not cardnumbervalidationlist.Contains(error_string) Then str.AppendLine(error_string)
                Next
                MessageBox.Show(str.ToString, CStr(LocalizationExtension.GetResource("Person", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                Return Nothing
            End If
        End If

        Try
            If _person IsNot Nothing AndAlso _person.Credentials IsNot Nothing Then
                _addingCredential = True
                ' _addingCredential is True during Create, so CredentialCollectionChanged selects
                ' the new credential even when another one is selected.
                Dim credential = _person.Credentials.Create(type)
                _addingCredential = False
                Return credential
            End If
        Catch ex As System.Security.SecurityException
            Dim caption As String = CStr(LocalizationExtension.GetResource("Credential", Nothing))
            ' The localized "Credential" word is placed into the permission message's format.
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Finally resets the flag on every path, including caught and uncaught exceptions.
            _addingCredential = False
        End Try
        Return Nothing
    End Function

    Private Sub AddCredential_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The type comes from AddCredential's DataContext, which Loaded sets from the site default
        ' and OtherCredentialTypes_PreviewMouseDown sets from a clicked item.
        Dim type = DirectCast(AddCredential.DataContext, CredentialType)
        AddNewCredential(type)
    End Sub

    Private Sub OtherCredentialTypes_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Presses that do not land inside a ListBoxItem, such as on empty space, do nothing.
        Dim listItem = (DirectCast(e.OriginalSource, FrameworkElement)).ParentOfType(Of ListBoxItem)()
        If listItem Is Nothing Then Exit Sub
        AddCredential.DataContext = listItem.DataContext
        ' The popup holding the list is recorded as clickSenderPopup before ClosePopup is called.
        clickSenderPopup = DirectCast(sender, FrameworkElement).ParentOfType(Of Popup)()
        ClosePopup()
        ' Because this reacts to the mouse press rather than to selection, clicking the type that
        ' is already selected still adds a credential.
        AddCredential_Click(sender, e)
    End Sub

#End Region

End Class
