' Handles sign-in, sign-out and keyboard shortcuts for the main window, plus a one-time firmware
' notice and a menu click that opens the dealer website. LoginButton_Click either signs in or
' changes a password. On an authenticated principal it starts the connection heartbeat, hooks its
' invalid-connection event, rebuilds the menu and navigates home. LogoutButton_Click undoes those
' steps in reverse and disposes the principal. Both handlers refresh the view model and
' working-sites manager through CheckUserLoggedIn, so those read whatever Thread.CurrentPrincipal
' holds at that moment.
Imports Valvivio.Engine
Imports Valvivio.ResourceTools


Imports System
Imports System.IO.Ports
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml.XPath

Partial Public Class MainWindow
    Inherits Window

#Region "Event Handlers"

    Private Sub LoginButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles LoginButton.Click
        ' The re-enter box counts only while it is visible; then it must match the new password
        ' exactly, or nothing is attempted and a warning is shown.
        If Not ReenterPassword.IsVisible OrElse ReenterPassword.Password.Equals(NewPassword.Password) Then
            Try
                Using New WaitCursor
                    ' A collapsed new-password panel means a plain sign-in; when it is shown, the
                    ' same button changes the password of the named user instead.
                    If CType(NewPassword.Parent, FrameworkElement).Visibility = System.Windows.Visibility.Collapsed Then
                        _user = ValvivioPrincipal.Login(UserName.Text, UserPassword.Password)
                    Else
                        ' A failed change clears all four boxes. A successful change does not
                        ' assign _user, so the steps below run with whatever _user already held.
                        If Not ValvivioPrincipal.ChangeLoggedInUserPassword(UserName.Text, UserPassword.Password, NewPassword.Password) Then
                            UserName.Clear()
                            UserPassword.Clear()
                            NewPassword.Clear()
                            ReenterPassword.Clear()
                        End If
                    End If
                End Using

                ' Even after a sign-in that succeeded, a database that cannot be reached ends the
                ' program; End stops the process at once without normal shutdown.
                If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                    MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    End
                End If
            Catch ex As System.Data.Common.DbException
                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            Catch ex As FailedLoginAttemptsExceededException
                MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            Catch ex As ValidationException
                ' Validation and password-complexity problems only warn and leave the program
                ' running, so the user can retry; the other caught errors end it.
                MessageBox.Show(ex.ValidationResult.ErrorMessage, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Catch ex As NoLicensesAvailableException
                MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            Catch ex As PasswordComplexityException
                MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseVersionException
                MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            End Try
        Else
            MessageBox.Show(CStr(LocalizationExtension.GetResource("PasswordDoesNotMatch", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
        ' This runs after every attempt, including a mismatch or a caught exception, so _user is
        ' republished unchanged when no new Login result arrived.
        Thread.CurrentPrincipal = _user
        ' An empty property name tells WPF bindings that every property of the window may have
        ' changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
        If Not _user Is Nothing AndAlso TypeOf _user Is ValvivioPrincipal AndAlso _user.Identity.IsAuthenticated Then
            ' This heartbeat and event handler are paired with the StopHeartBeat and RemoveHandler
            ' calls in LogoutButton_Click.
            CType(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
            AddHandler CType(_user, ValvivioPrincipal).SoftwareConnection.ConnectionNoLongerValid, AddressOf Me.SoftwareConnectionNoLongerValid
            RebuildMenuBar()

            ' reset view
            UserName.Clear()
            UserPassword.Clear()
            NewPassword.Clear()
            ReenterPassword.Clear()

            ' Forces the working-sites image to read its bound source again now that a new
            ' principal is current.
            Dim binding As System.Windows.Data.BindingExpression = WorkingSitesCountImage.GetBindingExpression(Image.SourceProperty)
            binding.UpdateTarget()
        End If

        MainDockPanel.DataContext = Nothing

        If Thread.CurrentPrincipal.Equals(Nothing) Then
        Else
            MainDockPanel.DataContext = Thread.CurrentPrincipal
        End If

        If SoftwareRegistration.DatabaseTypeIsValid AndAlso TypeOf _user Is ValvivioPrincipal AndAlso CType(_user, ValvivioPrincipal).Identity.IsAuthenticated Then
            Dim viewModel As MainWindowVM = TryCast(sender.FindResource("MainWindowVM"), MainWindowVM)
            If Not viewModel Is Nothing Then
                ' Applies the user's stored culture only if the language was not already switched
                ' by hand in this session and preferences exist.
                If viewModel.LanguageHasBeenChanged = False AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences Is Nothing Then
                    viewModel.CurrentCulture = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreferredCulture
                End If
            End If

            HealthProblemsTimer.Start()

            ' Called only here, after the authentication check, which CheckFirmware relies on when
            ' it casts the current principal.
            CheckFirmware()
        End If
        ' These refreshes run whether or not sign-in succeeded, so the view models also see failed
        ' or unchanged states.
        CType(FindResource("MainWindowVM"), MainWindowVM).CheckUserLoggedIn()
        CurrentWorkingSitesManager.CheckUserLoggedIn()
        UpdateFailedLoginText()
        If Not _user Is Nothing AndAlso TypeOf _user Is ValvivioPrincipal AndAlso _user.Identity.IsAuthenticated Then
            ' With forced working sites, the user's site list starts empty and the navigation
            ' history is cleared before going home.
            If Not ApplicationSettings.AppSettings Is Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites Then
                SetupForceWorkingSites()
                CType(_user, ValvivioPrincipal).Sites.Reset(New System.Collections.Generic.List(Of Site))
                ClearHistory()
            End If
            NavigateHome(False)
        End If
    End Sub

    ''' <summary>
    ''' Enter in the user name or a password box signs in as the Login button does.
    ''' </summary>
    Private Sub LoginBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles UserName.KeyDown, UserPassword.KeyDown, NewPassword.KeyDown, ReenterPassword.KeyDown
        If e.Key <> Key.Enter Then Exit Sub
        e.Handled = True
        ' Passes LoginButton rather than the text box as sender, because LoginButton_Click looks
        ' up MainWindowVM through sender.FindResource.
        LoginButton_Click(LoginButton, e)
    End Sub

    ''' <summary>
    ''' Ends the session as the program's own exits do (DatabaseConnectionLost,
    ''' SoftwareConnectionNoLongerValid) but keeps the program open: the page shown may ask to save
    ''' first; the heartbeat stops and the principal is disposed; the working sites, the menu and the
    ''' session's pages and status windows go; the login panel waits for the next user.
    ''' </summary>
    Private Sub LogoutButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles LogoutButton.Click
        Dim principal As ValvivioPrincipal = TryCast(_user, ValvivioPrincipal)
        ' Nothing happens when no one is signed in or the page shown refuses to be left.
        If principal Is Nothing OrElse Not CanExitToMainPage() Then Exit Sub

        If _healthProblemsTimer IsNot Nothing Then _healthProblemsTimer.Stop()
        If principal.SoftwareConnection IsNot Nothing Then
            RemoveHandler principal.SoftwareConnection.ConnectionNoLongerValid, AddressOf SoftwareConnectionNoLongerValid
            principal.SoftwareConnection.StopHeartBeat()
        End If
        For Each w In Application.Current.Windows
            If TypeOf w Is ValvivioDialogWindow AndAlso TypeOf w.Content Is StatusDock Then CType(w, ValvivioDialogWindow).Close()
        Next

        ' From here on no one is signed in, as at a start without a login.
        _user = Nothing
        ' A GenericIdentity with an empty name reports IsAuthenticated as False, so bindings and
        ' checks treat the window as signed out.
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(String.Empty), New String() {})
        ' The view models are updated before principal.Dispose, while the old principal still
        ' exists but is no longer current.
        CType(FindResource("MainWindowVM"), MainWindowVM).CheckUserLoggedIn()
        CurrentWorkingSitesManager.CheckUserLoggedIn()
        principal.Dispose()

        ' Unhooking MenuChanged keeps the old menu object from rebuilding the menu bar for the
        ' next session.
        If _bubbleBar IsNot Nothing Then RemoveHandler _bubbleBar.MenuChanged, AddressOf RebuildMenuBar
        _bubbleBar = Nothing
        BubbleBarMenu.ItemsSource = Nothing
        RefreshBannerText()
        ClearAllPages()
        _forceWorkingSites = Nothing
        ContentFrame.Navigate(mainPage)
        ' As NavigateHome does: let the navigation finish, then drop the session's history.
        Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Input, Sub()
                                                                             End Sub)
        ' Runs after the Input-priority pump, so the navigation to mainPage is processed before
        ' the history is dropped.
        ClearHistory()

        MainDockPanel.DataContext = Thread.CurrentPrincipal
        UserName.Clear()
        UserPassword.Clear()
        NewPassword.Clear()
        ReenterPassword.Clear()
        LoginMessage.Text = String.Empty
        UserName.Focus()
    End Sub

    ''' <summary>
    ''' Ctrl+H goes home (once the page shown may be left), Ctrl+S saves and Ctrl+R refreshes the
    ''' page shown as the Save and Refresh buttons do, while the button shows.
    ''' </summary>
    Private Sub MainWindow_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Modifiers must be exactly Control; Ctrl+Shift+S, for example, falls through and is not
        ' handled.
        If Keyboard.Modifiers <> ModifierKeys.Control Then Exit Sub
        Select Case e.Key
            Case Key.H
                If CanExitToMainPage() Then NavigateHome()
            Case Key.S
                If SaveButton.IsVisible Then SaveButton_Click(SaveButton, e)
            Case Key.R
                If RefreshButton.IsVisible Then RefreshButton_Click(RefreshButton, e)
            Case Else
                Exit Sub
        End Select
        ' Marked handled for H, S and R even when the page could not be left or the button was
        ' hidden.
        e.Handled = True
    End Sub

    Private Sub CheckFirmware()
        ' The notice appears once per Windows user: after the value below is written, this check
        ' always finds it and skips the scan.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Valvivio Aurora", "OldFirmwareCheck", Nothing) Is Nothing Then
            Dim report As New System.Text.StringBuilder
            ' Each site's count of affected credentials adds one line, so a site with 0 adds
            ' nothing.
            For Each s As Site In CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                Dim numCreds As Integer = s.CredentialsAffectedByOldFirmware()
                If numCreds > 0 Then
                    report.AppendLine(String.Format(LocalizationExtension.GetResource("CredentialsAffectedByOldFirmware", Nothing), s.Name, numCreds))
                End If
            Next
            ' An empty report shows no message box but still records the check below.
            If report.ToString.Length > 0 Then
                ' The warning text takes the report as {0} and a line break as {1}.
                MessageBox.Show(String.Format(LocalizationExtension.GetResource("OldFirmwareWarning", Nothing), report.ToString, System.Environment.NewLine), CStr(LocalizationExtension.GetResource("OldFirmware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
            My.Computer.Registry.CurrentUser.CreateSubKey("Valvivio Aurora").Close()
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Valvivio Aurora", "OldFirmwareCheck", "1")
        End If
    End Sub

    Private Sub BubbleBarMenu_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles BubbleBarMenu.PreviewMouseDown
        ' Any press on the menu clears the highlighted feature text, whatever item is hit.
        HighlightedItemFeature.Text = ""
        HighlightedItemDetails.Text = ""
        ' Only an item whose Details is "Enterprise" opens the dealer website; other items only
        ' get the cleared texts.
        If e.OriginalSource.datacontext.GetType = GetType(BubbleBarMenuItem) AndAlso e.OriginalSource.datacontext.Details = "Enterprise" Then
            ' Open dealer website
            Try
                ' An empty dealer website shows an error instead of starting a process; any
                ' exception raised while opening it is dropped by the empty Catch.
                If (CType(SoftwareRegistration.DealerContact, ApplicationContact).WebSite <> "") Then
                    Process.Start(CType(SoftwareRegistration.DealerContact, ApplicationContact).WebSite)
                Else
                    HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("EntrpriseDealerWebsiteInfoMissing", Nothing)), FileAttributes.AssemblyTitle)
                End If
            Catch
            End Try
        End If
    End Sub

#End Region
End Class
