' Keeps the main window's captions, login message and status banners in step with the session,
' licensing and database state, and handles clicks on health indicators and Tools menu items. A
' culture change re-reads every caption and then re-checks the login message against the current
' thread principal. Connection-loss callbacks stop the principal's heartbeat, warn the user and
' end the process. State-change and restore callbacks move onto the window's dispatcher before
' they touch controls. Health panel clicks check a role on Thread.CurrentPrincipal before they
' navigate ContentFrame or open a modal report dialog, and ContentFrame cancels every navigation
' while the database cannot be reached.
Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Charting
Imports Telerik.Windows.Controls.Docking
Imports Telerik.Windows.Controls.Navigation

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Re-reads each localized caption from LocalizationExtension so the window shows the newly
    ''' selected language. It must run again after every culture switch because the captions are
    ''' assigned once here and are not bound.
    ''' </summary>
    Private Sub ChangeCultureForMainWindowItems()
        SaveButton.Content = LocalizationExtension.GetResource("Save", Nothing)
        ' BackButton is cast to ContentControl only to reach its Content property; the caption is
        ' set the same way as for the other buttons.
        CType(BackButton, System.Windows.Controls.ContentControl).Content = LocalizationExtension.GetResource("Back", Nothing)
        RefreshButton.Content = LocalizationExtension.GetResource("Refresh", Nothing)
        UserNamelbl.Content = LocalizationExtension.GetResource("UserName", Nothing)
        Passwordlbl.Content = LocalizationExtension.GetResource("Password", Nothing)
        NewPasswordlbl.Content = LocalizationExtension.GetResource("NewPassword", Nothing)
        ReenterPasswordlbl.Content = LocalizationExtension.GetResource("ReenterPassword", Nothing)
        HelpItem.Header = LocalizationExtension.GetResource("Help", Nothing)
        AuroraHelpItem.Header = LocalizationExtension.GetResource("AuroraHelp", Nothing)
        DemonstrationItem.Header = LocalizationExtension.GetResource("Demonstration", Nothing)
        AboutItem.Header = LocalizationExtension.GetResource("About", Nothing)
        ResetStatusWindowItem.Header = LocalizationExtension.GetResource("ResetStatusWindowPosition", Nothing)
        UserPreferencesItem.Header = LocalizationExtension.GetResource("UserPreferences", Nothing)
        LanguageOpts.Header = LocalizationExtension.GetResource("SwitchLanguage", Nothing)
        ToolsItem.Header = LocalizationExtension.GetResource("Tools", Nothing)
        ToolsNetworkConnItem.Header = LocalizationExtension.GetResource("NetworkConnections", Nothing)
        ToolsWindowServicesItem.Header = LocalizationExtension.GetResource("WindowServices", Nothing)
        ToolsDeviceManagerItem.Header = LocalizationExtension.GetResource("DeviceManager", Nothing)
        ToolsEventViewerItem.Header = LocalizationExtension.GetResource("WindowsEventViewer", Nothing)
        ToolsWindowsFirewallItem.Header = LocalizationExtension.GetResource("WindowsFirewall", Nothing)
        ToolsWindowsSysInfoItem.Header = LocalizationExtension.GetResource("WindowsSystemInformation", Nothing)
        QuitItem.Header = LocalizationExtension.GetResource("Quit", Nothing)

        HealthProblemsSoftwareRegistrationText.Text = CStr(LocalizationExtension.GetResource("SoftwareIsUnregistered", Nothing))

        ' Builds the trial banner from three parts joined by spaces. With TrialTimeLeft equal to
        ' 12, the text is the SoftwareIsUnregistered string, then 12, then the DaysLeft string.
        IsRegisteredInfo.Text = String.Format("{0} {1} {2}", LocalizationExtension.GetResource("SoftwareIsUnregistered", Nothing), SoftwareRegistration.TrialTimeLeft, LocalizationExtension.GetResource("DaysLeft", Nothing))

        ' Runs last so that any login error already on screen is shown again in the new language.
        UpdateFailedLoginText()
    End Sub

    ''' <summary>
    ''' Picks the login message from the thread principal. An authentication type of "FailedLogin"
    ''' means the user name or password was wrong. An invalid identity, or a valid identity flagged
    ''' for a password reset, asks for a new password.
    ''' </summary>
    Private Sub UpdateFailedLoginText()
        ' The order matters. An authenticated ValvivioPrincipal clears the message before the
        ' identity checks run. If no branch matches, the current text is kept.
        If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.Identity.IsAuthenticated = True Then
            LoginMessage.Text = String.Empty
        ElseIf Thread.CurrentPrincipal.Identity.AuthenticationType = "FailedLogin" Then
            LoginMessage.Text = CStr(LocalizationExtension.GetResource("UserNameOrPasswordIncorrect", Nothing))
        ElseIf TypeOf (Thread.CurrentPrincipal.Identity) Is ValvivioInvalidIdentity OrElse (TypeOf (Thread.CurrentPrincipal.Identity) Is ValvivioIdentity AndAlso CType(Thread.CurrentPrincipal.Identity, ValvivioIdentity).RequiresPasswordReset) Then
            LoginMessage.Text = CStr(LocalizationExtension.GetResource("NewPasswordRequired", Nothing))
        End If
    End Sub

    ''' <summary>
    ''' Clears the closed dialog's Content so the window no longer holds the page it was showing.
    ''' </summary>
    Private Sub ValvivioWindowClosed(ByVal sender As Object, ByVal e As EventArgs)
        Dim closedWindow As ValvivioDialogWindow = CType(sender, ValvivioDialogWindow)
        closedWindow.Content = Nothing

    End Sub

    ''' <summary>
    ''' Hides the unregistered banner and turns on the custom logo when the license includes it. The
    ''' menu bar is rebuilt only when fullSQLRegistered is True, so a trial registration keeps the
    ''' current menus.
    ''' </summary>
    Private Sub SoftwareWasRegistered(ByVal fullSQLRegistered As Boolean)
        IsRegisteredInfo.Visibility = Windows.Visibility.Hidden
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.CustomLogo) Then
            mainPage.ShowCustomLogo = True
        End If

        If fullSQLRegistered = True Then
            'The software was not just registered in trial version
            RebuildMenuBar()
        End If
    End Sub

    ''' <summary>
    ''' Uses Hidden rather than Collapsed, so the connection banner keeps its layout space and
    ''' nothing around it moves when it appears.
    ''' </summary>
    Private Sub ConnectionMessageVisibility(ByVal connectionLost As Boolean)
        If connectionLost = True Then
            DatabaseConnection.Visibility = Visibility.Visible
        Else
            DatabaseConnection.Visibility = Visibility.Hidden
        End If
    End Sub

#Region "Handles the database and software connection lost/restored events."
    ''' <summary>
    ''' Fired when the database connection is lost while the user is logged in.
    ''' </summary>
    ''' <remarks>Occurs on a seperate thread.</remarks>
    Public Sub DatabaseConnectionLost()
        ' The heartbeat is stopped before the modal message, so no more heartbeats are sent while
        ' the user reads it.
        If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            CType(Thread.CurrentPrincipal, ValvivioPrincipal).SoftwareConnection.StopHeartBeat()
        End If
        MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionLostAppEnd", Nothing)), CStr(LocalizationExtension.GetResource("SessionNoLongerValidPrompt", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)

        ' Only a ValvivioPrincipal is disposed and the process ended. With any other principal the
        ' app keeps running after the message.
        If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            ' The End statement stops the process at once; code after this call and pending
            ' dispatcher work do not run.
            CType(Thread.CurrentPrincipal, ValvivioPrincipal).Dispose()
            End
        End If
    End Sub

    ''' <summary>
    ''' Can be called from a background thread because it only queues work on the window's
    ''' dispatcher. Both items share Normal priority, so they run in the order they are queued.
    ''' </summary>
    Public Sub DatabaseConnectionRestored()
        Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub() ConnectionMessageVisibility(False)))
        Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(AddressOf RefreshContent)) 'Should be called after the ConnectionMessageVisibility, so create the sub as a seperate method.
    End Sub

    Private Sub DatabaseStateChangedHandler(ByVal sender As Object, ByVal e As Valvivio.DAL.DatabaseStateChangedEventArgs)
        ' When called off the UI thread, the handler posts itself back to the banner's dispatcher
        ' with the same sender and arguments, then returns. The second, UI-thread call takes the
        ' Else branch.
        If Not DatabaseConnection.Dispatcher.CheckAccess Then
            Me.DatabaseConnection.Dispatcher.BeginInvoke(New DatabaseStateChangedHandlerDelegate(AddressOf DatabaseStateChangedHandler), sender, e)
        Else
            ' Only KeyNotSet and ConnectionFailed change the banner; any other state leaves its
            ' visibility as it was.
            Select Case e.CurrentState
                Case Valvivio.DAL.DatabaseStateChangedEventArgs.DatabaseState.KeyNotSet
                    DatabaseConnection.Visibility = Visibility.Hidden
                Case Valvivio.DAL.DatabaseStateChangedEventArgs.DatabaseState.ConnectionFailed
                    DatabaseConnection.Visibility = Visibility.Visible
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Follows the same sequence as DatabaseConnectionLost: stop the heartbeat, show the message,
    ''' then dispose the ValvivioPrincipal and end the process. Only the message text differs.
    ''' </summary>
    Public Sub SoftwareConnectionNoLongerValid()
        If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            CType(Thread.CurrentPrincipal, ValvivioPrincipal).SoftwareConnection.StopHeartBeat()
        End If

        MessageBox.Show(CStr(LocalizationExtension.GetResource("SessionNoLongerValid", Nothing)), CStr(LocalizationExtension.GetResource("SessionNoLongerValidPrompt", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)

        If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            CType(Thread.CurrentPrincipal, ValvivioPrincipal).Dispose()
            End
        End If
    End Sub

#Region "Refresh content"
    Private Sub RefreshContent()
    End Sub
#End Region
#End Region

#Region "Health Stack Panel Clicks - all types behave the same but with different pages"
    ''' <summary>
    ''' Toggles the health popup only when at least one problem is present. The problems are
    ''' transaction problems, a missing or old backup, inactive panels, a panel connection limit, a
    ''' database size value of 7.5 or more, or unregistered basic software. With no problem present
    ''' the popup is forced closed, so a size of 7.4 with everything else healthy closes it, while
    ''' 7.5 toggles it.
    ''' </summary>
    Private Sub ClickableGlobe_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim hProblems As HealthProblems = CType(Me.FindResource("HealthProblems"), HealthProblems)
        If hProblems.TransactionsHealthProblem > 0 OrElse (Not hProblems.DatabaseBackupExists OrElse hProblems.BackupIsOld) OrElse hProblems.NumberOfInactivePanels > 0 OrElse hProblems.PanelConnectionLimit > 0 OrElse hProblems.DatabaseSizeHealthProblem >= 7.5 OrElse Not SoftwareRegistration.BasicSoftwareIsRegistered Then
            Popup.IsOpen = Not Popup.IsOpen
        Else
            Popup.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Checks the View-TransactionResponse role before navigating; otherwise it shows the
    ''' NoPermissionToView format with the page title filled into its placeholder.
    ''' </summary>
    Private Sub HealthProblemsTransactionsStackPanel_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Thread.CurrentPrincipal.IsInRole("View-TransactionResponse") Then
            ContentFrame.Navigate(transactionResponsePage)
        Else
            Dim title As String = LocalizationExtension.GetResource("TransactionResponse", Nothing)
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToView", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub HealthProblemsInactivePanelsStackPanel_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Sets InactivePanelsOnly before Initialize is called, so the site search starts already
        ' filtered to inactive panels.
        If Thread.CurrentPrincipal.IsInRole("View-Hardware") Then
            siteSearchPage.InactivePanelsOnly = True
            siteSearchPage.Initialize(hardwareSetup, ContentFrame)
        Else
            Dim title As String = LocalizationExtension.GetResource("HardwareSetup", Nothing)
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToView", Nothing), title), title)
        End If
    End Sub

    ''' <summary>
    ''' Opens the report viewer as a maximized modal dialog that blocks until closed. A
    ''' SecurityException from building or showing it becomes a permission message; any other
    ''' exception becomes a generic report error.
    ''' </summary>
    Private Sub NumberOfLowBatteries_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim reportViewerDialogue As New ValvivioDialogWindow()
            reportViewerDialogue.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            reportViewerDialogue.Content = New ReportViewerPage
            reportViewerDialogue.WindowStartupLocation = WindowStartupLocation.CenterOwner
            reportViewerDialogue.WindowState = WindowState.Maximized
            reportViewerDialogue.ShowDialog()
        Catch ex As Security.SecurityException
            Dim title As String = LocalizationExtension.GetResource("LowBatteryStatusReport", Nothing)
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("LowBatteryStatusReportError", Nothing)), CStr(LocalizationExtension.GetResource("LowBatteryStatusReport", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub HealthProblemsSoftwareRegistrationStackPanel_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' The page opens only for users in the Master role, as the menu's registration entry.
        If Thread.CurrentPrincipal.IsInRole("Master") Then
            ContentFrame.Navigate(softwareRegistrationPage)
            HideUpdateControls()
        Else
            Dim title As String = LocalizationExtension.GetResource("SoftwareRegistration", Nothing)
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToView", Nothing), title), title)
        End If
    End Sub

    ''' <summary>
    ''' Because this cancels every navigation of ContentFrame while CanConnect is False, Navigate
    ''' calls from the health panel handlers do nothing while the connection is down.
    ''' </summary>
    Private Sub ContentFrame_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles ContentFrame.Navigating
        If DAL.DbExtensions.DatabaseState.CanConnect = False Then
            e.Cancel = True 'Do not allow any navigation while there is no database connection
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Searches all open application windows for a dialog that hosts a StatusDock; if several
    ''' match, the last one found is used.
    ''' </summary>
    Private Sub ResetStatusWindowItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim statusWindow As ValvivioDialogWindow = Nothing
        For Each win As Object In Windows.Application.Current.Windows
            If TypeOf (win) Is ValvivioDialogWindow AndAlso TypeOf (win.Content) Is StatusDock Then
                statusWindow = CType(win, ValvivioDialogWindow)
            End If
        Next

        ' With no status window open, the saved layout is edited instead, so the window opens at
        ' the origin the next time it is restored.
        If statusWindow Is Nothing Then
            'Screen the board coordinates in the status window...
            Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            If principal IsNot Nothing AndAlso principal.Preferences.SerializedStatusLayout IsNot Nothing Then
                ' Replaces every leading pair of numbers after RestoreBounds=". For example,
                ' RestoreBounds="1920,300,800,600" becomes RestoreBounds="0,0,800,600", which
                ' keeps the stored size and moves only the position.
                Dim pattern As String = "RestoreBounds=""\d*,\d*"
                Dim replacement As String = "RestoreBounds=""0,0"
                Dim rgx As New Regex(pattern)

                ' The layout bytes are decoded and encoded again with Encoding.Default, so the
                ' rewritten text keeps the same encoding before SaveStatusLayout stores it.
                Dim result As String = System.Text.Encoding.Default.GetString(principal.Preferences.SerializedStatusLayout)
                Dim finalString As String = rgx.Replace(result, replacement)
                principal.Preferences.SerializedStatusLayout = System.Text.Encoding.Default.GetBytes(finalString)
                principal.Preferences.SaveStatusLayout()
            End If
        Else
            ' With a status window open, it is moved to the screen origin, restored if minimized,
            ' and brought to the front.
            statusWindow.Left = 0
            statusWindow.Top = 0
            If statusWindow.WindowState = WindowState.Minimized Then
                statusWindow.WindowState = WindowState.Normal
            End If
            statusWindow.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Opens the report viewer built with the False argument when the user has View-Hardware.
    ''' Without that role, the NoSpecificPermission format is filled with the ViewHardware string
    ''' and shown under the comms service title.
    ''' </summary>
    Private Sub PanelConnectionCount_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles PanelConnectionCount.MouseDown
        If Thread.CurrentPrincipal.IsInRole("View-Hardware") Then
            Dim reportViewerDialogue As New ValvivioDialogWindow()
            reportViewerDialogue.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            reportViewerDialogue.Content = New ReportViewerPage(False)
            reportViewerDialogue.WindowStartupLocation = WindowStartupLocation.CenterOwner
            reportViewerDialogue.WindowState = WindowState.Maximized
            reportViewerDialogue.ShowDialog()
        Else
            HelperFunctions.DisplayErrorMessage(String.Format(Utils.GetResource("NoSpecificPermission"), LocalizationExtension.GetResource("ViewHardware", Nothing)), LocalizationExtension.GetResource("HealthProblemCommsService", Nothing))
        End If
    End Sub

    ''' <summary>
    ''' Master users go to database maintenance; anyone else gets the InsufficientPermissions
    ''' message with the page title.
    ''' </summary>
    Private Sub HealthProblemsDatabaseSizeStackPanel_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") Then
            ContentFrame.Navigate(databaseMaintenanceSetup)
        Else
            Dim title As String = LocalizationExtension.GetResource("DatabaseMaintenance", Nothing)
            Dim message As String = String.Format(LocalizationExtension.GetResource("InsufficientPermissions", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Leads to the same maintenance page, and follows the same Master-only rule, as the database
    ''' size indicator.
    ''' </summary>
    Private Sub OldDatabaseBackupStackPanel_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") Then
            ContentFrame.Navigate(databaseMaintenanceSetup)
        Else
            Dim title As String = LocalizationExtension.GetResource("DatabaseMaintenance", Nothing)
            Dim message As String = String.Format(LocalizationExtension.GetResource("InsufficientPermissions", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

#Region "Set focus upon textboxes becoming visible"
    Private Sub NewPassword_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles NewPassword.IsVisibleChanged
        ' e.NewValue holds the new IsVisible value, so focus moves only when the box appears and
        ' nothing happens when it hides.
        If CBool(e.NewValue) Then
            NewPassword.Focus()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Handles the Preview event so that it runs before the Back button's own click handling;
    ''' setting e.Handled to True stops the navigation back.
    ''' </summary>
    Private Sub BackButton_PreviewMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim currentlyEditing As Boolean
        ' Leaving the registration page only records that it was shown; the Back action then goes
        ' ahead normally.
        If TypeOf (ContentFrame.Content) Is SoftwareRegistrationPage Then
            _registrationWasDisplayed = True
        ElseIf TypeOf (ContentFrame.Content) Is UserPage Then
            ' currentlyEditing starts as False and is passed to ConfirmExit. When the user
            ' confirms and it is then True, the frame steps back one page here.
            If Not CType(ContentFrame.Content, UserPage).ConfirmExit(currentlyEditing) Then
                e.Handled = True
            Else
                e.Handled = False
                If currentlyEditing Then
                    ContentFrame.NavigationService.GoBack()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the Network Connections control panel by file name. On failure it logs the
    ''' ErrorOpeningTool text, a blank line and the stack trace, then shows the same text to the
    ''' user.
    ''' </summary>
    Private Sub ToolsNetworkConnItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Process.Start("ncpa.cpl")
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{0}{2}", Environment.NewLine, LocalizationExtension.GetResource("ErrorOpeningTool", Nothing), ex.StackTrace))
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Services console, with the same logging and message on failure as the other Tools
    ''' items.
    ''' </summary>
    Private Sub ToolsWindowServicesItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Process.Start("services.msc")
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{0}{2}", Environment.NewLine, LocalizationExtension.GetResource("ErrorOpeningTool", Nothing), ex.StackTrace))
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens Device Manager; a failure is handled the same way as for Network Connections.
    ''' </summary>
    Private Sub ToolsDeviceManagerItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Process.Start("devmgmt.msc")
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{0}{2}", Environment.NewLine, LocalizationExtension.GetResource("ErrorOpeningTool", Nothing), ex.StackTrace))
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens Event Viewer; only the exception's stack trace is logged, not its message.
    ''' </summary>
    Private Sub ToolsEventViewerItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Process.Start("eventvwr.msc")
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{0}{2}", Environment.NewLine, LocalizationExtension.GetResource("ErrorOpeningTool", Nothing), ex.StackTrace))
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Windows Firewall control panel, with the same failure handling as the other Tools
    ''' items.
    ''' </summary>
    Private Sub ToolsWindowsFirewallItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Process.Start("firewall.cpl")
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{0}{2}", Environment.NewLine, LocalizationExtension.GetResource("ErrorOpeningTool", Nothing), ex.StackTrace))
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
