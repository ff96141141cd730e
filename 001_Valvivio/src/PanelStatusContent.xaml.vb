' Code-behind for a WPF control that lists the panels of the selected site in a Telerik grid and
' runs panel operations from it. A 10-second dispatcher timer refreshes the list and each panel's
' status and pending packages. A 1-second timer refreshes jumper settings while a settings submenu
' is open. The routed command handlers take the target panel from the DataContext of the element
' that raised the command, confirm with the user, call the panel, and map a SecurityException to a
' permission message while logging other failures. Disaster recovery can first request a database
' backup and poll its status through a System.Timers.Timer that writes the shared BackupStatus
' field.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Timers
Imports System.Threading
Imports System.Security.Principal
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports System.ComponentModel
Imports Valvivio.ResourceTools

Partial Public Class PanelStatusContent

    ' defining commands
    Public Shared ChangeStatusCommand As New RoutedCommand
    ''' <summary>
    ''' Shared, so every instance and the markup refer to one command object per action; the
    ''' role-based CanExecute handlers below decide when each is enabled.
    ''' </summary>
    Public Shared ClockSyncCommand As New RoutedCommand
    Public Shared DeletePendingPackagesCommand As New RoutedCommand
    Public Shared DRCommand As New RoutedCommand
    Public Shared UploadCommand As New RoutedCommand

    ''' <summary>
    ''' Set when a panel's settings submenu opens and cleared when it closes; the 1-second tick
    ''' refreshes only this panel.
    ''' </summary>
    Private CurrentJumperSettingsPanel As Panel
    Private PopupOpen As Boolean = False
    ''' <summary>
    ''' Shared between DR on the UI thread and dbTimer_Elapsed on a thread-pool thread: DR resets it
    ''' to 0 and waits while it is below 2, 2 counts as a completed backup, and anything above 2
    ''' (such as the 3 set on errors) counts as failed.
    ''' </summary>
    Private BackupStatus As Integer = 0
    
    ''' <summary>
    ''' A "1" in the WatchDog setting, read through VB's registry-backed GetSetting, shows the
    ''' full-upload button; any other value leaves its visibility as declared.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        If GetSetting("Valvivio Aurora", "WatchDog", "WatchDog") = "1" Then
            FullUploadAll.Visibility = Windows.Visibility.Visible
        End If


    End Sub

    ''' <summary>
    ''' Disposes the view model only when the DataContext is a PanelStatusViewModel; any other
    ''' DataContext is left alone.
    ''' </summary>
    Private Sub PanelStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

        Dim ViewModel = TryCast(DataContext, PanelStatusViewModel)
        If (ViewModel IsNot Nothing) Then ViewModel.Dispose()

    End Sub

#Region "Dispatchers"
    ''' <summary>
    ''' Created lazily and started on first access, so even reading the property in order to stop it
    ''' creates a running timer first. Ticks every 10 seconds on the dispatcher thread, so
    ''' RefreshDevices can touch controls directly.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDevices
                _refreshTimer.Interval = New TimeSpan(0, 0, 10)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property
    Private _refreshTimer As DispatcherTimer

    'For auto refreshing settings for panel. i.e. jumpers
    Private ReadOnly Property RefreshSettingsTimer As DispatcherTimer
        Get
            ' Unlike RefreshTimer, this one is created stopped; only SettingsOption_SubmenuOpened
            ' starts it, and SubmenuClosed stops it.
            If _refreshSettingsTimer Is Nothing Then
                _refreshSettingsTimer = New DispatcherTimer()
                AddHandler _refreshSettingsTimer.Tick, AddressOf AutoJumperRefresh
                _refreshSettingsTimer.Interval = New TimeSpan(0, 0, 1)

            End If
            Return _refreshSettingsTimer
        End Get
    End Property
    Private _refreshSettingsTimer As DispatcherTimer
#End Region

#Region "Refresh"
    ''' <summary>
    ''' DataContext is read late-bound for SelectedSite. With no site selected nothing is refreshed
    ''' and the timestamp is left unchanged. Otherwise the panel list is reloaded first, so status
    ''' and package checks run on the current set of panels, and the stamp shows the local time of
    ''' this refresh.
    ''' </summary>
    Private Sub RefreshDevices(sender As Object, e As EventArgs)

        Dim CurrentSite As Site = TryCast(DataContext.SelectedSite, Site)  ' the devices in your gridview are tied to the selected site
        If CurrentSite Is Nothing Then Exit Sub

        CurrentSite.Panels.Refresh(True, False)

        For Each pnl As Panel In CurrentSite.Panels
            pnl.RefreshStatus()
            pnl.Packages.Refresh(True)    'Check for pending packages
        Next
        TransactionRefreshDisplay.Text = GetResource("LastRefreshed") & Format(Now, "M/d/yyyy H:mm:ss tt")

    End Sub
    ''' <summary>
    ''' A new DataContext only restamps the label; it does not reload the panels.
    ''' </summary>
    Private Sub PanelGridView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles PanelGridView.DataContextChanged

        TransactionRefreshDisplay.Text = GetResource("LastRefreshed") & Format(Now, "M/d/yyyy H:mm:ss tt")

    End Sub
#End Region

#Region "Grid Events"
    ''' <summary>
    ''' Loads data at once instead of waiting 10 seconds for the first tick. The timer is started
    ''' here whether or not the Auto option is checked.
    ''' </summary>
    Private Sub PanelGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles PanelGridView.Loaded

        RefreshDevices(sender, e)
        RefreshTimer.Start()

    End Sub
    ''' <summary>
    ''' Walks up the visual tree from the clicked element to the enclosing GridViewCell; clicks
    ''' outside any cell, such as on a header or empty space, reach Nothing and are ignored. From
    ''' the cell it keeps walking to the GridViewRow and selects that row's item, so a right-click
    ''' also selects the row under the pointer.
    ''' </summary>
    Private Sub PanelGridView_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles PanelGridView.MouseRightButtonUp

        Dim obj As DependencyObject = CType(e.OriginalSource, DependencyObject)

        While obj IsNot Nothing AndAlso Not TypeOf obj Is GridViewCell
            obj = VisualTreeHelper.GetParent(obj)
        End While

        If obj Is Nothing Then Exit Sub

        If TypeOf obj Is GridViewCell Then
            Dim cell As GridViewCell = TryCast(obj, GridViewCell)
            cell.Focus()

            While obj IsNot Nothing AndAlso Not TypeOf obj Is GridViewRow
                obj = VisualTreeHelper.GetParent(obj)
            End While

            Dim row As GridViewRow = TryCast(obj, GridViewRow)
            PanelGridView.SelectedItem = row.DataContext
        End If
    End Sub
    ''' <summary>
    ''' Stops the periodic refresh while the grid is out of the tree; the Loaded handler starts it
    ''' again.
    ''' </summary>
    Private Sub PanelGridView_Unloaded(sender As Object, e As RoutedEventArgs) Handles PanelGridView.Unloaded

        RefreshTimer.Stop()

    End Sub
#End Region

#Region "Commands"
    ''' <summary>
    ''' Enables a command for principals in the Master or Administrator role of
    ''' Thread.CurrentPrincipal; everyone else sees it disabled.
    ''' </summary>
    Private Sub IsMasterAdminCommand_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)

        If System.Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub
    ''' <summary>
    ''' Stricter variant: only the Master role enables the command.
    ''' </summary>
    Private Sub IsMasterCommand_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)

        If System.Threading.Thread.CurrentPrincipal.IsInRole("Master") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ' ClockSyncCommand
    Private Sub ClockSyncCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        ' When the source's DataContext is not a Panel, TryCast yields Nothing and nothing
        ' happens. Permission failures name the operation in the message; any other failure shows
        ' a generic message and is not logged.
        Try
            Dim P As Panel = TryCast(e.OriginalSource.DataContext, Panel)
            If P IsNot Nothing Then
                P.SyncClock()
            End If
        Catch ex As System.Security.SecurityException
            Dim OpStr As String = GetResource("SyncClock")
            MessageBox.Show(String.Format(GetResource("NoPermission"), OpStr), OpStr, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
            MessageBox.Show(GetResource("CannotSyncClock"), GetResource("SyncClock"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' DeletePendingPackagesCommand
    Private Sub DeletePendingPackagesCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        ' Confirmation and error handling happen inside DeletePanelPackage.
        Dim P As Panel = TryCast(e.OriginalSource.DataContext, Panel)
        If P IsNot Nothing Then
            DeletePanelPackage(P)
        End If
    End Sub

    ' DRCommand
    Private Sub DRCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        ' The whole recovery dialogue, including the optional backup, runs inside DR.
        Dim P As Panel = TryCast(e.OriginalSource.DataContext, Panel)
        If P IsNot Nothing Then
            DR(P)
        End If
    End Sub

    ' UploadCommand
    Private Sub UploadCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim P As Panel = TryCast(e.OriginalSource.DataContext, Panel)
        ' A Nothing parameter converts to 0, and IsDefined then decides whether 0 is a real upload
        ' type; integers outside the enum are rejected the same way.
        Dim UploadType As Enums.UploadType = CType(e.Parameter, Enums.UploadType)
        If P IsNot Nothing AndAlso [Enum].IsDefined(GetType(Enums.UploadType), UploadType) Then
            PanelUpload(P, UploadType)
        End If
    End Sub

    ' ChangeStatusCommand
    Private Sub ChangeStatusCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim P As Panel = TryCast(e.OriginalSource.DataContext, Panel)
        ' The raw parameter is checked against PanelStatus before the cast, so an undefined value
        ' changes nothing.
        If P IsNot Nothing AndAlso [Enum].IsDefined(GetType(Enums.PanelStatus), e.Parameter) Then
            ChangeStatus(P, DirectCast(e.Parameter, Enums.PanelStatus))
        End If
    End Sub


#End Region

#Region "Widget Options"
    Private Sub Auto_Checked(sender As Object, e As RoutedEventArgs) Handles Auto.Checked
        ' Start auto refresh for devices list
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Refreshes once after stopping, so the list is current when automatic updates end.
    ''' </summary>
    Private Sub Auto_Unchecked(sender As Object, e As RoutedEventArgs) Handles Auto.Unchecked
        ' Unhook auto-refresh on devices list
        RefreshTimer.Stop()
        RefreshDevices(sender, e)
    End Sub

    Private Sub PanelStatusRefresh_Click(sender As Object, e As RoutedEventArgs) Handles PanelStatusRefresh.Click
        ' Refresh button pressed
        RefreshDevices(sender, e)
    End Sub

    ''' <summary>
    ''' ICU panels are skipped; for other panels the jumper settings are fetched on demand.
    ''' </summary>
    Private Sub GetJumpers(sender As Object, e As RoutedEventArgs)
        ' Get Jumpers button click
        Dim SelectedPanel As Panel = sender.DataContext
        If SelectedPanel IsNot Nothing AndAlso TypeOf SelectedPanel IsNot ICU Then
            SelectedPanel.RetrieveJumpersJumperSettings()
        End If
    End Sub

#Region "Auto Jumper Refresh"
    ''' <summary>
    ''' Runs every second while a settings submenu is open. After SubmenuClosed clears the field,
    ''' any later tick does nothing.
    ''' </summary>
    Private Sub AutoJumperRefresh(sender As Object, e As EventArgs)
        If CurrentJumperSettingsPanel IsNot Nothing AndAlso TypeOf CurrentJumperSettingsPanel IsNot ICU Then
            CurrentJumperSettingsPanel.RefreshJumperSettings()
        End If

    End Sub

    ''' <summary>
    ''' Remembers the panel, refreshes its jumpers at once, and then lets the 1-second timer keep
    ''' them current until the submenu closes. ICU panels never start the timer.
    ''' </summary>
    Private Sub SettingsOption_SubmenuOpened(sender As Object, e As RoutedEventArgs)
        Dim SelectedPanel As Panel = sender.DataContext
        If SelectedPanel IsNot Nothing AndAlso TypeOf SelectedPanel IsNot ICU Then
            CurrentJumperSettingsPanel = sender.DataContext
            SelectedPanel.RefreshJumperSettings()
            RefreshSettingsTimer.Start()
        End If
    End Sub

    Private Sub SettingsOption_SubmenuClosed(sender As Object, e As RoutedEventArgs)

        ' turn off the refreshing of the jumpers
        CurrentJumperSettingsPanel = Nothing
        RefreshSettingsTimer.Stop()
    End Sub

#End Region

#End Region

#Region "Full Upload All Panels"
    ''' <summary>
    ''' Checks the WatchDog setting again at click time, so the action is refused even if the button
    ''' became visible some other way. After a Yes it uploads credentials to each ACU and ECU panel
    ''' of the selected site in turn. The first exception ends the loop: earlier panels keep their
    ''' upload and later ones are not attempted.
    ''' </summary>
    Private Sub FullUploadAll_Click(sender As Object, e As RoutedEventArgs)
        ' This button is only visible if the WatchDog registry flag is set to 1
        Dim SelectedSite As Site = TryCast(DataContext.SelectedSite, Site)
        If SelectedSite Is Nothing Then Exit Sub

        If GetSetting("Valvivio Aurora", "WatchDog", "WatchDog") <> "1" Then
            Exit Sub
        End If

        Dim tt As String = ""
        ' The credentials-only upload name serves as the dialog caption and is also placed in the
        ' question text.
        Dim msg As String = Utils.GetEnumResource(Enums.UploadType.OnlyCredentials)
        If MessageBox.Show(String.Format(GetResource("UploadMsg"), Utils.GetEnumResource(Enums.UploadType.OnlyCredentials)), msg,
                           MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then

            Try
                For Each P As Panel In SelectedSite.Panels.Where(Function(x) TypeOf x Is ACU OrElse TypeOf x Is ECU)
                    P.PanelUpload(Enums.UploadType.OnlyCredentials)
                Next
            Catch ex As System.Security.SecurityException
                tt = String.Format(GetResource("NoPermission"), msg)
                MessageBox.Show(String.Format(GetResource("NoPermission"), msg), msg, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Catch ex As InvalidOperationException
                ' An InvalidOperationException shows its own message text as is, without logging.
                MessageBox.Show(ex.Message, "Upload Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Catch ex As Exception
                tt = String.Format(GetResource("UploadFailed"), Utils.GetEnumResource(Enums.UploadType.OnlyCredentials))
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Upload Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(tt, msg, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
        End If

    End Sub
#End Region

#Region "Delete Pending Packages"
    ''' <summary>
    ''' Only a Yes deletes the packages; No and Cancel both leave them in place. Permission errors
    ''' are shown, while other errors are logged and reported with the panel name.
    ''' </summary>
    Private Sub DeletePanelPackage(P As Panel)

        Dim tt As String = GetResource("DeleteServerPackagesTitle")
        Dim msg As String = GetResource("DeleteServerPackagesMsg")

        If MessageBox.Show(msg, tt, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then

            If P IsNot Nothing Then

                Try
                    P.DeletePanelServerPackages()
                Catch ex As System.Security.SecurityException
                    msg = String.Format(GetResource("NoPermission"), tt)
                    MessageBox.Show(msg, tt, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Catch ex As Exception
                    msg = String.Format(GetResource("DeleteServerPackagesFailed"), P.Name)
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Server Packages Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(msg, tt, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End Try

            End If


        End If

    End Sub
#End Region

#Region "Disaster Recovery"
    ''' <summary>
    ''' Runs in this order: confirm recovery, optionally back up the database, ask which data to
    ''' recover, delete pending server packages, then recover. A No or Cancel at the first question,
    ''' a failed backup, or a database exception ends it before anything is sent to the panel.
    ''' </summary>
    Private Sub DR(P As Panel)

        Dim tt As String = GetResource("DisasterRecovery")
        Dim msg As String = GetResource("DisasterRecoveryQuestion")

        If MessageBox.Show(msg, tt, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation) <> MessageBoxResult.Yes Then Exit Sub
 
        ' Should we force a manual database backup?
        Try
            Dim BackupMsg As String = GetResource("BackupBeforeDR")
            ' The backup question defaults to No. The Select handles only Yes, so No goes straight
            ' to the recovery options.
            Dim res As MessageBoxResult = MessageBox.Show(BackupMsg, tt,
                                                          MessageBoxButton.YesNo,
                                                          MessageBoxImage.Question,
                                                          MessageBoxResult.No)

            Select Case res
                Case MessageBoxResult.Yes
                    ' Does the user have the DR agent running?
                    If Agent.IsAgentRunning() <> Enums.ReturnStatus.Yes Then
                        ' With the agent not running, the user chooses between going on without a
                        ' backup (Yes) and abandoning the recovery (No).
                        BackupMsg = GetResource("DRAgentNotRunning")
                        res = MessageBox.Show(BackupMsg, tt,
                                              MessageBoxButton.YesNo,
                                              MessageBoxImage.Error)
                        If res = MessageBoxResult.No Then Exit Sub

                    Else
                        Using New WaitCursor()
                            ' Reset before the request so a 2 left from an earlier backup cannot
                            ' end this wait at once.
                            BackupStatus = 0
                            Agent.SetManualBackupToRun()
                            ' Polls the agent every 10 seconds on a thread-pool thread, so the
                            ' first status arrives no sooner than 10 seconds after the request.
                            Dim dbTimer = New System.Timers.Timer()
                            AddHandler dbTimer.Elapsed, AddressOf dbTimer_Elapsed
                            dbTimer.Interval = 10000    ' 10 seconds
                            dbTimer.Start()
                            Try
                                ' Wait until the manual backup finishes OR it times out
                                While Thread.VolatileRead(BackupStatus) < 2
                                    ' Blocks the UI thread in 100 ms sleeps until the timer writes
                                    ' 2 or more, so the window does not repaint meanwhile.
                                    ' VolatileRead forces a fresh read of the value written by the
                                    ' other thread on each pass. For example, a status of 1 keeps
                                    ' waiting, 2 ends with the completed message, and 3 ends with
                                    ' the failed message.
                                    Thread.Sleep(100)
                                End While
                                dbTimer.Stop()

                                ' Only exactly 2 counts as success; any higher value is reported
                                ' as a failure.
                                If BackupStatus = 2 Then
                                    BackupMsg = GetResource("DatabaseBackupCompleted")
                                Else
                                    BackupMsg = GetResource("DatabaseBackupFailed")
                                End If
                                MessageBox.Show(BackupMsg, tt,
                                                MessageBoxButton.OK,
                                                MessageBoxImage.Information)
                                ' A failed backup ends DR here, before any packages are deleted or
                                ' any recovery starts.
                                If BackupStatus <> 2 Then
                                    Exit Sub
                                End If
                            Catch ex As Exception
                                BackupMsg = GetResource("DatabaseBackupFailed")
                                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Manual Database Backup", Environment.NewLine, ex.ToString, ex.StackTrace))

                                MessageBox.Show(BackupMsg, tt,
                                                MessageBoxButton.OK,
                                                MessageBoxImage.Error)
                                ' An exception after the agent already reported 2 still lets
                                ' recovery go on; in any other case it stops.
                                If BackupStatus <> 2 Then
                                    Exit Sub
                                End If
                            Finally
                                ' Unhooks the handler on every exit path, including Exit Sub, so
                                ' later ticks stop reaching this instance.
                                RemoveHandler dbTimer.Elapsed, AddressOf dbTimer_Elapsed
                            End Try

                        End Using
                    End If

            End Select
        Catch ex As ValvivioDatabaseException
            ' Catches database exceptions from the agent calls outside the inner wait block; the
            ' recovery is abandoned.
            MessageBox.Show(ex.Message, tt,
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Exit Sub
        End Try

        ' Get recover options before recovering
        Dim RecoverFlags As Byte 'Jumpers automatically recovered in new firmware
        ' Do we want to recover credentials?
        If MessageBox.Show(GetResource("RecoverCredentials"), tt, MessageBoxButton.YesNo,
                           MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
            ' RecoverFlags starts at zero and each Yes toggles in the bits of one DRCode;
            ' answering No to both questions passes 0 to DisasterRecovery.
            RecoverFlags = RecoverFlags Xor Enums.DRCode.Credentials
        End If
        ' Do we want to recover schedules?
        If MessageBox.Show(GetResource("RecoverSchedules"), tt, MessageBoxButton.YesNo,
                           MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
            RecoverFlags = RecoverFlags Xor Enums.DRCode.Schedules
        End If

        ' Pending packages are deleted first so they cannot be installed over the recovered state.
        ' If that deletion throws, DisasterRecovery is never called.
        If P IsNot Nothing Then

            Try
                'Ensure pending panel packages will not get installed
                P.DeletePanelServerPackages()

                P.DisasterRecovery(RecoverFlags)
            Catch ex As System.Security.SecurityException
                msg = String.Format(GetResource("NoPermission"), tt)
                MessageBox.Show(msg, tt, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Catch ex As Exception
                msg = String.Format(GetResource("DisasterRecoveryFailed"), P.Name)
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Disaster Recovery Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(msg, tt, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try

        End If


    End Sub

    Public Sub dbTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        ' Runs on a thread-pool thread, not the UI thread. Only the BackupStatus field is touched
        ' here. The timer swallows what this throws, and an unreachable database reads as 0, so
        ' either one reports the backup failed (3), or the wait in DR would never end.
        Try
            BackupStatus = Agent.ManualBackupStatus()
            ' A lost database connection overrides whatever the agent reported, so the wait in DR
            ' always ends.
            If Not DAL.DbExtensions.DatabaseState.CanConnect Then BackupStatus = 3
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Manual Database Backup", Environment.NewLine, ex.ToString, ex.StackTrace))
            BackupStatus = 3
        End Try
    End Sub
#End Region

#Region "Panel Upload"
    ''' <summary>
    ''' Only a Yes performs the upload. The upload type's display name serves as the title, and it
    ''' is also used in the confirmation and failure messages.
    ''' </summary>
    Private Sub PanelUpload(P As Panel, UploadType As Enums.UploadType)

        Dim opTitle As String = Utils.GetEnumResource(UploadType)
        Dim msg As String = String.Format(GetResource("UploadMsg"), Utils.GetEnumResource(UploadType))
        If MessageBox.Show(msg, opTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
            Try
                P.PanelUpload(UploadType)
            Catch ex As System.Security.SecurityException
                msg = String.Format(GetResource("NoPermission"), opTitle)
                MessageBox.Show(msg, opTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Catch ex As InvalidOperationException
                ' An InvalidOperationException reports its own message text unchanged and is not
                ' logged.
                MessageBox.Show(ex.Message, "Upload Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Catch ex As Exception
                msg = String.Format(GetResource("UploadFailed"), Utils.GetEnumResource(UploadType), P.Name)
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Upload Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(msg, opTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
        End If

    End Sub

#End Region

#Region "Change Status"
    ''' <summary>
    ''' Unlike the other operations there is no confirmation here; the status is sent straight to
    ''' the panel. Permission errors show the caption, while other errors are logged and name the
    ''' panel.
    ''' </summary>
    Private Sub ChangeStatus(p As Panel, status As Enums.PanelStatus)

        Dim caption As String = GetResource("ChangeStatus")

        Dim err As String = String.Empty
        Try
            ' Change status through a direct connection
            p.ChangeStatusDirect(status)
        Catch ex As System.Security.SecurityException
            err = String.Format(GetResource("NoPermission"), caption)
            MessageBox.Show(String.Format(GetResource("NoPermission"), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        Catch ex As Exception
            err = String.Format(GetResource("FailedToChangeStatus"), p.Name)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Change Status From Widget Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(err, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Enables a command only for principals in the Edit-Hardware role.
    ''' </summary>
    Private Sub IsEditHardwareCommand_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)

        If System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Hardware") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub



End Class
