' This page edits a single site held in a SiteViewModel: its details, photo, extended memory flag,
' master credential and assigned users. Initialize sets the view model as DataContext, and each
' DataContext change rebuilds the user grid through initializeSelectedUsers. Loaded adapts the
' layout to ApplicationSettings and subscribes to navigation and to the principal's site
' collection. Save validates and persists the site, and ConfirmExit, called before navigating
' away, may save or discard pending changes. Editing is allowed when the thread principal has the
' Edit-SiteInformation role, or has the Master role and the site is new.
Imports System.Text
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.ComponentModel.DataAnnotations
Imports System.Security
Imports System.Threading

Imports Telerik.Windows.Controls

Imports Valvivio.DAL
Imports Valvivio.ViewModels
Imports Valvivio.HelperClasses
Imports Valvivio.ResourceTools.LocalizationExtension

Imports Microsoft.Expression.Encoder.Devices
Imports System.Reflection
Imports System.Windows.Data
Imports Valvivio.Enums

Public Class SiteInformation : Inherits Page : Implements IAuroraSetupControl

#Region "Initialization"

    ''' <summary>
    ''' Owned by this page and exposed through PageManager. It receives list selection changes for
    ''' existing sites and is told to forget the previous index when a new site is shown.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager() With {.Owner = Me}

    Public Sub New()
        InitializeComponent()
        ' The constructor adds one subscription, and Loaded removes one and adds one, so a single
        ' subscription is active while the page is shown. Unloaded removes it.
        AddHandler DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf SitesCollectionChanged
    End Sub

    Private Sub SiteInformation_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Runs whenever the view model is replaced, including when SitesCollectionChanged sets
        ' DataContext to Nothing, so the user grids never keep the previous site's selection.
        Call initializeSelectedUsers()
    End Sub

    Private Sub SiteInformation_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Call SiteName.Focus()
        ' Re-reads permission-driven bindings on every load because roles may have changed while
        ' the page was away.
        Call UpdatePermissionBindings()

        ' Notes feature should be made invisible if its feature was not enabled
        SiteNotesLabel.Visibility = Windows.Visibility.Collapsed
        ' Notes stay collapsed unless the settings branch below turns them on.
        SiteNotes.Visibility = Windows.Visibility.Collapsed

        'Extended memory has a restricted access right that by default shouldn't be allowed forcomapnyonly system users
        Dim currSiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        ' A site already flagged for extended memory gets a disabled checkbox, so the flag can be
        ' switched on here but never switched off. New and unflagged sites keep it enabled. The
        ' same rule is applied on list selection and after each successful save.
        If currSiteViewModel.Site IsNot Nothing AndAlso currSiteViewModel.Site.ExtendedMemory Then
            Me.ExtendedMemoryCheckbox.IsEnabled = False
        Else
            Me.ExtendedMemoryCheckbox.IsEnabled = True
        End If

        ' Without AppSettings, none of the setting-driven layout below runs: site selection keeps
        ' its XAML default, notes stay collapsed and the description height is left unchanged.
        If ApplicationSettings.AppSettings IsNot Nothing Then
            Dim currentPrinciple As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            ' All three conditions are needed to hide site selection. A non-Valvivio principal
            ' always sees it.
            If ApplicationSettings.AppSettings.MIVORAFeaturesEnabled AndAlso
                ApplicationSettings.AppSettings.ForcedWorkingSites AndAlso
                currentPrinciple IsNot Nothing AndAlso currentPrinciple.Sites.IsWorkingWithAllSites Then
                ' Hide the site selection section when the mivora option for forced working sites
                ' is enabled, and the user is working with all sites.
                SiteSelectionSection.Visibility = Windows.Visibility.Collapsed
            Else
                SiteSelectionSection.Visibility = Windows.Visibility.Visible
            End If

            ' The label text is the configured identifier name, and the label and its value box
            ' are shown or hidden together.
            CustomSiteIDLabel.Content = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
            CustomSiteIDLabel.Visibility = If(ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled,
                                                   Windows.Visibility.Visible,
                                                   Windows.Visibility.Collapsed)
            CustomSiteIdentifierValue.Visibility = If(ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled,
                                                       Windows.Visibility.Visible,
                                                       Windows.Visibility.Collapsed)
            If ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
                ' This call comes after SiteName.Focus, so when the custom identifier is enabled
                ' it takes focus instead of the name box.
                CustomSiteIdentifierValue.Focus()
            End If

            If ApplicationSettings.AppSettings.MIVORAFeaturesEnabled AndAlso
                ApplicationSettings.AppSettings.SiteNotesEnabled Then
                ' The default height for the description should be 80 when the notes feature is enabled.
                SiteNotesLabel.Visibility = Windows.Visibility.Visible
                SiteNotes.Visibility = Windows.Visibility.Visible
                ' A shorter description box leaves room for the notes field: 80 with notes shown,
                ' 200 without.
                DescriptionTextBox.Height = 80
            Else
                DescriptionTextBox.Height = 200
            End If
        End If

        ' Added on each load. The handler removes itself once leaving the page has been confirmed.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        ' Reattached on every load; removing first keeps a single subscription.
        RemoveHandler DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf SitesCollectionChanged
        AddHandler DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf SitesCollectionChanged
    End Sub

    Private Sub SiteInformation_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf SitesCollectionChanged
    End Sub

    Private Sub UpdatePermissionBindings()
        ' UpdateTarget forces each binding to re-read its source even when no change notification
        ' was raised. This runs on load and at the end of every Save that passes the early checks.
        RightSide.GetBindingExpression(Grid.IsEnabledProperty).UpdateTarget()
        PhotoControls.GetBindingExpression(Grid.VisibilityProperty).UpdateTarget()
        SiteInfoSection.GetBindingExpression(Grid.VisibilityProperty).UpdateTarget()
        SiteInfoDockPanel.GetBindingExpression(DockPanel.VisibilityProperty).UpdateTarget()
        NoPermissionMessage.GetBindingExpression(TextBlock.VisibilityProperty).UpdateTarget()

    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SitesListing.SelectionChanged
        ' An empty selection is ignored completely, and the user grid is not rebuilt.
        If CType(sender, ComboBox).SelectedItem Is Nothing Then Exit Sub
        ' A new site in the list skips the page manager and the checkbox rule, but the user grid
        ' below is still rebuilt.
        If Not CType(CType(sender, ComboBox).SelectedItem, Site).IsNew Then
            Call _pageManager.SitesListing_SelectionChanged(sender, e)
            'Extended memory has a restricted access right that by default shouldn't be allowed forcomapnyonly system users
            Dim currSiteViewModel = TryCast(Me.DataContext, SiteViewModel)
            If currSiteViewModel.Site.ExtendedMemory Then
                Me.ExtendedMemoryCheckbox.IsEnabled = False
            Else
                Me.ExtendedMemoryCheckbox.IsEnabled = True
            End If
        End If
        Call initializeSelectedUsers()
    End Sub

    Private Sub AddPhotoButton_Click(sender As Object, e As RoutedEventArgs) Handles AddPhotoButton.Click
        ' The connection check comes before any permission check, so an offline user always sees
        ' the connection message.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"),
                            GetResource("DatabaseConnectionLost"),
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Exit Sub
        End If

        Dim currSiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        ' Both a missing view model and a view model without a site lead to the no-permission
        ' message at the end.
        Dim currSite = If(currSiteViewModel IsNot Nothing, currSiteViewModel.Site, Nothing)
        If currSite IsNot Nothing Then
            If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal Then
                ' Editing needs the Edit-SiteInformation role, or the Master role when the site is
                ' new.
                If Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") OrElse
                            (Thread.CurrentPrincipal.IsInRole("Master") AndAlso currSite.IsNew) Then
                    Dim win As ValvivioDialogWindow
                    Dim imageEditor As ImageEditorUI
                    ' The editor stores the photo on the site it is given, not on the page's
                    ' view model. It opens in add mode, not edit mode.
                    imageEditor = New ImageEditorUI With {.DataContext = currSite,
                                                          .IsEditing = False}

                    win = New ValvivioDialogWindow
                    win.Content = imageEditor
                    win.ResizeMode = ResizeMode.NoResize
                    win.Title = GetResource("ImageEditor")
                    win.WindowStartupLocation = WindowStartupLocation.CenterScreen

                    ' ShowDialog blocks until the editor closes. Exit Sub then skips the
                    ' no-permission message that every other path reaches.
                    win.ShowDialog()
                    Exit Sub
                End If
            End If
        End If
        ' Reached with no site, a non-Valvivio principal, or missing rights.
        MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Sub DeletePhotoButton_Click(sender As Object, e As RoutedEventArgs) Handles DeletePhotoButton.Click
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"),
                            GetResource("DatabaseConnectionLost"),
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Exit Sub
        End If

        Dim currSiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        Dim currSite = If(currSiteViewModel IsNot Nothing, currSiteViewModel.Site, Nothing)
        ' This is the same permission rule as adding a photo, written as explicit branches. Each
        ' failed test shows the same message and stops.
        If currSite IsNot Nothing Then
            If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal Then
                If Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") OrElse
                            (Thread.CurrentPrincipal.IsInRole("Master") AndAlso currSite.IsNew) Then
                    'everything ok, do nothing
                Else
                    MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            Else
                MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        Else
            MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            ' A site without a photo returns silently, with no prompt.
            If CType(Me.DataContext, SiteViewModel).Site.Photo Is Nothing Then Exit Sub
            Dim result = MessageBox.Show(GetResource("ConfirmSiteImageDeletion"), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Warning)

            If result = MessageBoxResult.Yes Then
                ' The photo is cleared on the site object only after the user answers Yes.
                CType(Me.DataContext, SiteViewModel).Site.Photo = Nothing
            End If
        Catch se As SecurityException
            MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch dbEx As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"),
                             GetResource("DatabaseConnectionLost"),
                             MessageBoxButton.OK,
                             MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = GetResource("DeleteError")

            ' The log entry is "Delete Error", a newline, the full exception text, a newline, then
            ' the stack trace.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when SiteInfo.Save completes, or when the retry after a concurrency
    ''' conflict returns True. Validation failures and caught exceptions leave it False.
    ''' </summary>
    Public Function Save() As Boolean
        ' A missing DataContext returns False silently, before the connection check and its
        ' message.
        If Me.DataContext Is Nothing Then Return False
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail"),
                            GetResource("DatabaseConnectionLost"),
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Return False
        End If

        Dim viewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel Is Nothing Then Return False

        Dim SiteInfo As Site = viewModel.Site
        If SiteInfo Is Nothing Then Return False

        ' The role test is made on Thread.CurrentPrincipal without the ValvivioPrincipal type test
        ' used by the photo handlers.
        If Not Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso
           Not (Thread.CurrentPrincipal.IsInRole("Master") AndAlso SiteInfo.IsNew) Then
            MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim success As Boolean = False
        Dim dbErrors As New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)
        ' Or rather than OrElse makes both validators run, so dbErrors and validationErrors are
        ' both filled even when the first check already fails.
        If Not ValidationHelper.IsValid(Me, dbErrors) Or Not SiteInfo.Validate(validationErrors) Then
            ' Marks the failing bound controls before the combined message is built.
            ValidationHelper.RevalidateBindings(Me, validationErrors)
            For Each err As ValvivioValidationError In validationErrors
                Dim errorValue As String

                ' Reflection confirms the instance has a Name property before Name is read.
                ' Instances without it are labelled by their type name.
                If err.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso
                        Not String.IsNullOrWhiteSpace(err.Instance.Name) Then

                    ' The comparison ignores case. For example, an instance named
                    ' "customuniqueidentifier" with the message "Required" is shown as the
                    ' configured identifier name followed by ": Required".
                    If String.Compare(err.Instance.Name, "CustomUniqueIdentifier", True) <> 0 Then
                        errorValue = String.Format("{0}: {1}", err.Instance.Name, err.ErrorMessage)
                    Else
                        errorValue = String.Format("{0}: {1}", ApplicationSettings.AppSettings.CustomSiteIdentifier.Name, err.ErrorMessage)
                    End If
                Else
                    errorValue = String.Format("{0}: {1}", err.Instance.GetType.Name, err.ErrorMessage)
                End If

                ' Binding and model validation can report the same text. If "Name: Required" is
                ' already in dbErrors, it is not added a second time.
                If Not dbErrors.Contains(errorValue) Then
                    dbErrors.Add(errorValue)
                End If
            Next

            Dim fullMessage As New StringBuilder
            For Each err As String In dbErrors
                fullMessage.AppendLine(err)
            Next

            MessageBox.Show(fullMessage.ToString, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ' IsNew is read before SiteInfo.Save, so the working-site branch reflects the
                ' state the site had when saving began.
                Dim isNewSite As Boolean = SiteInfo.IsNew
                SiteInfo.Save()
                success = True

                Dim mainWindow As MainWindow = CType(Application.Current.MainWindow, MainWindow)
                If (isNewSite) Then
                    ' A newly saved site becomes the working site, and the main window then
                    ' refreshes its working-site list.
                    mainWindow.SetNewSiteAsWorkingSite(SiteInfo)
                    mainWindow.UpdateWorkingSites()
                End If

                'Extended memory has a restricted access right that by default shouldn't be allowed forcomapnyonly system users
                If SiteInfo.ExtendedMemory Then
                    Me.ExtendedMemoryCheckbox.IsEnabled = False
                Else
                    Me.ExtendedMemoryCheckbox.IsEnabled = True
                End If
                ' Rebuilds the user grid so it reflects the saved site's assignments.
                Call initializeSelectedUsers()

            Catch se As SecurityException
                MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch vex As ValvivioValidationException
                ValidationHelper.RevalidateBindings(Me, vex.InvalidPropertyErrors)
                MessageBox.Show(vex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch cex As ValvivioConcurrencyException
                Dim concurrencyResult = MessageBox.Show(GetResource("ConcurrencyExceptionMessage"),
                                                        GetResource("ConcurrencyExceptionTitle"),
                                                        MessageBoxButton.YesNo, MessageBoxImage.Warning)

                ' No keeps the database version: the site is refreshed with False, its cached
                ' users are cleared and the grid is rebuilt. Yes refreshes with True and calls
                ' Save again. The retry's result becomes this call's result, and a new conflict
                ' asks the question again.
                If concurrencyResult = MessageBoxResult.No Then
                    'We are accepting database version and forfeting any changes we have made, so refresh the object.
                    SiteInfo.Refresh(False)
                    viewModel = TryCast(Me.DataContext, SiteViewModel)
                    If viewModel IsNot Nothing Then
                        viewModel.SiteUsers.Clear()
                    End If
                    Call initializeSelectedUsers()
                Else
                    'We are accepting our changes and forfeting others changes, so refresh the object and save again.
                    SiteInfo.Refresh(True)
                    viewModel = TryCast(Me.DataContext, SiteViewModel)
                    If viewModel IsNot Nothing Then
                        viewModel.SiteUsers.Clear()
                    End If
                    Call initializeSelectedUsers()
                    success = Save()
                End If

            Catch dbEx As ValvivioDatabaseConnectionLostException
                MessageBox.Show(GetResource("DatabaseConnectionSaveFail"),
                                GetResource("DatabaseConnectionLost"),
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End Try
        End If

        ' Runs after both the validation failure path and the save path. The early returns above
        ' skip it.
        Call UpdatePermissionBindings()
        Return success
    End Function

    ''' <summary>
    ''' EnrolledSites is refreshed first so the Contains test below uses current membership. A site
    ''' is reloaded only if the user is still enrolled in it.
    ''' </summary>
    Public Sub Refresh()
        Dim currentPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        'Our user context may have changed
        If currentPrincipal IsNot Nothing Then currentPrincipal.EnrolledSites.Refresh(True)
        Dim viewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.Site IsNot Nothing AndAlso currentPrincipal.EnrolledSites.Contains(viewModel.Site) Then
            viewModel.Site.Refresh(True)
        End If
        Call initializeSelectedUsers()
    End Sub

    ''' <summary>
    ''' True lets navigation proceed. No DataContext, no site, or an unmodified site whose window
    ''' content validates all return True without a prompt.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim resultsOK As Boolean = True
        If Me.DataContext Is Nothing Then Return resultsOK
        Dim currentSite As Site = TryCast(Me.DataContext, SiteViewModel).Site
        If currentSite IsNot Nothing Then
            Dim validationErrors As New List(Of String)

            ' Validation runs on WindowContent rather than on the page itself, and invalid input
            ' alone is enough to prompt.
            If currentSite.WasModified OrElse Not ValidationHelper.IsValid(WindowContent, validationErrors) Then
                Dim result = MessageBox.Show(
                    String.Format(GetResource("SaveChangesToQuestion"), currentSite.Name),
                    GetResource("ConfirmExit"),
                    MessageBoxButton.YesNoCancel,
                    MessageBoxImage.Warning)

                Select Case result
                    Case MessageBoxResult.Yes
                        ' The WaitCursor object lives only for the Using block and is disposed
                        ' even if Save throws.
                        Using New WaitCursor
                            resultsOK = Save()
                        End Using
                    Case MessageBoxResult.No
                        Using New WaitCursor
                            Dim currPrinciple = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
                            ' After rejecting changes, a site missing from the principal's Sites
                            ' list is dropped from the view model. Cached users are cleared in
                            ' either case.
                            currentSite.RejectChanges()
                            If Not currPrinciple.Sites.Contains(currentSite) Then
                                TryCast(Me.DataContext, SiteViewModel).SetSite(Nothing)
                            End If
                            Dim currentSiteViewModel = TryCast(Me.DataContext, SiteViewModel)
                            If currentSiteViewModel IsNot Nothing Then
                                currentSiteViewModel.SiteUsers.Clear()
                            End If
                        End Using
                    ' Cancel or closing the prompt returns False, so the caller stays on the page.
                    Case Else
                        resultsOK = False
                End Select
            End If
        End If
        Return resultsOK
    End Function

#End Region

    ''' <summary>
    ''' Only Remove actions are examined, and only when the removed items include the site being
    ''' edited.
    ''' </summary>
    Private Sub SitesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso
                e.Action = Specialized.NotifyCollectionChangedAction.Remove AndAlso
                e.OldItems.Contains(CType(Me.DataContext, SiteViewModel).Site) Then

            If Me.NavigationService IsNot Nothing Then
                MessageBox.Show(GetResource("SiteDeletedMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                ' The message and GoBack need a navigation host, but DataContext is cleared below
                ' in every case. That clearing triggers DataContextChanged and a user grid
                ' rebuild.
                Me.NavigationService.GoBack()
            End If

            Me.DataContext = Nothing

        End If
    End Sub

#Region "IAuroraSetupControl"

    ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' An existing site is selected in the list, which raises SitesListing_SelectionChanged. A new
    ''' site clears the list selection and the page manager's previous index so neither points at
    ''' another site.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        Me.DataContext = New SiteViewModel(site)
        If Not site.IsNew Then
            SitesListing.SelectedItem = site
        Else
            'we need to manually clear these, since we've assigned the datacontext to the new viewmodel.
            Me.SitesListing.SelectedIndex = -1
            _pageManager.ClearPreviousSiteIndex()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Navigation proceeds only when the database is reachable and ConfirmExit agrees. When the
    ''' database is unreachable, navigation is cancelled without any prompt. The handler detaches
    ''' once leaving is allowed, and Loaded adds it back on the next visit.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Click fires after the toggle, so IsChecked already holds the new value. Checking needs a Yes
    ''' to stick, while unchecking needs no confirmation.
    ''' </summary>
    Private Sub ExtendedMemoryCheckbox_Click(sender As Object, e As RoutedEventArgs)
        If CType(sender, CheckBox).IsChecked Then
            Dim question As String = GetResource("ExtendedMemoryQuestion")
            Dim title As String = GetResource("ExtendedMemoryTitle")
            If MessageBox.Show(question, title, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
                CType(sender, CheckBox).IsChecked = True
            Else
                CType(sender, CheckBox).IsChecked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Outside SymelorIntegratedMode, EntrExcel is hidden and every other credential type is
    ''' accepted. In that mode e.Accepted is left untouched, and WPF's default of True applies.
    ''' </summary>
    Private Sub CredentialTypeViewSource_Filter(sender As Object, e As FilterEventArgs)
        Dim cardType As CredentialType = CType(TryCast(e.Item, [Enum]), CredentialType)

        If Not ApplicationSettings.AppSettings.SymelorIntegratedMode Then
            Select Case cardType
                Case CredentialType.EntrExcel
                    e.Accepted = False
                    Exit Select

                Case Else
                    e.Accepted = True
            End Select
        End If
    End Sub

    Private Sub SetEPlexMasterCredential_Click(sender As Object, e As RoutedEventArgs)
        Dim currViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currViewModel IsNot Nothing AndAlso currViewModel.Site IsNot Nothing Then
            Dim validationErrors As List(Of ValidationException)
            Dim formattedCardNumber As String = String.Empty
            ' With batch "12" and card "3456" the number sent is "12-3456". A blank batch sends
            ' just "3456".
            If Not String.IsNullOrWhiteSpace(BatchNumberTxt.Text) Then
                formattedCardNumber = String.Format("{0}-{1}", BatchNumberTxt.Text, CardNumberTxt.Text)
            Else
                formattedCardNumber = CardNumberTxt.Text
            End If

            validationErrors = currViewModel.Site.SetEPlexMasterCredentialNumber(formattedCardNumber, SelectedCredential.SelectedItem)
            ' Only the first validation error is shown. It is attached as a ValidationError to
            ' TestGrid's BindingGroup expression, and success instead unchecks
            ' MasterCredentialBtn.
            If validationErrors.Count > 0 Then
                'create a new exception validation rule
                Dim exceptionRule As New ExceptionValidationRule()
                ' ExceptionValidationRule only supplies the rule object that the ValidationError
                ' constructor requires.
                Dim ex As System.Windows.Controls.ValidationError = New System.Windows.Controls.ValidationError(exceptionRule, TestGrid.GetBindingExpression(BindingGroupProperty))
                ex.ErrorContent = validationErrors(0).Message
                Validation.MarkInvalid(TestGrid.GetBindingExpression(BindingGroupProperty), ex)
            Else
                MasterCredentialBtn.IsChecked = False
            End If
        End If
    End Sub

    Private Sub RemoveEPlexMasterCredential_Click(sender As Object, e As RoutedEventArgs)
        Dim currViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currViewModel IsNot Nothing AndAlso currViewModel.Site IsNot Nothing Then
            currViewModel.Site.RemoveEPlexMasterCredentialNumber()
        End If
    End Sub

    ''' <summary>
    ''' Clears both input fields and removes the invalid mark that SetEPlexMasterCredential_Click
    ''' places on TestGrid.
    ''' </summary>
    Private Sub ClearEPlexMasterCredentialPopUp()
        BatchNumberTxt.Text = String.Empty
        CardNumberTxt.Text = String.Empty
        Validation.ClearInvalid(TestGrid.GetBindingExpression(BindingGroupProperty))
    End Sub

    ''' <summary>
    ''' Maps grid selection changes onto view model assignments: added rows call AddUser and removed
    ''' rows call RemoveUser. It does nothing when no site is loaded.
    ''' </summary>
    Private Sub UserGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs)
        Dim currSiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currSiteViewModel IsNot Nothing AndAlso currSiteViewModel.Site IsNot Nothing Then
            For Each user As ValvivioPrincipal In e.AddedItems
                currSiteViewModel.AddUser(user)
            Next

            For Each user As ValvivioPrincipal In e.RemovedItems
                currSiteViewModel.RemoveUser(user)
            Next
        End If
    End Sub

    Private Sub UserGridView_Loaded(sender As Object, e As RoutedEventArgs)
        Dim currSiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currSiteViewModel IsNot Nothing AndAlso currSiteViewModel.Site IsNot Nothing AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.Contains(currSiteViewModel.Site) Then
            ' Assigned users are reloaded from their source only when the principal is enrolled in
            ' the site. The grid is rebuilt either way.
            currSiteViewModel.Site.AssignedUsers.Refresh(False)

        End If
        Call initializeSelectedUsers()
    End Sub

    ''' <summary>
    ''' Chooses between the editable and the read-only user grid from the principal's roles, then
    ''' fills the chosen grid from the view model's users.
    ''' </summary>
    Private Sub initializeSelectedUsers()
        If UserGridView.Visibility = Windows.Visibility.Visible Then
            ' Detaching the handler while the selection is rebuilt keeps the Clear and Add calls
            ' below from reaching AddUser and RemoveUser. It is added back only in the editable
            ' branch.
            RemoveHandler UserGridView.SelectionChanged, AddressOf UserGridView_SelectionChanged
        End If
        Dim HasNoSelectedUsersAssigned As Boolean
        Dim siteModel = TryCast(Me.DataContext, SiteViewModel)
        ' A Master user creating a new site always gets the editable grid, whatever other roles
        ' they hold.
        If siteModel IsNot Nothing AndAlso
             siteModel.Site IsNot Nothing AndAlso
             siteModel.Site.IsNew AndAlso
             Thread.CurrentPrincipal.IsInRole("Master") Then
            HasNoSelectedUsersAssigned = True
        End If
        ' Otherwise, the editable grid needs Edit-SiteInformation, either Master or Administrator,
        ' and Edit-Users.
        If HasNoSelectedUsersAssigned OrElse (Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso (Thread.CurrentPrincipal.IsInRole("Master") Or Thread.CurrentPrincipal.IsInRole("Administrator")) AndAlso Thread.CurrentPrincipal.IsInRole("Edit-Users")) Then
            UserGridView.Visibility = Windows.Visibility.Visible
            ViewOnlyUserGridView.Visibility = Windows.Visibility.Collapsed
            UserGridView.SelectedItems.Clear()
            Dim bindExpr As BindingExpression = UserGridView.GetBindingExpression(DataControl.ItemsSourceProperty)
            If bindExpr IsNot Nothing Then bindExpr.UpdateSource()
            If siteModel IsNot Nothing AndAlso siteModel.Site IsNot Nothing Then
                ' Reloads the view model's user list and then selects each of those users. The
                ' selection therefore mirrors the current assignments when the handler is
                ' reattached.
                siteModel.RefreshSiteUsers()
                For Each user As ValvivioPrincipal In siteModel.SiteUsers
                    UserGridView.SelectedItems.Add(user)
                Next
            End If
            AddHandler UserGridView.SelectionChanged, AddressOf UserGridView_SelectionChanged
        Else
            UserGridView.Visibility = Windows.Visibility.Collapsed
            ViewOnlyUserGridView.Visibility = Windows.Visibility.Visible
            ' The read-only grid still gets a fresh user list, but it has no selection to
            ' maintain.
            If siteModel IsNot Nothing Then
                siteModel.RefreshSiteUsers()
            End If
        End If

    End Sub


End Class
