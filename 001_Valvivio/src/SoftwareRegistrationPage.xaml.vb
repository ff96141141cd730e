' Runs a WPF registration page where a user in the "Master" role edits the customer, dealer and
' license details held by SoftwareRegistration, registers the software, adds or removes additional
' licenses, and saves. Each changing action first checks the thread principal's role, then
' validates, and gathers every error into a single message box with one line per error. Save and
' ManuallyRegisterSoftware handle a concurrency exception by either reloading or refreshing and
' retrying themselves recursively. Loaded hooks NavigationService.Navigating so that leaving runs
' ConfirmExit, which can save or reject changes and blocks leaving until contacts validate, the
' trial has not expired and the database type is valid. SoftwareRegistered reports whether
' DatabaseTypeIsValid changed across a registration or refresh.
Option Explicit On
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Public Class SoftwareRegistrationPage

    ''' <summary>
    ''' Shared routed command whose Executed handler below removes the additional license found in
    ''' the DataContext of the element that raised it.
    ''' </summary>
    Public Shared DeleteLicenseCommand As New RoutedCommand

#Region "Event Handlers"
    Private Sub SoftwareRegistrationPage_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ClientVersion.Content = String.Format("{0}", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version)
    End Sub

    Private Sub SoftwareRegistrationPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The handler removes itself only when navigation is allowed, so a cancelled navigation
        ' keeps this guard attached for the next attempt.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        RegisterSoftware.Focus()
        EnterpriseCountText.Text = SoftwareRegistration.EnterpriseLicenseUseageInformation
        ReverseNetworkCountText.Text = SoftwareRegistration.ReverseNetworkLicenseUsageInformation
    End Sub

    ''' <summary>
    ''' The argument is True when DatabaseTypeIsValid flipped during the call that raises the event,
    ''' not whether it is currently valid.
    ''' </summary>
    Public Event SoftwareRegistered(ByVal fullSQLRegistered As Boolean)
    ''' <summary>
    ''' Returns True only when the role check and both validations pass, no license is unregistered
    ''' while holding an unlock code, and SoftwareRegistration.Save completes, or when a retry after
    ''' a concurrency conflict succeeds.
    ''' </summary>
    Public Function Save() As Boolean
        Dim caption As String = GetResource("SoftwareRegistration")
        ' Throws InvalidCastException if the current principal is not a ValvivioPrincipal.
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            MessageBox.Show(String.Format(GetResource("NoPermission"), caption), caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            Return False
        End If
        Dim success As Boolean = False
        Dim errors As New List(Of String)
        Dim vErrors As New List(Of Valvivio.ValvivioValidationError)
        Dim concurrencyMessage As String = GetResource("ConcurrencyExceptionMessage")

        ' The non-short-circuit Or runs both checks: IsValid fills errors from the controls under
        ' Root, and Validate fills vErrors from the model. Both lists feed the message below.
        If Not ValidationHelperOld.IsValid(CType(Me.Root, DependencyObject), errors) Or Not SoftwareRegistration.Validate(vErrors) Then
            ' Marks the customer, dealer and license sections with the model errors so the
            ' offending fields are flagged, not just listed.
            ValidationHelperOld.ShowValidationErrors(CType(Me.CustomerInfo, DependencyObject), vErrors)
            ValidationHelperOld.ShowValidationErrors(CType(Me.DealerInfo, DependencyObject), vErrors)
            ValidationHelperOld.ShowValidationErrors(CType(Me.LicenseInformation, DependencyObject), vErrors)

            ' Each model error replaces the control-level text for the same field. The loop
            ' removes every copy of "resource text of the first property name: message", because
            ' List.Remove drops one at a time, then adds "InstanceName: message". Each error needs
            ' at least one property name or the index throws.
            For Each vError As ValvivioValidationError In vErrors
                Dim cleanerError As String = String.Format("{0}: {1}", vError.InstanceName, vError.ErrorMessage)
                Dim ugglyError As String = String.Format("{0}: {1}", Utils.GetResource(vError.PropertyNames(0)), vError.ErrorMessage)
                If errors.Contains(ugglyError) Then
                    Do While errors.Contains(ugglyError)
                        errors.Remove(ugglyError)
                    Loop
                End If
                errors.Add(cleanerError)
            Next
            Dim msg As New System.Text.StringBuilder
            For Each error1 In errors
                msg.AppendLine(error1)
            Next
            MessageBox.Show(msg.ToString, caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        Else
            Try
                ' A license counts as dirty when it is not registered but already holds an unlock
                ' code. Saving is refused while any exists in Licenses or AdditionalLicenses. The
                ' second scan is skipped once the first finds one.
                Dim dirtyLicensePresent As Boolean = False
                For Each registeredLicense As License In SoftwareRegistration.Licenses
                    If Not registeredLicense.IsRegistered AndAlso Not String.IsNullOrEmpty(registeredLicense.UnlockCode) Then
                        dirtyLicensePresent = True
                        Exit For
                    End If
                Next
                If Not dirtyLicensePresent Then
                    For Each additionalLicense As License In SoftwareRegistration.AdditionalLicenses
                        If Not additionalLicense.IsRegistered AndAlso Not String.IsNullOrEmpty(additionalLicense.UnlockCode) Then
                            dirtyLicensePresent = True
                            Exit For
                        End If
                    Next
                End If
                If dirtyLicensePresent Then
                    MessageBox.Show(GetResource("RegistrationSaveWithUnlockCodesErrorMessage"), caption, MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    SoftwareRegistration.Save()
                    success = True

                End If
            Catch secEx As Security.SecurityException
                MessageBox.Show(secEx.Message, GetResource("SoftwareRegistration"), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                caption = GetResource("ConcurrencyExceptionTitle")
                concurrencyMessage = GetResource("ConcurrencyExceptionMessage")
                If MessageBox.Show(concurrencyMessage, caption, Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Exclamation) = Windows.MessageBoxResult.No Then
                    CType(SoftwareRegistration.CustomerContact, ApplicationContact).Refresh(False)
                    CType(SoftwareRegistration.DealerContact, ApplicationContact).Refresh(False)
                Else
                    SoftwareRegistration.Refresh(True)
                    success = Save()
                End If
            Catch ex As Exception
                ' The log entry holds the full exception text and stack trace, while the user sees
                ' only the SaveError resource text.
                Dim err As String = GetResource("SaveError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(err, caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            End Try
        End If
        Return success
    End Function
    ''' <summary>
    ''' keepchanges is an Object converted with CBool, so values such as the string "False" or the
    ''' number 0 also work. A value CBool cannot convert throws InvalidCastException. The usage
    ''' texts are read before the model refresh runs.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepchanges As Object = True)
        EnterpriseCountText.Text = SoftwareRegistration.EnterpriseLicenseUseageInformation
        ReverseNetworkCountText.Text = SoftwareRegistration.ReverseNetworkLicenseUsageInformation
        ' The value before the refresh is captured so that the comparison after it becomes True
        ' only on a change. For example, False before and True after gives True, while True both
        ' times gives False.
        Dim fullSQLRegistered As Boolean = SoftwareRegistration.DatabaseTypeIsValid
        SoftwareRegistration.Refresh(CBool(keepchanges))
        fullSQLRegistered = fullSQLRegistered <> SoftwareRegistration.DatabaseTypeIsValid
        ' The event fires only when basic registration and a valid database type both hold after
        ' the refresh.
        If SoftwareRegistration.BasicSoftwareIsRegistered And SoftwareRegistration.DatabaseTypeIsValid Then
            RaiseEvent SoftwareRegistered(fullSQLRegistered)
        End If
    End Sub

#Region "Software Registration"
    Private Sub RegisterSoftware_Click(sender As Object, e As RoutedEventArgs)
        ManuallyRegisterSoftware()
    End Sub
    ''' <summary>
    ''' Follows the same role check and error display as Save, but calls Register instead of Save.
    ''' After the role check, the caption switches to the concurrency title and is used for every
    ''' later box except the success and security messages.
    ''' </summary>
    Private Sub ManuallyRegisterSoftware()
        Dim caption As String = GetResource("SoftwareRegistration")
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            MessageBox.Show(String.Format(GetResource("NoPermission"), caption), caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            Exit Sub
        End If

        Dim errors As New List(Of String)
        Dim vErrors As New List(Of Valvivio.ValvivioValidationError)
        caption = GetResource("ConcurrencyExceptionTitle")

        If SoftwareRegistration.Validate(vErrors) Then
            Try
                Using New WaitCursor
                    Dim fullSQLRegistered As Boolean = SoftwareRegistration.DatabaseTypeIsValid
                    ' Register receives vErrors and may add to it. Anything it adds is shown after
                    ' the wait cursor is disposed, even when registration otherwise went through.
                    Dim registeredType = SoftwareRegistration.Register(vErrors)
                    fullSQLRegistered = fullSQLRegistered <> SoftwareRegistration.DatabaseTypeIsValid
                    ' Re-reads the bound source into the MachineKey text box so it shows the value
                    ' as it stands after Register.
                    MachineKey.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
                    ' Unlike Refresh, this raises the event on basic registration alone, without
                    ' also requiring a valid database type.
                    If SoftwareRegistration.BasicSoftwareIsRegistered Then RaiseEvent SoftwareRegistered(fullSQLRegistered)
                    EnterpriseCountText.Text = SoftwareRegistration.EnterpriseLicenseUseageInformation
                    ReverseNetworkCountText.Text = SoftwareRegistration.ReverseNetworkLicenseUsageInformation
                    ' The confirmation appears only for the SoftwareIsBasic and
                    ' SoftwareIsRegistered results; other results show nothing here.
                    If registeredType = SoftwareTypeRegistered.SoftwareIsBasic Or registeredType = SoftwareTypeRegistered.SoftwareIsRegistered Then
                        MessageBox.Show(GetResource("BasicLicenseRegistered"), GetResource("SoftwareRegistration"), MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End Using
                If vErrors.Count > 0 Then
                    ValidationHelperOld.ShowValidationErrors(CType(Me.CustomerInfo, DependencyObject), vErrors)
                    ValidationHelperOld.ShowValidationErrors(CType(Me.DealerInfo, DependencyObject), vErrors)
                    ValidationHelperOld.ShowValidationErrors(CType(Me.LicenseInformation, DependencyObject), vErrors)

                    For Each vError As ValvivioValidationError In vErrors
                        Dim cleanerError As String = String.Format("{0}: {1}", vError.InstanceName, vError.ErrorMessage)
                        ' Only distinct "InstanceName: message" lines are kept, so two errors with
                        ' the same instance and text show once.
                        If Not errors.Contains(cleanerError) Then
                            errors.Add(cleanerError)
                        End If
                    Next
                    Dim msg1 As New System.Text.StringBuilder
                    For Each error1 In errors
                        msg1.AppendLine(error1)
                    Next
                    MessageBox.Show(msg1.ToString, caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
                End If
            Catch secEx As Security.SecurityException
                MessageBox.Show(secEx.Message, GetResource("SoftwareRegistration"), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                Dim msg As String = GetResource("ConcurrencyExceptionMessage")
                If MessageBox.Show(msg, caption, Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Exclamation) = Windows.MessageBoxResult.No Then
                    SoftwareRegistration.Refresh(False)
                Else
                    SoftwareRegistration.Refresh(True)
                    ManuallyRegisterSoftware()
                End If
            Catch ex As Exception
                ' Unlike Save, this path shows the exception message and stack trace to the user
                ' and writes no log entry.
                Dim msg As String = GetResource("SaveError")
                msg &= Environment.NewLine & ex.Message & Environment.NewLine & ex.StackTrace
                MessageBox.Show(msg, caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            End Try
        Else
            ' Validation failed before registering. errors is still empty here, so the box lists
            ' only distinct model errors.
            ValidationHelperOld.ShowValidationErrors(CType(Me.CustomerInfo, DependencyObject), vErrors)
            ValidationHelperOld.ShowValidationErrors(CType(Me.DealerInfo, DependencyObject), vErrors)
            ValidationHelperOld.ShowValidationErrors(CType(Me.LicenseInformation, DependencyObject), vErrors)
            For Each vError As ValvivioValidationError In vErrors
                Dim cleanerError As String = String.Format("{0}: {1}", vError.InstanceName, vError.ErrorMessage)
                If Not errors.Contains(cleanerError) Then
                    errors.Add(cleanerError)
                End If
            Next

            Dim msg As New System.Text.StringBuilder
            For Each error1 In errors
                msg.AppendLine(error1)
            Next
            MessageBox.Show(msg.ToString, caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' sender must be a RadSplitButton whose DataContext is a LicenseType, or the DirectCasts
    ''' throw. OtherAdditionalLicenseTypes_PreviewMouseDown sets that DataContext before it calls
    ''' this handler.
    ''' </summary>
    Private Sub AddAdditionalLicense_Click(sender As Object, e As RoutedEventArgs)
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Dim caption As String = GetResource("SoftwareRegistration")
            MessageBox.Show(String.Format(GetResource("NoPermission"), caption), caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            Exit Sub
        End If
        Dim _sender As Telerik.Windows.Controls.RadSplitButton = DirectCast(sender, Telerik.Windows.Controls.RadSplitButton)
        Dim type As LicenseType = DirectCast(_sender.DataContext, LicenseType)
        Try
            CreateAdditionalLicense(type)
        Catch ex As ComponentModel.DataAnnotations.ValidationException
            Dim caption As String = GetResource("SoftwareRegistration")
            MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' sender is used late-bound, so a sender without a dropdowncontent member fails at run time
    ''' with MissingMemberException. Down adds one to SelectedIndex while SelectedIndex + 1 is not
    ''' above the item count. Up subtracts one, or sets 0 at the top: from index 0, Up stays at 0
    ''' and Down goes to 1. Both keys are marked handled.
    ''' </summary>
    Private Sub AddAdditionalLicense_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Windows.Input.Key.Down Then
            If (sender.dropdowncontent.SelectedIndex + 1) > sender.dropdowncontent.Items.Count Then
                sender.dropdowncontent.selectedindex = (sender.dropdowncontent.items.count + 1)
                e.Handled = True
            Else
                sender.dropdowncontent.SelectedIndex = sender.dropdowncontent.selectedIndex + 1
                e.Handled = True
            End If
        End If
        If e.Key = Windows.Input.Key.Up Then
            If (sender.dropdowncontent.selectedIndex - 1) > -1 Then
                sender.dropdowncontent.SelectedIndex = sender.dropdowncontent.SelectedIndex - 1
                e.Handled = True
            Else
                sender.dropdowncontent.selectedindex = 0
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' The order matters: the clicked list item's DataContext is copied to AddAdditionalLicense
    ''' first, the popup is closed, and only then does the click handler read that DataContext as
    ''' the chosen license type.
    ''' </summary>
    Private Sub OtherAdditionalLicenseTypes_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.AddAdditionalLicense.DataContext = CType(e.OriginalSource, FrameworkElement).ParentOfType(Of ListBoxItem).DataContext
        Dim popup As Windows.Controls.Primitives.Popup = DirectCast(sender, FrameworkElement).ParentOfType(Of Windows.Controls.Primitives.Popup)()
        ClosePopup(popup)
        Me.AddAdditionalLicense_Click(Me.AddAdditionalLicense, e)
    End Sub
    ''' <summary>
    ''' Only the nine listed types can be created. Any other type gets the CreateStandardLicense
    ''' error without calling Create.
    ''' </summary>
    Private Sub CreateAdditionalLicense(ByVal type As LicenseType)
        Select Case type
            Case LicenseType.ValvivioXML, LicenseType.IMLogixAPI, LicenseType.MDBReplication, LicenseType.ReverseNetwork, _
              LicenseType.PCSC, LicenseType.OSDP, LicenseType.Lockset, LicenseType.Elevator, LicenseType.VLoop
                Try
                    SoftwareRegistration.AdditionalLicenses.Create(type)
                Catch secEx As Security.SecurityException
                    Dim caption As String = GetResource("SoftwareRegistration")
                    MessageBox.Show(String.Format(GetResource("NoPermission"), caption), GetResource("SoftwareRegistration"), MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ComponentModel.DataAnnotations.ValidationException
                    Dim caption As String = GetResource("SoftwareRegistration")
                    MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    Dim errMsg As String = String.Format(GetResource("CreateStandardLicense"))
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Create Standard License Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(errMsg, GetResource("SoftwareRegistration"), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Case Else
                MessageBox.Show(GetResource("CreateStandardLicense"), GetResource("SoftwareRegistration"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Select
    End Sub

    ''' <summary>
    ''' The license comes from the DataContext of e.OriginalSource, read late-bound. If that
    ''' DataContext is not a License, nothing happens.
    ''' </summary>
    Private Sub DeleteLicense_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim caption As String = GetResource("SoftwareRegistration")
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            MessageBox.Show(String.Format(GetResource("NoPermission"), caption), caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            Exit Sub
        End If
        Dim selectedLicense As License = TryCast(e.OriginalSource.DataContext, License)
        If selectedLicense IsNot Nothing Then
            Try
                SoftwareRegistration.AdditionalLicenses.Remove(selectedLicense)
            Catch secEx As Security.SecurityException
                caption = GetResource("SoftwareRegistration")
                MessageBox.Show(String.Format(GetResource("NoPermission"), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim errMsg As String = String.Format(GetResource("CreateStandardLicense"))
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Create Standard License Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(errMsg, GetResource("SoftwareRegistration"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub
    Private Sub DeleteLicense_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Always enabled; the role check runs when the command executes instead.
        e.CanExecute = True
    End Sub
    Private Delegate Sub ClosePopupDelegate(ByVal clickSenderPopup As Windows.Controls.Primitives.Popup)

    ''' <summary>
    ''' On the popup's own thread this closes it directly. From another thread it routes the call
    ''' through the popup's Dispatcher at Normal priority.
    ''' </summary>
    Private Sub ClosePopup(clickSenderPopup As Windows.Controls.Primitives.Popup)
        If clickSenderPopup.Dispatcher.CheckAccess Then
            clickSenderPopup.IsOpen = False
        Else
            clickSenderPopup.Dispatcher.Invoke(New ClosePopupDelegate(AddressOf ClosePopup), Windows.Threading.DispatcherPriority.Normal)
        End If
    End Sub

#End Region
#End Region

#Region "Navigation"
    ''' <summary>
    ''' When the database cannot be reached, AndAlso skips ConfirmExit and the navigation is
    ''' cancelled without a prompt.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Prompts only when the page's controls are invalid or the model was modified. Yes returns the
    ''' result of Save, No rejects changes and keeps True, and Cancel or closing the box returns
    ''' False. Three checks then run in order, each only if the previous passed: valid contacts, a
    ''' trial that has not expired, and a valid database type. Each failure shows a message and
    ''' returns False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        Dim Result As Boolean = True
        Dim errors As New List(Of String)
        Dim vErrors As New List(Of Valvivio.ValvivioValidationError)

        If Not ValidationHelperOld.IsValid(CType(Me.Root, DependencyObject), errors) Or SoftwareRegistration.WasModified Then
            Dim caption As String = GetResource("ConfirmExit")
            Dim msg As String = GetResource("SaveChangesQuestion")
            Select Case MessageBox.Show(msg, caption, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                Case Windows.MessageBoxResult.Yes
                    Using New WaitCursor
                        Result = Save()
                    End Using
                Case Windows.MessageBoxResult.No
                    Using New WaitCursor
                        SoftwareRegistration.RejectChanges()
                    End Using
                Case Else
                    Result = False
            End Select
        End If
        If Result Then
            ' The non-short-circuit Or validates both contacts so that errors from each land in
            ' vErrors before the sections are marked.
            If Not DirectCast(SoftwareRegistration.CustomerContact, ApplicationContact).Validate(vErrors) Or Not DirectCast(SoftwareRegistration.DealerContact, ApplicationContact).Validate(vErrors) Then
                ValidationHelperOld.ShowValidationErrors(CType(Me.CustomerInfo, DependencyObject), vErrors)
                ValidationHelperOld.ShowValidationErrors(CType(Me.DealerInfo, DependencyObject), vErrors)
                Dim caption As String = GetResource("ConfirmExit")
                MessageBox.Show(GetResource("MustSaveContactInfo"), caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Result = False
            End If
        End If
        If Result AndAlso SoftwareRegistration.TrialPeriodExpired Then
            Dim caption As String = GetResource("ConfirmExit")
            MessageBox.Show(GetResource("TrialPeriodExpired"), caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Result = False
        End If
        If Result AndAlso Not SoftwareRegistration.DatabaseTypeIsValid Then
            Dim caption As String = GetResource("ConfirmExit")
            MessageBox.Show(GetResource("MustRegisterFullSQL"), caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Result = False
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Marks customer and dealer contact errors on their sections, and returns False whether or not
    ''' any were found.
    ''' </summary>
    Private Function DisplayErrors() As Boolean
        Dim vErrors As New List(Of Valvivio.ValvivioValidationError)

        If Not DirectCast(SoftwareRegistration.CustomerContact, ApplicationContact).Validate(vErrors) Or Not DirectCast(SoftwareRegistration.DealerContact, ApplicationContact).Validate(vErrors) Then
            ValidationHelperOld.ShowValidationErrors(CType(Me.CustomerInfo, DependencyObject), vErrors)
            ValidationHelperOld.ShowValidationErrors(CType(Me.DealerInfo, DependencyObject), vErrors)
        End If
        Return False
    End Function
#End Region

End Class
