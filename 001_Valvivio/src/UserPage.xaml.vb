' A WPF page for editing one user account, held as a ValvivioPrincipal in DataContext. It covers
' the account's names, identity type, password, photo, site enrollment and a tree of permission
' checkboxes built from the "myPermissions" XmlDataProvider resource. OnDataContextChanged keeps
' _principal in step with DataContext, and Loaded applies the identity-type and user-type rules
' once the tree exists. Checkbox commands and the bulk buttons add or remove role names on
' _principal, then walk the tree so each checkbox re-reads its bound value. Save checks the
' passwords and the principal before storing, and ConfirmExit guards navigation by saving,
' rejecting or cancelling. The site view-model list is Shared, built from the signed-in
' Thread.CurrentPrincipal, and handed the edited principal by whichever page last changed
' DataContext.
Imports System
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Xml
Imports Valvivio.ResourceTools
Imports System.Windows
Imports System.Windows.Media
Imports System.Linq

''' <summary>
''' Most members cast Thread.CurrentPrincipal to ValvivioPrincipal without checking. The page can
''' therefore only be used after sign-in has installed such a principal on the UI thread.
''' </summary>
Public Class UserPage
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Shared, so handlers attach to the type rather than to one page. Save raises it only after
    ''' storing the signed-in operator's own account and installing that instance as
    ''' Thread.CurrentPrincipal, so listeners can re-read roles from the new principal.
    ''' </summary>
    Public Shared Event UserPermissionsChanged()
    ''' <summary>
    ''' These routed commands are Shared fields, so markup can reference one instance across every
    ''' page. The Executed and CanExecute handlers below always allow execution and take their data
    ''' from the event's Source and OriginalSource.
    ''' </summary>
    Public Shared PermissionChangeCommand As New RoutedCommand
    Public Shared GroupPermissionChangeCommand As New RoutedCommand
    Public Shared SiteChangeCommand As New RoutedCommand
    Private _startingPwValue As String = Nothing
    Private _pwChanged As Boolean = False
    Private _pwSet As Boolean = False
    ''' <summary>
    ''' The account being edited. It is set only through DataContext and is cleared by ConfirmExit
    ''' when changes are rejected. Most handlers dereference it without a check, so they assume a
    ''' principal is present.
    ''' </summary>
    Private _principal As ValvivioPrincipal
    ''' <summary>
    ''' Backing field shared by all pages. It is filled once on first read and afterwards changed
    ''' only by PrincipalSiteCollectionChangedHandler, so it lives as long as the type does.
    ''' </summary>
    Private Shared _userSiteVMs As ObservableCollection(Of UserSiteViewModel)
    Private Shared ReadOnly Property userSiteVMs As ObservableCollection(Of UserSiteViewModel)
        Get
            ' Created on first read, so Thread.CurrentPrincipal must already be a
            ' ValvivioPrincipal at that point.
            If _userSiteVMs Is Nothing Then
                ' One view model per site the signed-in operator is enrolled in. The edited
                ' account's own sites do not shape this list; each view model is handed the edited
                ' principal separately.
                _userSiteVMs = New ObservableCollection(Of UserSiteViewModel)
                For Each s As Site In CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
                    _userSiteVMs.Add(New UserSiteViewModel(s))
                Next
            End If

            Return _userSiteVMs
        End Get
    End Property
    ''' <summary>
    ''' Returns the same collection instance as userSiteVMs. Additions and removals made by the site
    ''' handler therefore raise change notifications to anything bound to this property.
    ''' </summary>
    Public Shared ReadOnly Property AssignedSites As ObservableCollection(Of UserSiteViewModel)
        Get
            Return userSiteVMs
        End Get
    End Property

    ''' <summary>
    ''' The old principal is detached first, so a PropertyChanged from an account no longer shown
    ''' cannot trigger the deleted-account navigation. Setting DataContext to Nothing leaves
    ''' _principal Nothing and the site view models with no principal.
    ''' </summary>
    Private Sub OnDataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If _principal IsNot Nothing Then
            RemoveHandler _principal.PropertyChanged, AddressOf PrincipalPropertyChangedHandler
        End If

        ' CType throws if DataContext is set to anything other than a ValvivioPrincipal or
        ' Nothing.
        _principal = CType(e.NewValue, ValvivioPrincipal)
        If _principal IsNot Nothing Then
            ' A stored account is reloaded before it is shown. A new one has nothing stored yet,
            ' so the reload is skipped.
            If Not _principal.IsNew Then
                _principal.Refresh(False)
            End If

            AddHandler _principal.PropertyChanged, AddressOf PrincipalPropertyChangedHandler
        End If

        ' The view models are Shared, so this overwrites whatever principal another page gave
        ' them. The page whose DataContext changed last is the one they refer to.
        For Each vm As UserSiteViewModel In userSiteVMs
            vm.Principal = _principal
        Next
    End Sub

    ''' <summary>
    ''' This reacts only to the "IsDeleted" property and only while the page is hosted by a
    ''' NavigationService. DataContext is cleared before GoBack, which makes _principal Nothing.
    ''' ConfirmExit, run by the Navigating handler, then returns True without prompting about an
    ''' account that no longer exists.
    ''' </summary>
    Private Sub PrincipalPropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsDeleted" Then
            If Me.NavigationService IsNot Nothing Then
                MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("PrincipalDeletedMessage", Nothing), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                Me.DataContext = Nothing
                Me.NavigationService.GoBack()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sites added to or removed from the signed-in principal's Sites collection flow into the
    ''' shared view-model list through PrincipalSiteCollectionChangedHandler. The subscription is
    ''' made once per page instance, when the page is initialized.
    ''' </summary>
    Private Sub UserPage_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        AddHandler CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf PrincipalSiteCollectionChangedHandler
    End Sub

    ''' <summary>
    ''' Runs each time the page is shown and requires DataContext to hold a ValvivioPrincipal. The
    ''' identity and user-type routines exit early until the page is loaded, so they are run here,
    ''' once the tree exists.
    ''' </summary>
    Private Sub UserPage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The handler is attached on every Loaded, and it detaches itself only once ConfirmExit
        ' approves leaving. A cancelled navigation therefore keeps it attached for the next
        ' attempt.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        ChangingIdentityType(CType(Me.DataContext, ValvivioPrincipal).IdentityType)
        ChangingUserType()
        UpdatePermissionBindings()
        GivenName.Focus()
    End Sub
    ''' <summary>
    ''' Each UpdateTarget re-reads a bound enabled or visibility value from its source. The
    ''' SetCurrentValue calls then override some of them while keeping their bindings. A later
    ''' UpdateTarget on those properties, or a change in the source, can bring back the bound value.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        UserInfoDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        AuthenticationTypeSection.GetBindingExpression(VisibilityProperty).UpdateTarget()
        SetPasswordControls.GetBindingExpression(VisibilityProperty).UpdateTarget()
        UserNameControls.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        ResetPasswordControls.GetBindingExpression(VisibilityProperty).UpdateTarget()
        ChangeForgottenPassword.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        PasswordReset.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        ' On the operator's own account, the forgotten-password change is switched off, the reset
        ' button on, and the user-type selector off. This stops operators from changing their own
        ' type.
        If _principal IsNot Nothing AndAlso _principal.Equals(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)) Then
            ChangeForgottenPassword.SetCurrentValue(IsEnabledProperty, False)
            PasswordReset.SetCurrentValue(IsEnabledProperty, True)
            UserTypes.SetCurrentValue(IsEnabledProperty, False)
        Else
            ' The user type can be changed only when the edited account's Type value is at least
            ' the operator's. For example, with numeric values 2 for the account and 1 for the
            ' operator, the selector is enabled; with equal values it is also enabled; with 1
            ' against 2 it is disabled.
            If _principal.Type >= CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Type Then
                UserTypes.SetCurrentValue(IsEnabledProperty, True)
            Else
                UserTypes.SetCurrentValue(IsEnabledProperty, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the database cannot be reached, every navigation away from the page is cancelled
    ''' outright and no save prompt appears. Otherwise a Cancel in ConfirmExit, or a failed save,
    ''' also cancels it.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            If ConfirmExit() Then
                RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
            Else
                e.Cancel = True
            End If
        Else
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Runs when the first password box loses focus, and casts sender to Visual and UIElement. On a
    ''' match, the adorners and tooltips of both boxes are removed. On a mismatch, only the re-entry
    ''' box is marked, and only when it has no adorner yet, so repeated focus changes do not stack
    ''' markers.
    ''' </summary>
    Private Sub password_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If password.Password.ToString.Equals(ReenterPassword.Password.ToString) Then
            Dim pwLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(sender, System.Windows.Media.Visual))
            Dim pwAdornments As Adorner() = pwLayer.GetAdorners(CType(sender, System.Windows.UIElement))

            If pwAdornments IsNot Nothing Then
                For i As Integer = 0 To pwAdornments.Count - 1
                    pwLayer.Remove(pwAdornments(i))
                Next
                CType(sender, System.Windows.FrameworkElement).ToolTip = Nothing
            End If

            Dim reenterPWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(ReenterPassword, System.Windows.Media.Visual))
            Dim reenterPWAdornments As Adorner() = pwLayer.GetAdorners(CType(ReenterPassword, System.Windows.UIElement))

            If reenterPWAdornments IsNot Nothing Then
                For i As Integer = 0 To reenterPWAdornments.Count - 1
                    reenterPWLayer.Remove(reenterPWAdornments(i))
                Next
                ReenterPassword.ToolTip = Nothing
            End If
        Else
            Dim reenterPWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(ReenterPassword, System.Windows.Media.Visual))
            Dim reenterPWAdornments As Adorner() = reenterPWLayer.GetAdorners(CType(ReenterPassword, System.Windows.UIElement))
            ' GetAdorners returns Nothing when the element has no adorners. A Nothing result is
            ' therefore the sign that no marker exists yet.
            If reenterPWAdornments Is Nothing Then
                reenterPWLayer.Add(New InvalidAdorner(ReenterPassword))
                Dim pwTools As New System.Windows.Controls.ToolTip
                pwTools.Content = ResourceTools.LocalizationExtension.GetResource("PasswordDoesNotMatch", Nothing)
                ReenterPassword.ToolTip = pwTools
                _pwSet = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' The same check as password_LostFocus with the roles swapped: sender is the re-entry box, and
    ''' the first password box is cleared on a match. On a mismatch, the re-entry box is still the
    ''' one marked, whichever box lost focus.
    ''' </summary>
    Private Sub ReenterPassword_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If password.Password.ToString.Equals(ReenterPassword.Password.ToString) Then
            Dim pwLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(sender, System.Windows.Media.Visual))
            Dim pwAdornments As Adorner() = pwLayer.GetAdorners(CType(sender, System.Windows.UIElement))

            If pwAdornments IsNot Nothing Then
                For i As Integer = 0 To pwAdornments.Count - 1
                    pwLayer.Remove(pwAdornments(i))
                Next
                CType(sender, System.Windows.FrameworkElement).ToolTip = Nothing
            End If

            Dim reenterPWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(password, System.Windows.Media.Visual))
            Dim reenterPWAdornments As Adorner() = pwLayer.GetAdorners(CType(password, System.Windows.UIElement))

            If reenterPWAdornments IsNot Nothing Then
                For i As Integer = 0 To reenterPWAdornments.Count - 1
                    reenterPWLayer.Remove(reenterPWAdornments(i))
                Next
                password.ToolTip = Nothing
            End If
        Else
            Dim reenterPWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(ReenterPassword, System.Windows.Media.Visual))
            Dim reenterPWAdornments As Adorner() = reenterPWLayer.GetAdorners(CType(ReenterPassword, System.Windows.UIElement))
            If reenterPWAdornments Is Nothing Then
                reenterPWLayer.Add(New InvalidAdorner(ReenterPassword))
                Dim pwTools As New System.Windows.Controls.ToolTip
                pwTools.Content = ResourceTools.LocalizationExtension.GetResource("PasswordDoesNotMatch", Nothing)
                ReenterPassword.ToolTip = pwTools
                _pwSet = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The image editor receives the same principal object as its DataContext, so photo edits made
    ''' there apply straight to the edited account. ShowDialog blocks this handler until the dialog
    ''' window closes.
    ''' </summary>
    Private Sub AddPhotoButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddPhotoButton.Click
        Dim w As New ImageEditorUI
        w.DataContext = _principal
        Dim d As New ValvivioDialogWindow
        d.Content = w
        d.ResizeMode = System.Windows.ResizeMode.NoResize
        d.Title = ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing)

        d.WindowStartupLocation = WindowStartupLocation.CenterScreen
        d.ShowDialog()
    End Sub

    ''' <summary>
    ''' The Photo setter can refuse the change with a SecurityException; the message then names the
    ''' account by given name and surname. Any other failure is logged with its full text and stack
    ''' trace before a generic message is shown. Neither case stores anything.
    ''' </summary>
    Private Sub DeletePhotoButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeletePhotoButton.Click
        If _principal.Photo IsNot Nothing Then
            Try
                _principal.Photo = Nothing
            Catch ex As System.Security.SecurityException
                MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), If(_principal IsNot Nothing, String.Format("{0} {1}", _principal.GivenName, _principal.Surname), ResourceTools.LocalizationExtension.GetResource("Users", Nothing))), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Photo Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                Dim errMsg As String = ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing)
                MessageBox.Show(errMsg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' ResetPassword is called on the identity cast to ValvivioIdentity, so the account must use
    ''' that identity type. After a concurrency conflict the user's Yes or No picks the Refresh
    ''' argument. Unlike Save, no retry follows.
    ''' </summary>
    Private Sub PasswordReset_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PasswordReset.Click
        Try
            CType(_principal.Identity, ValvivioIdentity).ResetPassword()
        Catch ex As ValvivioConcurrencyException
            Dim errTitle As String = ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing)
            Dim errMsg As String = ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing)
            If MessageBox.Show(errMsg, errTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                _principal.Refresh(False)
            Else
                _principal.Refresh(True)
            End If
        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim errMsg As String = ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Password Reset Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(errMsg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after _principal.Save succeeds. The operator needs Edit-Users, or
    ''' Add-Users when the account is new. Password problems, page binding errors and principal
    ''' validation are all collected before any store, so one combined message can list every
    ''' problem.
    ''' </summary>
    Public Function Save() As Boolean
        If System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _principal.IsNew) Then
            Dim errMsgs As New List(Of String)
            Dim validationErrors As New List(Of ValvivioValidationError)
            ' Either layer can be Nothing when no adorner decorator sits above the box. The
            ' password branch below also sets them to Nothing to mark a box whose markers no
            ' longer need removing after a successful save.
            Dim pwLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(password, System.Windows.Media.Visual))
            Dim rePWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(ReenterPassword, System.Windows.Media.Visual))

            ' validate passwords
            If ReenterPassword.IsVisible OrElse (password.IsVisible AndAlso SetPasswordControls.Visibility = System.Windows.Visibility.Visible) Then
                ' The tooltips set by the LostFocus handlers act as the record of an earlier
                ' mismatch. With no layer or no tooltip on the first box, both tooltips are simply
                ' cleared further down.
                If pwLayer IsNot Nothing AndAlso password.ToolTip IsNot Nothing Then
                    ' A blank or whitespace password keeps its error, labelled with the localized
                    ' "Password" text and the tooltip's wording. A filled one drops its tooltip.
                    If String.IsNullOrWhiteSpace(password.Password) Then
                        errMsgs.Add(String.Format("{0}: {1}", ResourceTools.LocalizationExtension.GetResource("Password", Nothing), password.ToolTip.Content.ToString))
                    Else
                        password.ToolTip = Nothing
                        pwLayer = Nothing
                        If errMsgs.Count > 0 Then
                            Dim errMsg As String = String.Format("{0}: {1}", ResourceTools.LocalizationExtension.GetResource("Password", Nothing), ResourceTools.LocalizationExtension.GetResource("PasswordRequired", Nothing))
                            For Each err As String In errMsgs
                                If err.ToString = errMsg Then
                                    errMsgs.Remove(err)
                                End If
                            Next
                        End If
                    End If
                    ' The re-entry error survives only while that box still carries a tooltip and
                    ' the two values differ. Otherwise the tooltip is dropped and its layer is
                    ' marked as needing no cleanup.
                    If rePWLayer IsNot Nothing AndAlso ReenterPassword.ToolTip IsNot Nothing AndAlso Not String.Equals(password.Password, ReenterPassword.Password) Then
                        errMsgs.Add(String.Format("{0}: {1}", ResourceTools.LocalizationExtension.GetResource("Password", Nothing), ReenterPassword.ToolTip.Content.ToString))
                    Else
                        ReenterPassword.ToolTip = Nothing
                        rePWLayer = Nothing
                        If errMsgs.Count > 0 Then
                            Dim errMsg As String = String.Format("{0}: {1}", ResourceTools.LocalizationExtension.GetResource("Password", Nothing), ResourceTools.LocalizationExtension.GetResource("ReenterPasswordRequired", Nothing))
                            For Each err As String In errMsgs
                                If err.ToString = errMsg Then
                                    errMsgs.Remove(err)
                                End If
                            Next
                        End If
                    End If
                    If password.ToolTip Is Nothing AndAlso ReenterPassword.ToolTip Is Nothing AndAlso errMsgs.Count > 0 Then
                        For Each pw In errMsgs
                            errMsgs.Remove(pw)
                        Next
                    End If
                Else
                    password.ToolTip = Nothing
                    ReenterPassword.ToolTip = Nothing
                End If
            End If
            ' Example: with the re-entry box visible and values "abc" and "abd", this is False
            ' even if no message was collected. With the re-entry box hidden, only an empty
            ' errMsgs list matters.
            Dim metPWRequirements As Boolean = (Not ReenterPassword.IsVisible OrElse ReenterPassword.Password.Equals(password.Password)) AndAlso errMsgs.Count = 0

            'set validation error flag
            Dim pwValid As Boolean = ValidationHelper.IsValid(Me, errMsgs)

            ' Force a password save if valvivio password has been set or changed.
            If SetPasswordControls.Visibility = System.Windows.Visibility.Visible AndAlso IdentityType.SelectedItem = Enums.IdentityType.ValvivioIdentity Then
                ' The password is written only for ValvivioIdentity while the set-password
                ' controls are showing. It is written before Validate runs, so a rejected value
                ' turns into a message and blocks the store.
                If metPWRequirements AndAlso pwValid Then
                    Try
                        ' A new user gets his identity from the login name and this password.
                        Dim ident = If(_principal.IsNew, _principal.CreateIdentity(password.Password), TryCast(_principal.Identity, ValvivioIdentity))
                        ' Ident is Nothing when a stored account's identity is not a
                        ' ValvivioIdentity; no password is written in that case.
                        If ident IsNot Nothing Then
                            ident.Password = password.Password
                        End If
                    Catch ex As Exception
                        ' A failure while creating the identity or assigning the password becomes
                        ' a "Password: ..." message and clears metPWRequirements, which blocks the
                        ' store below. The exception is also logged.
                        errMsgs.Add(String.Format("{0}: {1}", ResourceTools.LocalizationExtension.GetResource("Password", Nothing), ex.Message))
                        metPWRequirements = False
                        ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    End Try
                End If
            End If

            'set validation error flag
            Dim isValid As Boolean = _principal.Validate(validationErrors)

            ' Saves only when validation is success
            If pwValid AndAlso isValid AndAlso metPWRequirements Then
                Try
                    _principal.Save()
                    If _principal Is Nothing Then
                        Return False
                    End If
                    ' Visibility and enabled states bound to the principal are re-read now that it
                    ' is stored, and both password boxes are emptied so a stored password does not
                    ' stay on screen.
                    SetPasswordControls.GetBindingExpression(VisibilityProperty).UpdateTarget()
                    UserNameControls.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                    ResetPasswordControls.GetBindingExpression(VisibilityProperty).UpdateTarget()
                    password.Password = ""
                    ReenterPassword.Password = ""
                    AuthenticationTypeSection.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                    UserNameControls.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                    DomainUserNameControls.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                    ' When operators save their own account, the edited instance replaces
                    ' Thread.CurrentPrincipal. Later role checks made through the thread therefore
                    ' see the roles just stored.
                    If _principal.Equals(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)) Then
                        System.Threading.Thread.CurrentPrincipal = _principal
                        RaiseEvent UserPermissionsChanged()
                    End If
                    ' Every permission checkbox re-reads its value, starting from the first child
                    ' of the permissions document's root element.
                    RecursePermissionsXML(PermissionsGroupBox.FindResource("myPermissions").Document.DocumentElement.FirstChild)
                    ' Markers are removed only from layers that were not cleared in the password
                    ' checks above.
                    If pwLayer IsNot Nothing Then
                        Dim pwAdornments As Adorner() = pwLayer.GetAdorners(CType(password, System.Windows.UIElement))
                        If pwAdornments IsNot Nothing Then
                            For i As Integer = 0 To pwAdornments.Count - 1
                                pwLayer.Remove(pwAdornments(i))
                            Next
                        End If
                    End If
                    If rePWLayer IsNot Nothing Then
                        Dim rePWAdornments As Adorner() = rePWLayer.GetAdorners(CType(ReenterPassword, System.Windows.UIElement))
                        If rePWAdornments IsNot Nothing Then
                            For i As Integer = 0 To rePWAdornments.Count - 1
                                rePWLayer.Remove(rePWAdornments(i))
                            Next
                        End If
                    End If
                    Return True
                Catch ex As Security.SecurityException
                    MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                Catch ex As ValvivioConcurrencyException
                    Dim errTitle As String = ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing)
                    Dim errMsg As String = ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing)
                    If MessageBox.Show(errMsg, errTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                        _principal.Refresh(False)
                    Else
                        _principal.Refresh(True)
                        Return Save()
                    End If
                    Return False
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                Catch ex As Exception
                    Dim errMsg As String = ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing)
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(errMsg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End Try
            End If

            ' Reached only when at least one check failed, because every path through the Try
            ' above returns. The validation errors are pushed back onto the page's bindings so the
            ' offending fields show them.
            ValidationHelper.RevalidateBindings(Me, validationErrors)

            ' get only the errors of interest to this form and display to the user
            Dim valvivioVMerrors = From x As ValvivioValidationError In validationErrors Where x.PropertyNames.Contains("Password")
            ' Only the first error whose PropertyNames include "Password" is shown on the password
            ' box, and only if the box carries no marker yet.
            If valvivioVMerrors.Count > 0 Then
                Dim errPWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(password, System.Windows.Media.Visual))
                If errPWLayer.GetAdorners(CType(password, Windows.UIElement)) Is Nothing Then
                    errPWLayer.Add(New InvalidAdorner(password))
                    Dim pwTools As New System.Windows.Controls.ToolTip
                    pwTools.Content = valvivioVMerrors(0).ErrorMessage
                    password.ToolTip = pwTools
                End If
            End If

            'create error string to register to user
            Dim builder As New System.Text.StringBuilder

            ' The message lists errMsgs first, then each validation error as the localized name of
            ' its first property plus its text. Example: an error on "GivenName" with text
            ' "Required" reads "<localized GivenName>: Required". A line already present in
            ' errMsgs is not repeated.
            For Each err As String In errMsgs
                builder.AppendLine(err)
            Next

            For Each err As ValvivioValidationError In validationErrors
                Dim errMsg As String = String.Format("{0}: {1}", ResourceTools.LocalizationExtension.GetResource(err.PropertyNames(0), Nothing), err.ErrorMessage)
                If Not errMsgs.Contains(errMsg) Then
                    builder.AppendLine(errMsg)
                End If
            Next

            ' With the re-entry box visible, both boxes empty still count as a mismatch, because
            ' IsNullOrWhiteSpace is true for the re-entry value.
            If ReenterPassword.IsVisible Then
                If Not ReenterPassword.Password.Equals(password.Password) OrElse String.IsNullOrWhiteSpace(ReenterPassword.Password) Then
                    Dim errMsg = String.Format("{0}: {1}", ResourceTools.LocalizationExtension.GetResource("Password", Nothing), ResourceTools.LocalizationExtension.GetResource("PasswordDoesNotMatch", Nothing))
                    If Not errMsgs.Contains(errMsg) Then
                        builder.AppendLine(errMsg)
                    End If
                    Dim reenterPWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(ReenterPassword, System.Windows.Media.Visual))
                    If reenterPWLayer.GetAdorners(CType(ReenterPassword, System.Windows.UIElement)) Is Nothing Then
                        reenterPWLayer.Add(New InvalidAdorner(ReenterPassword))
                        Dim reenterPWTools As New System.Windows.Controls.ToolTip
                        reenterPWTools.Content = ResourceTools.LocalizationExtension.GetResource("PasswordDoesNotMatch", Nothing)
                        ReenterPassword.ToolTip = reenterPWTools
                    End If
                End If
            End If

            MessageBox.Show(builder.ToString, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        Else
            ' The operator lacks the roles checked at the top, so nothing is validated or stored.
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
    End Function

    ''' <summary>
    ''' The signed-in operator's site list is reloaded with True and the edited account with False,
    ''' before every checkbox re-reads its value. _principal must be set.
    ''' </summary>
    Public Sub Refresh()
        If CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites IsNot Nothing Then
            CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.Refresh(True)
        End If
        _principal.Refresh(False)
        Dim dataProvider As XmlDataProvider = CType(PermissionsGroupBox.FindResource("myPermissions"), XmlDataProvider)
        Dim root As XmlElement = dataProvider.Document.DocumentElement
        RecursePermissionsXML(root.FirstChild)
    End Sub

    ''' <summary>
    ''' The throwaway Boolean only satisfies the ByRef parameter; callers of this overload cannot
    ''' learn whether a prompt was shown.
    ''' </summary>
    Public Overloads Function ConfirmExit() As Boolean
        Return ConfirmExit(New Boolean)
    End Function

    ''' <summary>
    ''' With no principal, or one that is unmodified, not new and free of page binding errors, this
    ''' returns True and leaves displayedMessage False. Otherwise the prompt decides: Yes returns
    ''' Save's result, No discards the edits and detaches the account and returns True, and Cancel
    ''' returns False.
    ''' </summary>
    Public Overloads Function ConfirmExit(ByRef displayedMessage As Boolean) As Boolean
        displayedMessage = False
        Dim success As Boolean
        If _principal IsNot Nothing Then
            If _principal.WasModified OrElse Me._principal.IsNew OrElse Not ValidationHelper.IsValid(Me, New List(Of String)) Then
                displayedMessage = True
                Dim cnfirmExit As String = ResourceTools.LocalizationExtension.GetResource("ConfirmExit", Nothing)
                Dim confirmSave As String
                ' The prompt names the account when it has a non-blank Name, and uses the unnamed
                ' question otherwise.
                If String.IsNullOrWhiteSpace(_principal.Name) Then
                    confirmSave = ResourceTools.LocalizationExtension.GetResource("SaveChangesQuestion", Nothing)
                Else
                    confirmSave = String.Format(ResourceTools.LocalizationExtension.GetResource("SaveChangesToQuestion", Nothing), _principal.Name)
                End If
                Select Case MessageBox.Show(confirmSave, cnfirmExit, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                    Case MessageBoxResult.Yes
                        Try
                            ' The WaitCursor lives only for the Using block, so the busy cursor
                            ' ends before any error message box appears.
                            Using New WaitCursor
                                success = Save()
                            End Using
                        Catch ex As Exception
                            Dim errMsg As String = ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing)
                            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                            MessageBox.Show(errMsg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            success = False
                        End Try
                        Return success
                    Case MessageBoxResult.No
                        Using New WaitCursor
                            ' RejectChanges restores the stored values, so every permission
                            ' checkbox is re-read from the first child of the XML root to match
                            ' them.
                            _principal.RejectChanges()
                            Dim dataProvider As XmlDataProvider = CType(PermissionsGroupBox.FindResource("myPermissions"), XmlDataProvider)
                            Dim root As XmlElement = dataProvider.Document.DocumentElement
                            RecursePermissionsXML(root.FirstChild)
                        End Using
                        ' Bindings still showing an error hold the rejected input. Re-reading
                        ' their targets from the source replaces it with the restored value and
                        ' removes the error display.
                        Dim bindingExpressions As New List(Of BindingExpression)
                        ValidationHelper.GetBindingExpressions(Me, bindingExpressions)
                        For Each be In bindingExpressions
                            If be.HasError Then
                                be.UpdateTarget()
                            End If
                        Next
                        ' Clearing DataContext runs OnDataContextChanged, which detaches the
                        ' PropertyChanged handler and gives the site view models no principal. The
                        ' next line leaves _principal Nothing even if that handler did not.
                        Me.DataContext = Nothing
                        _principal = Nothing
                    Case Else
                        Return False
                End Select
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Changes that only deselect are ignored. Switching from ValvivioIdentity to Google or Yahoo
    ''' removes the password error markers but records them in the _had flags; switching to any
    ''' other type puts back the markers that were recorded.
    ''' </summary>
    Private Sub IdentityType_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If e.AddedItems.Count = 0 Then
            Exit Sub
        End If
        ' CInt converts the selected item to an Integer, so the item must be an enum value or a
        ' number.
        Dim type As Enums.IdentityType = CInt(e.AddedItems(0))
        ' The IsWebEnabled checkbox is adjusted before the license check, so that part runs even
        ' when SharedIdentity is not licensed.
        ChangingIdentityType(type)
        Select Case type
            Case Enums.IdentityType.GoogleIdentity, Enums.IdentityType.YahooIdentity
                ' Without the SharedIdentity license, the password markers are left as they are.
                If Not SoftwareRegistration.IsLicensedFor(Enums.LicenseType.SharedIdentity) Then
                    Exit Sub
                End If
                If e.RemovedItems.Count > 0 Then
                    If CType(e.RemovedItems(0), Enums.IdentityType) = Enums.IdentityType.ValvivioIdentity Then
                        ' When a box has no adorner layer, its flag keeps its previous value.
                        Dim pwLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(password, System.Windows.Media.Visual))
                        If pwLayer IsNot Nothing Then
                            Dim pwAdornments As Adorner() = pwLayer.GetAdorners(CType(password, System.Windows.UIElement))
                            If pwAdornments IsNot Nothing Then
                                _hadValvivioPrincipalPasswordError = True
                                For i As Integer = 0 To pwAdornments.Count - 1
                                    pwLayer.Remove(pwAdornments(i))
                                Next
                            Else
                                _hadValvivioPrincipalPasswordError = False
                            End If
                        End If
                        Dim reenterPWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(ReenterPassword, System.Windows.Media.Visual))
                        If reenterPWLayer IsNot Nothing Then
                            Dim reenterPWAdornments As Adorner() = reenterPWLayer.GetAdorners(CType(ReenterPassword, System.Windows.UIElement))
                            If reenterPWAdornments IsNot Nothing Then
                                _hadValvivioPrincipalReenterPasswordError = True
                                For j As Integer = 0 To reenterPWAdornments.Count - 1
                                    reenterPWLayer.Remove(reenterPWAdornments(j))
                                Next
                            Else
                                _hadValvivioPrincipalReenterPasswordError = False
                            End If
                        End If
                    End If
                End If
            Case Else
                ' The flags are not reset here, only when switching away from ValvivioIdentity
                ' again.
                If _hadValvivioPrincipalPasswordError Then
                    Dim pwLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(password, System.Windows.Media.Visual))
                    If pwLayer IsNot Nothing AndAlso pwLayer.GetAdorners(CType(password, System.Windows.UIElement)) Is Nothing Then
                        pwLayer.Add(New InvalidAdorner(password))
                    End If
                End If
                If _hadValvivioPrincipalReenterPasswordError Then
                    Dim reenterPWLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(ReenterPassword, System.Windows.Media.Visual))
                    If reenterPWLayer IsNot Nothing AndAlso reenterPWLayer.GetAdorners(CType(ReenterPassword, System.Windows.UIElement)) Is Nothing Then
                        reenterPWLayer.Add(New InvalidAdorner(ReenterPassword))
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The permission comes from the clicked checkbox's DataContext, an XmlElement whose InnerText
    ''' is the role name. Checking a role that is not a View- role also grants the first sibling
    ''' Permission whose text contains "View-", skipping "View-OnlineTransactions". Example: in a
    ''' group listing View-Doors then Edit-Doors, checking Edit-Doors adds View-Doors too.
    ''' Unchecking removes only the clicked role.
    ''' </summary>
    Private Sub PermissionChange_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim principal As ValvivioPrincipal = TryCast(CType(e.Source, System.Windows.Controls.Control).DataContext, ValvivioPrincipal)
        Dim checkBox As CheckBox = TryCast(e.OriginalSource, CheckBox)
        If principal Is Nothing Or checkBox Is Nothing Then
            Exit Sub
        End If
        Dim permission As XmlElement = TryCast(checkBox.DataContext, XmlElement)
        If permission Is Nothing Then
            Exit Sub
        End If
        Dim permissionText As String = permission.InnerText
        Try
            If checkBox.IsChecked Then
                If Not principal.IsInRole(permissionText) Then
                    principal.AddRole(permissionText)
                    If Not permissionText.Contains("View-") Then
                        For Each child In permission.ParentNode.ChildNodes
                            ' Child is typed Object, so InnerText, Name and contains are resolved
                            ' late at run time. Comment or text nodes expose these members too,
                            ' which is why the Name test is needed.
                            If child.InnerText.contains("View-") AndAlso child.Name = "Permission" AndAlso child.InnerText <> "View-OnlineTransactions" Then
                                If Not principal.IsInRole(child.InnerText) Then
                                    principal.AddRole(child.InnerText)
                                    Dim treeItem As TreeViewItem = GetTreeViewItem(Permissions, child)
                                    If treeItem IsNot Nothing Then
                                        Dim header As DependencyObject = treeItem.Template.FindName("PART_Header", treeItem)
                                        If header IsNot Nothing AndAlso
                                           VisualTreeHelper.GetChildrenCount(header) > 0 Then
                                            Dim box As CheckBox = TryCast(VisualTreeHelper.GetChild(header, 0), CheckBox)
                                            If box IsNot Nothing Then
                                                Dim binding As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty)
                                                If binding IsNot Nothing Then
                                                    binding.UpdateTarget()
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' The loop stops at the first qualifying sibling whether or not
                                ' its role had to be added, so at most one View- role is granted
                                ' per click.
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                If principal.IsInRole(permissionText) Then
                    principal.RemoveRole(permissionText)
                End If
            End If
            Dim headerList As New List(Of TreeViewItem)
            ' HeaderList receives the containers above the clicked item, innermost first. Their
            ' header checkboxes re-read their bound value so the group rows follow the change.
            Dim parentTreeViewItem As TreeViewItem = GetTreeViewItem(Permissions, permission, headerList)
            For Each item In headerList
                Dim header As DependencyObject = item.Template.FindName("PART_Header", item)
                If header IsNot Nothing AndAlso
                   VisualTreeHelper.GetChildrenCount(header) > 0 Then
                    Dim box As CheckBox = TryCast(VisualTreeHelper.GetChild(header, 0), CheckBox)
                    If box IsNot Nothing Then
                        Dim binding As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty)
                        binding.UpdateTarget()
                    End If
                End If
            Next
        Catch ex As Security.SecurityException
            Dim failedBox As CheckBox = TryCast(e.OriginalSource, CheckBox)
            failedBox.IsChecked = Not failedBox.IsChecked ' If not allowed to add a role set the box to the old value before clicking
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PermissionChange_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' A group checkbox grants or removes every Permission beneath its node, at any depth. The
    ''' groups above it and all rows below it then re-read their bound values.
    ''' </summary>
    Private Sub GroupPermissionChange_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim principal As ValvivioPrincipal = TryCast(CType(e.Source, System.Windows.Controls.Control).DataContext, ValvivioPrincipal)
        Dim checkBox As CheckBox = TryCast(e.OriginalSource, CheckBox)
        If principal Is Nothing Or checkBox Is Nothing Then
            Exit Sub
        End If
        Dim permission As XmlElement = TryCast(checkBox.DataContext, XmlElement)
        If permission Is Nothing Then
            Exit Sub
        End If
        Try
            If checkBox.IsChecked Then
                AddSubPermissions(principal, permission)
            Else
                RemoveSubPermissions(principal, permission)
            End If
            Dim headerList As New List(Of TreeViewItem)
            Dim parentTreeViewItem As TreeViewItem = GetTreeViewItem(Permissions, permission, headerList)
            For Each item In headerList
                Dim header As DependencyObject = item.Template.FindName("PART_Header", item)
                If header IsNot Nothing AndAlso
                   VisualTreeHelper.GetChildrenCount(header) > 0 Then
                    Dim box As CheckBox = TryCast(VisualTreeHelper.GetChild(header, 0), CheckBox)
                    If box IsNot Nothing Then
                        Dim binding As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty)
                        binding.UpdateTarget()
                    End If
                End If
            Next
            If parentTreeViewItem IsNot Nothing Then
                RefreshChildrenBinding(parentTreeViewItem)
            End If
        Catch ex As Security.SecurityException
            Dim failedBox As CheckBox = TryCast(e.OriginalSource, CheckBox)
            failedBox.IsChecked = Not failedBox.IsChecked ' If not allowed to add a role set the box to the old value before clicking
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub GroupPermissionChange_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Searches depth-first for the TreeViewItem whose DataContext is the same object as item.
    ''' Collapsed containers are expanded so their child containers get generated, then collapsed
    ''' again. When ancestors is given, it gains the containers above the match, innermost first;
    ''' the match itself and the root TreeView are not added. Example: a Permission inside Group A
    ''' inside Group B yields [A, B], and a top-level Permission yields an empty list.
    ''' </summary>
    Private Function GetTreeViewItem(ByVal container As ItemsControl, ByVal item As Object, Optional ByVal ancestors As List(Of TreeViewItem) = Nothing) As TreeViewItem
        Dim myTreeViewItem As TreeViewItem = Nothing
        If container IsNot Nothing Then
            If container.DataContext Is item Then
                Return TryCast(container, TreeViewItem)
            Else
                ' The original expansion state is kept so the container can be collapsed again
                ' after its children have been searched.
                Dim isExpanded As Boolean = CBool(container.GetValue(TreeViewItem.IsExpandedProperty))
                If TypeOf container Is TreeViewItem AndAlso Not CType(container, TreeViewItem).IsExpanded Then
                    container.SetValue(TreeViewItem.IsExpandedProperty, True)
                End If
                container.ApplyTemplate()
                ' The presenter is looked up first by the template part name "ItemsHost".
                ' Otherwise the visual tree is searched, and if that fails a layout pass is forced
                ' and the search repeated.
                Dim itemsPresenter As ItemsPresenter = CType(container.Template.FindName("ItemsHost", container), ItemsPresenter)
                If itemsPresenter IsNot Nothing Then
                    itemsPresenter.ApplyTemplate()
                Else
                    itemsPresenter = FindVisualChild(Of ItemsPresenter)(container)
                    If itemsPresenter Is Nothing Then
                        container.UpdateLayout()
                        itemsPresenter = FindVisualChild(Of ItemsPresenter)(container)
                    End If
                End If

                ' The first visual child of the presenter is taken as the panel hosting the item
                ' containers.
                Dim panel As System.Windows.Controls.Panel = CType(VisualTreeHelper.GetChild(itemsPresenter, 0), System.Windows.Controls.Panel)
                Dim children As UIElementCollection = panel.Children
                Dim os As MyVirtualizingStackPanel = TryCast(panel, MyVirtualizingStackPanel)
                For I As Integer = 0 To container.Items.Count - 1
                    Dim subContainer As TreeViewItem
                    If os IsNot Nothing Then
                        ' this part is needed to bring the item into view
                        ' and assure the ItemContainerGenerator is not null when it is
                        ' called later
                        ' This part is different based on the type of the virtualized panel
                        ' hosting the items
                        os.BringIntoView(I)
                        subContainer = CType(container.ItemContainerGenerator.ContainerFromIndex(I), TreeViewItem)
                    Else
                        subContainer = CType(container.ItemContainerGenerator.ContainerFromIndex(I), TreeViewItem)
                        subContainer.BringIntoView()
                    End If

                    ' An index whose container could not be generated is skipped, and the search
                    ' moves on to the next sibling.
                    If subContainer IsNot Nothing Then
                        myTreeViewItem = GetTreeViewItem(subContainer, item, ancestors)
                        If myTreeViewItem IsNot Nothing Then
                            Exit For
                        End If
                    End If

                Next
                If TypeOf container Is TreeViewItem AndAlso Not isExpanded Then
                    container.SetValue(TreeViewItem.IsExpandedProperty, False)
                End If
            End If
        End If
        If ancestors IsNot Nothing AndAlso myTreeViewItem IsNot Nothing AndAlso TypeOf container Is TreeViewItem Then
            ancestors.Add(TryCast(container, TreeViewItem))
        End If
        Return myTreeViewItem
    End Function

    ''' <summary>
    ''' Returns the first element of type T in pre-order, with each child tested before its own
    ''' descendants, or Nothing when the subtree holds none.
    ''' </summary>
    Private Function FindVisualChild(Of T As Visual)(ByVal visual As Visual) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(visual) - 1
            Dim child As Visual = CType(VisualTreeHelper.GetChild(visual, i), Visual)
            If child IsNot Nothing Then
                Dim correctlyTyped As T = TryCast(child, T)
                If correctlyTyped IsNot Nothing Then
                    Return correctlyTyped
                End If
                Dim descendent As T = FindVisualChild(Of T)(child)
                If descendent IsNot Nothing Then
                    Return descendent
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Re-reads the IsChecked binding of each child row's checkbox and descends into "Group" nodes.
    ''' The checkbox is taken as the first visual child of the row's PART_Header template part. Item
    ''' ends in the expansion state it had on entry.
    ''' </summary>
    Private Sub RefreshChildrenBinding(ByVal item As TreeViewItem)
        Dim isExpanded As Boolean = CBool(item.GetValue(TreeViewItem.IsExpandedProperty))
        For Each treeItem In item.Items
            Dim container As TreeViewItem = GetTreeViewItem(item, treeItem)
            If container IsNot Nothing Then
                Dim header As DependencyObject = container.Template.FindName("PART_Header", container)
                If header IsNot Nothing AndAlso
                   VisualTreeHelper.GetChildrenCount(header) > 0 Then
                    Dim box As CheckBox = TryCast(VisualTreeHelper.GetChild(header, 0), CheckBox)
                    If box IsNot Nothing Then
                        Dim Binding As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty)
                        If Binding IsNot Nothing Then
                            Binding.UpdateTarget()
                        End If
                    End If
                End If
                If TypeOf (treeItem) Is XmlNode Then
                    If CType(treeItem, XmlNode).Name = "Group" Then
                        RefreshChildrenBinding(container)
                    End If
                End If
            End If
        Next
        If Not isExpanded Then
            item.SetValue(TreeViewItem.IsExpandedProperty, False)
        End If
    End Sub

    ''' <summary>
    ''' Groups are handled depth-first and Permissions granted only when missing. Each recursive
    ''' call catches its own SecurityException, so a refusal inside a nested group ends only that
    ''' group's walk, shows its message, and lets the outer walk continue.
    ''' </summary>
    Private Sub AddSubPermissions(ByVal user As ValvivioPrincipal, ByVal node As XmlNode)
        Try
            If node.HasChildNodes Then
                For Each child As XmlNode In node.ChildNodes
                    If child.Name = "Group" Then
                        AddSubPermissions(user, child)
                    End If
                    If child.Name = "Permission" Then
                        If Not user.IsInRole(child.InnerText) Then
                            user.AddRole(child.InnerText)
                        End If
                    End If
                Next
            End If
        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every held Permission under the node, depth-first, in document order. When a refusal
    ''' comes after View-Users or Edit-Users was removed from the page's own principal, Add-Users
    ''' and Delete-Users are also removed before the message appears.
    ''' </summary>
    Private Sub RemoveSubPermissions(ByVal user As ValvivioPrincipal, ByVal node As XmlNode)
        Dim removed As Boolean = False
        Try
            If node.HasChildNodes Then
                For Each child As XmlNode In node.ChildNodes
                    If child.Name = "Group" Then
                        RemoveSubPermissions(user, child)
                    End If
                    If child.Name = "Permission" Then
                        If user.IsInRole(child.InnerText) Then
                            If child.InnerText = "View-Users" OrElse child.InnerText = "Edit-Users" Then
                                If user Is _principal Then
                                    removed = True
                                End If
                            End If
                            user.RemoveRole(child.InnerText)
                        End If
                    End If
                Next
            End If
        Catch ex As Security.SecurityException
            If removed Then
                user.RemoveRole("Add-Users")
                user.RemoveRole("Delete-Users")
            End If
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Added sites replace any view model for an equal site with a new one bound to this page's
    ''' principal. Removed sites are matched by reference and their view models dropped, with any
    ''' failure ignored. Other actions, such as Reset, Replace or Move, leave the list unchanged.
    ''' </summary>
    Private Sub PrincipalSiteCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each s In e.NewItems
                Dim tmp = userSiteVMs.FirstOrDefault(Function(vm) vm.Site.Equals(CType(s, Site)))
                If tmp IsNot Nothing Then
                    userSiteVMs.Remove(tmp)
                End If
                userSiteVMs.Add(New UserSiteViewModel(CType(s, Site)) With {.Principal = _principal})
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            For Each s In e.OldItems
                Dim tmp = userSiteVMs.FirstOrDefault(Function(x) x.Site Is s)
                If tmp IsNot Nothing Then
                    Try
                        userSiteVMs.Remove(tmp)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Later siblings are processed before the node itself, so root children [Group A, Permission
    ''' P, Group B] are handled B, P, A. A non-element sibling ends the chain there. Top-level
    ''' Groups refresh their own checkbox and then every descendant; nested Permissions are
    ''' refreshed through their group, and top-level Permissions only for themselves.
    ''' </summary>
    Private Sub RecursePermissionsXML(ByVal root As XmlNode)
        If TypeOf root Is XmlElement Then
            If root.NextSibling IsNot Nothing Then
                RecursePermissionsXML(root.NextSibling)
            End If
            Dim ancestors As New List(Of TreeViewItem)
            Dim parent As TreeViewItem = GetTreeViewItem(Permissions, root, ancestors)
            If root.Name = "Group" Then
                ' An empty ancestors list means the container sits directly under the TreeView, so
                ' its own header checkbox is refreshed here and nested rows through their group.
                If ancestors.Count = 0 AndAlso parent IsNot Nothing Then
                    Dim header As DependencyObject = parent.Template.FindName("PART_Header", parent)
                    If header IsNot Nothing AndAlso
                       VisualTreeHelper.GetChildrenCount(header) > 0 Then
                        Dim box As CheckBox = TryCast(VisualTreeHelper.GetChild(header, 0), CheckBox)
                        If box IsNot Nothing Then
                            Dim Binding As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty)
                            Binding.UpdateTarget()
                        End If
                    End If
                End If
                RefreshChildrenBinding(parent)
            End If
            If root.Name = "Permission" Then
                If ancestors.Count = 0 AndAlso parent IsNot Nothing Then
                    Dim header As DependencyObject = parent.Template.FindName("PART_Header", parent)
                    If header IsNot Nothing AndAlso
                       VisualTreeHelper.GetChildrenCount(header) > 0 Then
                        Dim box As CheckBox = TryCast(VisualTreeHelper.GetChild(header, 0), CheckBox)
                        If box IsNot Nothing AndAlso Not BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty) Is Nothing Then
                            BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty).UpdateTarget()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each role is removed on its own. A SecurityException stops at the refused one, leaving
    ''' earlier removals in place, and shows the message. Roles missing from this list, such as
    ''' VisitorUser, Master or Administrator, which this page checks when deciding what to enable,
    ''' are kept.
    ''' </summary>
    Private Sub RemoveAllRoles()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Exit Sub
        End If
        If _principal Is Nothing Then
            Exit Sub
        End If
        Try
            With _principal
                .RemoveRole("View-People")
                .RemoveRole("View-Credentials")
                .RemoveRole("View-OptionalFieldValues")
                .RemoveRole("View-Visits")
                .RemoveRole("View-Hardware")
                .RemoveRole("View-Doors")
                .RemoveRole("View-AuxiliaryOutputs")
                .RemoveRole("View-Inputs")
                .RemoveRole("View-IOCBs")
                .RemoveRole("View-GlobalIOs")
                .RemoveRole("View-Floors")
                .RemoveRole("View-Cameras")
                .RemoveRole("View-Zones")
                .RemoveRole("View-Partitions")
                .RemoveRole("View-Areas")
                .RemoveRole("View-IntrusionUsers")
                .RemoveRole("View-Gateways")
                .RemoveRole("View-SiteInformation")
                .RemoveRole("View-Priorities")
                .RemoveRole("View-Sounds")
                .RemoveRole("View-EventSettings")
                .RemoveRole("View-Groups")
                .RemoveRole("View-GroupAccessLevels")
                .RemoveRole("View-TimeZones")
                .RemoveRole("View-Holidays")
                .RemoveRole("View-Present3")
                .RemoveRole("View-DeviceImages")
                .RemoveRole("View-Maps")
                ' On the signed-in operator's own account, View-Users and Edit-Users are kept.
                ' Save checks these roles on the signed-in principal, which in this case is the
                ' same account being edited.
                If Not _principal.Equals(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)) Then
                    .RemoveRole("View-Users")
                End If
                .RemoveRole("View-OptionalFields")
                .RemoveRole("View-DoorStatus")
                .RemoveRole("View-InputStatus")
                .RemoveRole("View-OutputStatus")
                .RemoveRole("View-IOCBInputStatus")
                .RemoveRole("View-IOCBOutputStatus")
                .RemoveRole("View-FloorStatus")
                .RemoveRole("View-PanelStatus")
                .RemoveRole("View-ScheduleStatus")
                .RemoveRole("View-IntrusionZoneStatus")
                .RemoveRole("View-IntrusionPartitionStatus")
                .RemoveRole("View-IntrusionAreaStatus")
                .RemoveRole("View-OnlineTransactions")
                .RemoveRole("View-SoftwareConnectionsStatus")
                .RemoveRole("View-TransactionResponse")
                .RemoveRole("View-AlarmWatch")
                .RemoveRole("View-GatewayStatus")
                .RemoveRole("View-EPlexOperation")
                .RemoveRole("Add-People")
                .RemoveRole("Add-Credentials")
                .RemoveRole("Add-PersonPhotos")
                .RemoveRole("Add-Visits")
                .RemoveRole("Add-Visitors")
                .RemoveRole("Add-Hardware")
                .RemoveRole("Add-Banks")
                .RemoveRole("Add-Priorities")
                .RemoveRole("Add-Sounds")
                .RemoveRole("Add-EventSettings")
                .RemoveRole("Add-TimeZones")
                .RemoveRole("Add-Holidays")
                .RemoveRole("Add-DeviceImages")
                .RemoveRole("Add-Maps")
                .RemoveRole("Add-Users")
                .RemoveRole("Add-OptionalFields")
                .RemoveRole("Add-CardTemplates")
                .RemoveRole("Edit-People")
                .RemoveRole("Edit-Credentials")
                .RemoveRole("Edit-PersonPhotos")
                .RemoveRole("Edit-OptionalFieldValues")
                .RemoveRole("Edit-Visits")
                .RemoveRole("Edit-Hardware")
                .RemoveRole("Edit-Doors")
                .RemoveRole("Edit-AuxiliaryOutputs")
                .RemoveRole("Edit-Inputs")
                .RemoveRole("Edit-IOCBs")
                .RemoveRole("Edit-GlobalIOs")
                .RemoveRole("Edit-Floors")
                .RemoveRole("Edit-Cameras")
                .RemoveRole("Edit-Zones")
                .RemoveRole("Edit-Partitions")
                .RemoveRole("Edit-Areas")
                .RemoveRole("Edit-IntrusionUsers")
                .RemoveRole("Edit-Gateways")
                .RemoveRole("Edit-SiteInformation")
                .RemoveRole("Edit-Priorities")
                .RemoveRole("Edit-Sounds")
                .RemoveRole("Edit-EventSettings")
                .RemoveRole("Edit-Groups")
                .RemoveRole("Edit-GroupAccessLevels")
                .RemoveRole("Edit-TimeZones")
                .RemoveRole("Edit-Holidays")
                .RemoveRole("Edit-Present3")
                .RemoveRole("Edit-Maps")
                If Not _principal.Equals(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)) Then
                    .RemoveRole("Edit-Users")
                End If
                .RemoveRole("Edit-OptionalFields")
                .RemoveRole("Edit-CardTemplates")
                .RemoveRole("Edit-TransactionResponse")
                .RemoveRole("Edit-AlarmWatch")
                .RemoveRole("Edit-SMTP")
                .RemoveRole("Delete-People")
                .RemoveRole("Delete-Credentials")
                .RemoveRole("Delete-PersonPhotos")
                .RemoveRole("Delete-Hardware")
                .RemoveRole("Delete-Banks")
                .RemoveRole("Delete-Priorities")
                .RemoveRole("Delete-Sounds")
                .RemoveRole("Delete-EventSettings")
                .RemoveRole("Delete-TimeZones")
                .RemoveRole("Delete-Holidays")
                .RemoveRole("Delete-DeviceImages")
                .RemoveRole("Delete-Maps")
                .RemoveRole("Delete-Users")
                .RemoveRole("Delete-OptionalFields")
                .RemoveRole("Delete-CardTemplates")
                .RemoveRole("CanArm")
                .RemoveRole("CanDisarm")
                .RemoveRole("CanPulse")
                .RemoveRole("CanTimed")
                .RemoveRole("CanRevertToSchedule")
                .RemoveRole("CanLockdown")
                .RemoveRole("CanViewCCTV")
                .RemoveRole("CanPrint")
                .RemoveRole("CanImport")
                .RemoveRole("CanExport")
                .RemoveRole("CanRunReports")
                .RemoveRole("ViewVisitorsOnly")
                .RemoveRole("EditVisitorsOnly")
                .RemoveRole("IsWebEnabled")
            End With
        Catch ex As Security.SecurityException
            Dim err As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)
            MessageBox.Show(ex.Message, err, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Grants roles without clearing first, so roles already held remain. Add-Visitors and
    ''' Edit-SMTP, which RemoveAllRoles clears, are not granted here. A refused role stops the rest
    ''' and skips the checkbox refresh.
    ''' </summary>
    Private Sub SelectAllButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SelectAllButton.Click
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Exit Sub
        End If
        Try
            If _principal IsNot Nothing Then
                With _principal
                    .AddRole("View-People")
                    .AddRole("View-Credentials")
                    .AddRole("View-OptionalFieldValues")
                    .AddRole("View-Visits")
                    .AddRole("View-Hardware")
                    .AddRole("View-Doors")
                    .AddRole("View-AuxiliaryOutputs")
                    .AddRole("View-Inputs")
                    .AddRole("View-IOCBs")
                    .AddRole("View-GlobalIOs")
                    .AddRole("View-Floors")
                    .AddRole("View-Cameras")
                    .AddRole("View-Zones")
                    .AddRole("View-Partitions")
                    .AddRole("View-Areas")
                    .AddRole("View-IntrusionUsers")
                    .AddRole("View-Gateways")
                    .AddRole("View-SiteInformation")
                    .AddRole("View-Priorities")
                    .AddRole("View-Sounds")
                    .AddRole("View-EventSettings")
                    .AddRole("View-Groups")
                    .AddRole("View-GroupAccessLevels")
                    .AddRole("View-TimeZones")
                    .AddRole("View-Holidays")
                    .AddRole("View-Present3")
                    .AddRole("View-DeviceImages")
                    .AddRole("View-Maps")
                    .AddRole("View-Users")
                    .AddRole("View-OptionalFields")
                    .AddRole("View-DoorStatus")
                    .AddRole("View-InputStatus")
                    .AddRole("View-OutputStatus")
                    .AddRole("View-IOCBInputStatus")
                    .AddRole("View-IOCBOutputStatus")
                    .AddRole("View-FloorStatus")
                    .AddRole("View-PanelStatus")
                    .AddRole("View-ScheduleStatus")
                    .AddRole("View-IntrusionZoneStatus")
                    .AddRole("View-IntrusionPartitionStatus")
                    .AddRole("View-IntrusionAreaStatus")
                    .AddRole("View-OnlineTransactions")
                    .AddRole("View-SoftwareConnectionsStatus")
                    .AddRole("View-TransactionResponse")
                    .AddRole("View-AlarmWatch")
                    .AddRole("View-GatewayStatus")
                    .AddRole("View-EPlexOperation")
                    .AddRole("Add-People")
                    .AddRole("Add-Credentials")
                    .AddRole("Add-PersonPhotos")
                    .AddRole("Add-Visits")
                    .AddRole("Add-Hardware")
                    .AddRole("Add-Banks")
                    .AddRole("Add-CardTemplates")
                    .AddRole("Add-Priorities")
                    .AddRole("Add-Sounds")
                    .AddRole("Add-EventSettings")
                    .AddRole("Add-TimeZones")
                    .AddRole("Add-Holidays")
                    .AddRole("Add-DeviceImages")
                    .AddRole("Add-Maps")
                    .AddRole("Add-Users")
                    .AddRole("Add-OptionalFields")
                    .AddRole("Edit-People")
                    .AddRole("Edit-Credentials")
                    .AddRole("Edit-PersonPhotos")
                    .AddRole("Edit-OptionalFieldValues")
                    .AddRole("Edit-Visits")
                    .AddRole("Edit-Hardware")
                    .AddRole("Edit-Doors")
                    .AddRole("Edit-AuxiliaryOutputs")
                    .AddRole("Edit-Inputs")
                    .AddRole("Edit-IOCBs")
                    .AddRole("Edit-GlobalIOs")
                    .AddRole("Edit-Floors")
                    .AddRole("Edit-Cameras")
                    .AddRole("Edit-Zones")
                    .AddRole("Edit-Partitions")
                    .AddRole("Edit-Areas")
                    .AddRole("Edit-IntrusionUsers")
                    .AddRole("Edit-Gateways")
                    .AddRole("Edit-CardTemplates")
                    .AddRole("Edit-SiteInformation")
                    .AddRole("Edit-Priorities")
                    .AddRole("Edit-Sounds")
                    .AddRole("Edit-EventSettings")
                    .AddRole("Edit-Groups")
                    .AddRole("Edit-GroupAccessLevels")
                    .AddRole("Edit-TimeZones")
                    .AddRole("Edit-Holidays")
                    .AddRole("Edit-Present3")
                    .AddRole("Edit-Maps")
                    .AddRole("Edit-Users")
                    .AddRole("Edit-OptionalFields")
                    .AddRole("Edit-TransactionResponse")
                    .AddRole("Edit-AlarmWatch")
                    .AddRole("Delete-People")
                    .AddRole("Delete-Credentials")
                    .AddRole("Delete-PersonPhotos")
                    .AddRole("Delete-Hardware")
                    .AddRole("Delete-Banks")
                    .AddRole("Delete-CardTemplates")
                    .AddRole("Delete-Priorities")
                    .AddRole("Delete-Sounds")
                    .AddRole("Delete-EventSettings")
                    .AddRole("Delete-TimeZones")
                    .AddRole("Delete-Holidays")
                    .AddRole("Delete-DeviceImages")
                    .AddRole("Delete-Maps")
                    .AddRole("Delete-Users")
                    .AddRole("Delete-OptionalFields")
                    .AddRole("CanArm")
                    .AddRole("CanDisarm")
                    .AddRole("CanPulse")
                    .AddRole("CanTimed")
                    .AddRole("CanRevertToSchedule")
                    .AddRole("CanLockdown")
                    .AddRole("CanViewCCTV")
                    .AddRole("CanPrint")
                    .AddRole("CanImport")
                    .AddRole("CanExport")
                    .AddRole("CanRunReports")
                    ' Visitor-only roles go only to VisitorUser accounts, and IsWebEnabled only to
                    ' ValvivioIdentity accounts. This matches ChangingUserType and
                    ' ChangingIdentityType, which otherwise remove these roles and disable their
                    ' checkboxes.
                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("ViewVisitorsOnly")
                    End If
                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("EditVisitorsOnly")
                    End If
                    If _principal.IdentityType = Enums.IdentityType.ValvivioIdentity Then
                        .AddRole("IsWebEnabled")
                    End If
                End With
            End If
            ' The walk starts at the tree's first top-level item and reaches its following
            ' siblings through RecursePermissionsXML.
            Dim root As Object = Permissions.Items.GetItemAt(0)
            RecursePermissionsXML(CType(root, XmlElement))
        Catch ex As Security.SecurityException
            Dim err As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)
            MessageBox.Show(ex.Message, err, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' RemoveAllRoles catches its own SecurityException, so the checkboxes are refreshed even after
    ''' a partial removal.
    ''' </summary>
    Private Sub SelectNoneButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SelectNoneButton.Click
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Exit Sub
        End If
        If _principal Is Nothing Then
            Exit Sub
        End If
        If _principal IsNot Nothing Then
            RemoveAllRoles()
            Dim root As Object = Permissions.Items.GetItemAt(0)
            RecursePermissionsXML(CType(root, XmlElement))
        End If

    End Sub

    ''' <summary>
    ''' Leaves only View- roles, plus ViewVisitorsOnly for visitor accounts. IsWebEnabled is cleared
    ''' and not granted again. On the operator's own account, Edit-Users survives because
    ''' RemoveAllRoles keeps it.
    ''' </summary>
    Private Sub ViewAllButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ViewAllButton.Click
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Exit Sub
        End If
        Try
            If _principal IsNot Nothing Then
                RemoveAllRoles()
                With _principal
                    .AddRole("View-People")
                    .AddRole("View-Credentials")
                    .AddRole("View-OptionalFieldValues")
                    .AddRole("View-Visits")
                    .AddRole("View-Hardware")
                    .AddRole("View-Doors")
                    .AddRole("View-AuxiliaryOutputs")
                    .AddRole("View-Inputs")
                    .AddRole("View-IOCBs")
                    .AddRole("View-GlobalIOs")
                    .AddRole("View-Floors")
                    .AddRole("View-Cameras")
                    .AddRole("View-Zones")
                    .AddRole("View-Partitions")
                    .AddRole("View-Areas")
                    .AddRole("View-IntrusionUsers")
                    .AddRole("View-Gateways")
                    .AddRole("View-SiteInformation")
                    .AddRole("View-Priorities")
                    .AddRole("View-Sounds")
                    .AddRole("View-EventSettings")
                    .AddRole("View-Groups")
                    .AddRole("View-GroupAccessLevels")
                    .AddRole("View-TimeZones")
                    .AddRole("View-Holidays")
                    .AddRole("View-Present3")
                    .AddRole("View-DeviceImages")
                    .AddRole("View-Maps")
                    .AddRole("View-Users")
                    .AddRole("View-OptionalFields")
                    .AddRole("View-DoorStatus")
                    .AddRole("View-InputStatus")
                    .AddRole("View-OutputStatus")
                    .AddRole("View-IOCBInputStatus")
                    .AddRole("View-IOCBOutputStatus")
                    .AddRole("View-FloorStatus")
                    .AddRole("View-PanelStatus")
                    .AddRole("View-ScheduleStatus")
                    .AddRole("View-IntrusionZoneStatus")
                    .AddRole("View-IntrusionPartitionStatus")
                    .AddRole("View-IntrusionAreaStatus")
                    .AddRole("View-OnlineTransactions")
                    .AddRole("View-SoftwareConnectionsStatus")
                    .AddRole("View-TransactionResponse")
                    .AddRole("View-AlarmWatch")
                    .AddRole("View-GatewayStatus")
                    .AddRole("View-EPlexOperation")
                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("ViewVisitorsOnly")
                    End If
                End With
                Dim root As Object = Permissions.Items.GetItemAt(0)
                RecursePermissionsXML(CType(root, XmlElement))
            End If
        Catch ex As Security.SecurityException
            Dim err As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)
            MessageBox.Show(ex.Message, err, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves View- and Edit- roles, plus both visitor roles for visitor accounts. No Add-, Delete-
    ''' or Can roles and no IsWebEnabled remain afterwards.
    ''' </summary>
    Private Sub EditAllButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles EditAllButton.Click
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Exit Sub
        End If
        Try
            If _principal IsNot Nothing Then
                RemoveAllRoles()
                With _principal
                    .AddRole("View-People")
                    .AddRole("View-Credentials")
                    .AddRole("View-OptionalFieldValues")
                    .AddRole("View-Visits")
                    .AddRole("View-Hardware")
                    .AddRole("View-Doors")
                    .AddRole("View-AuxiliaryOutputs")
                    .AddRole("View-Inputs")
                    .AddRole("View-IOCBs")
                    .AddRole("View-GlobalIOs")
                    .AddRole("View-Floors")
                    .AddRole("View-Cameras")
                    .AddRole("View-Zones")
                    .AddRole("View-Partitions")
                    .AddRole("View-Areas")
                    .AddRole("View-IntrusionUsers")
                    .AddRole("View-Gateways")
                    .AddRole("View-SiteInformation")
                    .AddRole("View-Priorities")
                    .AddRole("View-Sounds")
                    .AddRole("View-EventSettings")
                    .AddRole("View-Groups")
                    .AddRole("View-GroupAccessLevels")
                    .AddRole("View-TimeZones")
                    .AddRole("View-Holidays")
                    .AddRole("View-Present3")
                    .AddRole("View-DeviceImages")
                    .AddRole("View-Maps")
                    .AddRole("View-Users")
                    .AddRole("View-OptionalFields")
                    .AddRole("View-DoorStatus")
                    .AddRole("View-InputStatus")
                    .AddRole("View-OutputStatus")
                    .AddRole("View-IOCBInputStatus")
                    .AddRole("View-IOCBOutputStatus")
                    .AddRole("View-FloorStatus")
                    .AddRole("View-PanelStatus")
                    .AddRole("View-ScheduleStatus")
                    .AddRole("View-IntrusionZoneStatus")
                    .AddRole("View-IntrusionPartitionStatus")
                    .AddRole("View-IntrusionAreaStatus")
                    .AddRole("View-OnlineTransactions")
                    .AddRole("View-SoftwareConnectionsStatus")
                    .AddRole("View-TransactionResponse")
                    .AddRole("View-AlarmWatch")
                    .AddRole("View-GatewayStatus")
                    .AddRole("View-EPlexOperation")
                    .AddRole("Edit-People")
                    .AddRole("Edit-Credentials")
                    .AddRole("Edit-PersonPhotos")
                    .AddRole("Edit-OptionalFieldValues")
                    .AddRole("Edit-Visits")
                    .AddRole("Edit-Hardware")
                    .AddRole("Edit-Doors")
                    .AddRole("Edit-AuxiliaryOutputs")
                    .AddRole("Edit-Inputs")
                    .AddRole("Edit-IOCBs")
                    .AddRole("Edit-GlobalIOs")
                    .AddRole("Edit-Floors")
                    .AddRole("Edit-Cameras")
                    .AddRole("Edit-Zones")
                    .AddRole("Edit-Partitions")
                    .AddRole("Edit-Areas")
                    .AddRole("Edit-IntrusionUsers")
                    .AddRole("Edit-Gateways")
                    .AddRole("Edit-CardTemplates")
                    .AddRole("Edit-SiteInformation")
                    .AddRole("Edit-Priorities")
                    .AddRole("Edit-Sounds")
                    .AddRole("Edit-EventSettings")
                    .AddRole("Edit-Groups")
                    .AddRole("Edit-GroupAccessLevels")
                    .AddRole("Edit-TimeZones")
                    .AddRole("Edit-Holidays")
                    .AddRole("Edit-Present3")
                    .AddRole("Edit-Maps")
                    .AddRole("Edit-Users")
                    .AddRole("Edit-OptionalFields")
                    .AddRole("Edit-TransactionResponse")
                    .AddRole("Edit-AlarmWatch")
                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("ViewVisitorsOnly")
                    End If
                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("EditVisitorsOnly")
                    End If
                End With
                Dim root As Object = Permissions.Items.GetItemAt(0)
                RecursePermissionsXML(CType(root, XmlElement))
            End If
        Catch ex As Security.SecurityException
            Dim err As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)
            MessageBox.Show(ex.Message, err, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' After the clear, only Delete- roles are granted, so the account ends with no View- roles
    ''' except, on the operator's own account, View-Users and Edit-Users, which RemoveAllRoles
    ''' keeps.
    ''' </summary>
    Private Sub DeleteAllButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeleteAllButton.Click
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Exit Sub
        End If
        Try
            If _principal IsNot Nothing Then
                RemoveAllRoles()
                With _principal
                    .AddRole("Delete-People")
                    .AddRole("Delete-Credentials")
                    .AddRole("Delete-PersonPhotos")
                    .AddRole("Delete-Hardware")
                    .AddRole("Delete-Banks")
                    .AddRole("Delete-CardTemplates")
                    .AddRole("Delete-Priorities")
                    .AddRole("Delete-Sounds")
                    .AddRole("Delete-EventSettings")
                    .AddRole("Delete-TimeZones")
                    .AddRole("Delete-Holidays")
                    .AddRole("Delete-DeviceImages")
                    .AddRole("Delete-Maps")
                    .AddRole("Delete-Users")
                    .AddRole("Delete-OptionalFields")
                End With
                Dim root As Object = Permissions.Items.GetItemAt(0)
                RecursePermissionsXML(CType(root, XmlElement))
            End If
        Catch ex As Security.SecurityException
            Dim err As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)
            MessageBox.Show(ex.Message, err, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Add- roles are granted on top of whatever the account already holds. The checkbox refresh
    ''' runs even when no principal is loaded.
    ''' </summary>
    Private Sub AddAllButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddAllButton.Click
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Exit Sub
        End If
        Try
            If _principal IsNot Nothing Then
                With _principal
                    .AddRole("Add-People")
                    .AddRole("Add-Credentials")
                    .AddRole("Add-PersonPhotos")
                    .AddRole("Add-Visits")
                    .AddRole("Add-Hardware")
                    .AddRole("Add-Banks")
                    .AddRole("Add-CardTemplates")
                    .AddRole("Add-Priorities")
                    .AddRole("Add-Sounds")
                    .AddRole("Add-EventSettings")
                    .AddRole("Add-TimeZones")
                    .AddRole("Add-Holidays")
                    .AddRole("Add-DeviceImages")
                    .AddRole("Add-Maps")
                    .AddRole("Add-Users")
                    .AddRole("Add-OptionalFields")
                End With
            End If
            Dim root As Object = Permissions.Items.GetItemAt(0)
            RecursePermissionsXML(CType(root, XmlElement))
        Catch ex As Security.SecurityException
            Dim err As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)
            MessageBox.Show(ex.Message, err, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Only a signed-in Master or Administrator can open the set-password controls. The values are
    ''' set with SetCurrentValue, so a later UpdatePermissionBindings re-reads the bindings and can
    ''' hide the controls again.
    ''' </summary>
    Private Sub ChangeForgottenPassword_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChangeForgottenPassword.Click
        If Not (System.Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then
            Exit Sub
        End If
        SetPasswordControls.SetCurrentValue(VisibilityProperty, System.Windows.Visibility.Visible)
        UserNameControls.SetCurrentValue(IsEnabledProperty, False)
        ResetPasswordControls.SetCurrentValue(VisibilityProperty, System.Windows.Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Exits until the page is loaded, because the tree containers do not exist before then. The
    ''' IsWebEnabled row is found by XPath among Permission elements directly under the Permissions
    ''' root, using its label attribute.
    ''' </summary>
    Private Sub ChangingIdentityType(ByVal Type As Enums.IdentityType)
        If Not Me.IsLoaded Then Exit Sub
        Dim root As XmlElement = PermissionsGroupBox.FindResource("myPermissions").Document.DocumentElement
        If root IsNot Nothing Then
            Dim node As XmlElement = CType(root.SelectSingleNode("/Permissions/Permission[@label='IsWebEnabled']"), XmlElement)
            Dim parent As TreeViewItem = GetTreeViewItem(Permissions, node)
            If parent IsNot Nothing Then
                Dim header As DependencyObject = parent.Template.FindName("PART_Header", parent)
                If header IsNot Nothing AndAlso
                   VisualTreeHelper.GetChildrenCount(header) > 0 Then
                    Dim box As CheckBox = TryCast(VisualTreeHelper.GetChild(header, 0), CheckBox)
                    If box IsNot Nothing Then
                        Select Case Type
                            Case Enums.IdentityType.GoogleIdentity, Enums.IdentityType.YahooIdentity
                                ' Google and Yahoo identities cannot hold IsWebEnabled, so the
                                ' role is dropped and its checkbox disabled.
                                If _principal.IsInRole("IsWebEnabled") Then
                                    _principal.RemoveRole("IsWebEnabled")
                                End If
                                box.IsEnabled = False
                                If BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty).UpdateTarget()
                                End If
                                If BindingOperations.GetBindingExpressionBase(box, UIElement.IsEnabledProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(box, UIElement.IsEnabledProperty).UpdateTarget()
                                End If
                            Case Else
                                ' The box is enabled only for an operator allowed to edit this
                                ' account, except when the account is a Master and the operator an
                                ' Administrator. Without that permission, the box keeps its
                                ' current state.
                                If System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _principal.IsNew) Then
                                    If _principal.IsInRole("Master") AndAlso System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then
                                        box.IsEnabled = False
                                    Else
                                        box.IsEnabled = True
                                    End If
                                End If
                                If BindingOperations.GetBindingExpressionBase(box, UIElement.IsEnabledProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(box, UIElement.IsEnabledProperty).UpdateTarget()
                                End If
                        End Select
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub UserTypes_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If _principal IsNot Nothing Then
            ChangingUserType()
        End If
    End Sub

    Private Sub ChangingUserType()
        If Not Me.IsLoaded Then Exit Sub
        For Each permName In VisitorOnlyPermissions
            Dim root As XmlElement = PermissionsGroupBox.FindResource("myPermissions").Document.DocumentElement
            If root IsNot Nothing Then
                Dim node As XmlElement = CType(root.SelectSingleNode(String.Format("/Permissions/Permission[@label='{0}']", permName)), XmlElement)
                Dim parent As TreeViewItem = GetTreeViewItem(Permissions, node)
                If parent IsNot Nothing Then
                    Dim header As DependencyObject = parent.Template.FindName("PART_Header", parent)
                    If header IsNot Nothing AndAlso
                       VisualTreeHelper.GetChildrenCount(header) > 0 Then
                        Dim box As CheckBox = TryCast(VisualTreeHelper.GetChild(header, 0), CheckBox)
                        If box IsNot Nothing Then
                            If _principal.IsInRole("VisitorUser") Then
                                If System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _principal.IsNew) Then
                                    box.IsEnabled = True
                                End If
                                If BindingOperations.GetBindingExpressionBase(box, UIElement.IsEnabledProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(box, UIElement.IsEnabledProperty).UpdateTarget()
                                End If
                            Else
                                If _principal.IsInRole(permName) Then
                                    _principal.RemoveRole(permName)
                                End If
                                box.IsEnabled = False
                                If BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(box, ToggleButton.IsCheckedProperty).UpdateTarget()
                                End If
                                If BindingOperations.GetBindingExpressionBase(box, UIElement.IsEnabledProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(box, UIElement.IsEnabledProperty).UpdateTarget()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' In VB, comparing a String to Nothing with = is also true for an empty string. The start
    ''' value is therefore captured again while it is still empty.
    ''' </summary>
    Private Sub password_PasswordChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _startingPwValue = Nothing Then
            _startingPwValue = password.Password
        End If
        _pwChanged = True
    End Sub


    ''' <summary>
    ''' The source is read before ConfirmExit because a No answer there clears DataContext. A
    ''' Cancel, or a save that fails, leaves the page unchanged and skips the clone.
    ''' </summary>
    Private Sub CloneButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CloneButton.Click
        Dim source As ValvivioPrincipal = CType(DataContext, ValvivioPrincipal)
        If ConfirmExit() Then
            Try
                Dim cloned As ValvivioPrincipal = CType(CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals.Create(source), ValvivioPrincipal)
                ' Assigning DataContext runs OnDataContextChanged for the copy, which attaches the
                ' copy's PropertyChanged handler and gives it to the site view models before the
                ' bound states are re-read.
                DataContext = cloned
                UpdatePermissionBindings()
            Catch ex As Security.SecurityException
                MessageBox.Show(ex.Message, ResourceTools.LocalizationExtension.GetResource("ErrorPrompt", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim errMsg As String = ResourceTools.LocalizationExtension.GetResource("AddError", Nothing)
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Clone User Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(errMsg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The edited account is given or stripped of every site the operator is enrolled in, following
    ''' the checkbox. A failure on one site is ignored so the remaining sites are still processed.
    ''' </summary>
    Private Sub SelectAllAvailableSites_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SelectAllAvailableSites.Click
        If _principal IsNot Nothing AndAlso Not _principal.Equals(Threading.Thread.CurrentPrincipal) Then
            For Each s As Site In CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
                If CType(sender, CheckBox).IsChecked Then
                    Try
                        _principal.EnrolledSites.Add(s)
                    Catch ex As Exception
                    End Try
                Else
                    Try
                        _principal.EnrolledSites.Remove(s)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' After a single site changes, the select-all checkbox re-reads its IsChecked binding so it
    ''' reflects the new set.
    ''' </summary>
    Private Sub SiteSelectionChange_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim binding As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(SelectAllAvailableSites, CheckBox.IsCheckedProperty)
        If binding IsNot Nothing Then
            binding.UpdateTarget()
        End If
    End Sub

    Private Sub SiteSelectionChange_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
End Class

#Region " UserPage - VisitorOnly Permissions "

Partial Public Class UserPage

    ''' <summary>
    ''' Set when switching from ValvivioIdentity to GoogleIdentity or YahooIdentity, and read when
    ''' switching to another type, to put the recorded password markers back.
    ''' </summary>
    Private _hadValvivioPrincipalPasswordError As Boolean = False
    Private _hadValvivioPrincipalReenterPasswordError As Boolean = False
    ''' <summary>
    ''' Each name is both a role name and the label attribute of a Permission element directly under
    ''' the permissions root, which is how ChangingUserType finds its checkbox.
    ''' </summary>
    Private VisitorOnlyPermissions As New List(Of String)({"ViewVisitorsOnly", "EditVisitorsOnly"})

End Class
#End Region
