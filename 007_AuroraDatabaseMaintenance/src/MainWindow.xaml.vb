' Runs a WPF window that logs a user in and then runs maintenance jobs on the database through one
' DatabaseMaintenance instance. The constructor either logs in automatically or leaves the login
' controls for LoginButton_Click. Both paths go through CheckUser, which requires the "Master"
' role, starts the principal's heartbeat and enables the buttons. Each button handler calls a
' dbMaintenance method under a WaitCursor and reports the outcome in a message box. Restore and
' the SQL Server upgrade stop the heartbeat while they run. currentUser tracks a database login
' created for the upgrade, which is removed when the upgrade process exits or the window unloads.
Imports Valvivio
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Principal
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Class MainWindow
    ''' <summary>
    ''' Set by either login path, and cast to ValvivioPrincipal by CheckUser, restore and the SQL
    ''' upgrade handlers.
    ''' </summary>
    Private _user As IPrincipal
    ''' <summary>
    ''' Created in the constructor after the login attempt. Every button handler and the Unloaded
    ''' handler rely on it.
    ''' </summary>
    Private dbMaintenance As DatabaseMaintenance
    Private appTitle As String
    ''' <summary>
    ''' Holds the Windows account name written by IsUserAdministrator. It is non-empty only while a
    ''' database login added for the SQL upgrade may still exist.
    ''' </summary>
    Private currentUser As String = [String].Empty
    ''' <summary>
    ''' Filled from the location reported by the last successful backup and opened by
    ''' BackupPathButton_Click.
    ''' </summary>
    Private lastBackupLocation As String = [String].Empty
    ''' <summary>
    ''' WithEvents lets SQLUpgradeProcess_Exited handle the Exited event of whichever process is
    ''' assigned here.
    ''' </summary>
    Private WithEvents SQLUpgradeProcess As Process

    ''' <summary>
    ''' Performs the startup checks. Any fatal condition shows a message and calls End, which stops
    ''' the process at once, so the window never appears in that case.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ButtonsGrid.IsEnabled = False
        ' Both controls stay disabled until CheckUser succeeds, so no maintenance action can run
        ' before a permitted login.
        FullSQLButton.IsEnabled = False

        appTitle = Valvivio.FileAttributes.AssemblyTitle
        Title = String.Format("{0} - Version {1}", appTitle,
                              System.Reflection.Assembly.GetExecutingAssembly().GetName().Version)

        ' Handling Paste with a handler that only marks the event handled stops text from being
        ' pasted into the password box. The binding is cleared on unload.
        Me.UserPassword.CommandBindings.Add(New CommandBinding(ApplicationCommands.Paste, AddressOf OnCancelPasteCommand))

        'Check to see if not using the SQL login screen
        If Not Environment.GetCommandLineArgs().Contains("valvivioAccountsOnly") Then

            Try
                Using New WaitCursor
                    ' The parameterless Login runs under a wait cursor. If it returns Nothing, no
                    ' exception ends the process, the buttons stay disabled and the login controls
                    ' remain for a manual login.
                    _user = ValvivioPrincipal.Login()
                End Using
                ' A successful login is still rejected when the database state reports it cannot
                ' connect.
                If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                    MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    End
                End If
            Catch ex As Common.DbException
                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            Catch ex As ValvivioClientOutOfDateException
                MessageBox.Show(String.Format(Utils.GetResource("ClientOutOfDateMessage"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            Catch ex As NoLicensesAvailableException
                MessageBox.Show(ex.Message, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            Catch ex As ValvivioDatabaseVersionException
                MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            End Try

            ' Assigned even when _user is Nothing. Only a non-null principal is made the domain's
            ' default thread principal and checked for its role.
            Thread.CurrentPrincipal = _user
            If _user IsNot Nothing Then
                AppDomain.CurrentDomain.SetThreadPrincipal(Thread.CurrentPrincipal)
                CheckUser()
            End If
        End If
        ' Built on both the automatic and manual login paths, because the local-server check below
        ' runs before any manual login.
        dbMaintenance = New DatabaseMaintenance

        Try
            ' A server that is not local ends the application. Errors from these checks are only
            ' shown, and startup continues.
            If Not dbMaintenance.IsLocalServer() Then
                MessageBox.Show(String.Format(Utils.GetResource("LocalServerWarning"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            End If

            ' The upgrade button appears only when the "FullSQL" license is present and the server
            ' is SQL Server Express. Even then it stays disabled until CheckUser.
            If (SoftwareRegistration.IsLicensedFor("FullSQL")) AndAlso dbMaintenance.IsSQLServerExpress Then
                FullSQLButton.Visibility = Visibility.Visible
            End If

        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try

    End Sub

    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
        ' The button that opens the backup folder stays hidden until Backup succeeds.
        BackupPathButton.Visibility = Visibility.Hidden
        UserName.Focus()
    End Sub

    Private Sub MainWindow_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Unloaded
        UserPassword.CommandBindings.Clear()
        ' currentUser stays empty unless the upgrade created a login that has not yet been
        ' removed, so a login removal is attempted only in that case.
        If currentUser.Length > 0 Then
            ' Runs when the window unloads while an upgrade login is still outstanding, for
            ' example when the window closes before the upgrade process exits.
            If Not dbMaintenance.RemoveDatabaseUser(currentUser) Then
                MessageBox.Show("Failed to remove login", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Attached only to the password box's Paste binding. Marking the command handled suppresses
    ''' the paste.
    ''' </summary>
    Private Sub OnCancelPasteCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Manual login with the typed credentials. Every listed exception ends the process.
    ''' FailedLoginAttemptsExceededException is handled only on this path.
    ''' </summary>
    Private Sub LoginButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles LoginButton.Click
        Try
            Using New WaitCursor
                _user = ValvivioPrincipal.Login(UserName.Text, UserPassword.Password)
            End Using
            If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            End If
        Catch ex As Common.DbException
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End
        Catch ex As ValvivioClientOutOfDateException
            MessageBox.Show(String.Format(Utils.GetResource("ClientOutOfDateMessage"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End
        Catch ex As FailedLoginAttemptsExceededException
            MessageBox.Show(String.Format(Utils.GetResource("FailedLoginAttemptsExceeded"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End
        Catch ex As NoLicensesAvailableException
            MessageBox.Show(ex.Message, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End
        Catch ex As ValvivioDatabaseVersionException
            MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End
        End Try

        Thread.CurrentPrincipal = _user
        ' CheckUser casts with TryCast, so only an authenticated ValvivioPrincipal reaches it. A
        ' failed login that raises no exception leaves the typed name and password in place for
        ' another try.
        If Not _user Is Nothing AndAlso TypeOf _user Is ValvivioPrincipal AndAlso _user.Identity.IsAuthenticated Then
            ' The fields are cleared only after an authenticated login, just before CheckUser
            ' hides the login controls.
            UserName.Clear()
            UserPassword.Clear()
            CheckUser()
        End If

        'Reset Principal
        RootGrid.DataContext = Nothing
        RootGrid.DataContext = Thread.CurrentPrincipal
    End Sub

    ''' <summary>
    ''' Shared by both login paths. A user without the "Master" role gets their principal disposed
    ''' and the process ends. Otherwise the heartbeat starts, the login controls collapse and the
    ''' buttons are enabled.
    ''' </summary>
    Private Sub CheckUser()

        Const role As String = "Master"
        If Not TryCast(_user, ValvivioPrincipal).IsInRole(role) Then
            MessageBox.Show(String.Format(Utils.GetResource("NoPermissionToRun"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            TryCast(_user, ValvivioPrincipal).Dispose()
            End
        End If
        TryCast(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
        LoginControls.Visibility = Visibility.Collapsed
        ButtonsGrid.IsEnabled = True
        FullSQLButton.IsEnabled = True
    End Sub

#Region "Button Events"

    ''' <summary>
    ''' Clears the previous path label, asks before overwriting an existing backup file, and then
    ''' runs the backup. The backup reports its folder and file name back through the two variables
    ''' passed to it.
    ''' </summary>
    Private Sub Backup()

        BackupPathLabel.Content = String.Empty

        Dim caption = [String].Concat(appTitle, " - ", Utils.GetResource("BackupDatabase"))
        Try
            ' A ValvivioDatabaseException from the existence check ends the backup before it
            ' starts.
            If dbMaintenance.BackupFileExists AndAlso MessageBox.Show(Utils.GetResource("FileAlreadyExistOverwriteIt"), caption, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then Return
        Catch ex As ValvivioDatabaseException
            MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try

        Dim backupLocation As String = [String].Empty
        Dim backupFilename As String = [String].Empty
        Try
            Using New WaitCursor

                dbMaintenance.Backup(backupLocation, backupFilename, True)
                ' Kept so that BackupPathButton can open this folder later.
                lastBackupLocation = backupLocation

                MessageBox.Show(Utils.GetResource("DatabaseBackupCompleted"), caption, MessageBoxButton.OK, MessageBoxImage.Information)

                ' The resource format receives the folder as {0} and the file name as {1}.
                BackupPathLabel.Content = String.Format(Utils.GetResource("BackupFile"), backupLocation, backupFilename)

                BackupPathButton.Visibility = Visibility.Visible
            End Using
        Catch ex As ValvivioDatabaseException
            ' A failed backup leaves the label empty and the path button as it was.
            MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub BackupButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BackupButton.Click
        Backup()
    End Sub

    ''' <summary>
    ''' Restores from a chosen .kad file after other connections are closed. A successful restore
    ''' ends the application.
    ''' </summary>
    Private Sub RestoreButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RestoreButton.Click
        Dim caption = appTitle + " - " + Utils.GetResource("RestoreBackup")
        Dim restored As Boolean = False
        Dim restoreFile As String = [String].Empty
        Try
            Dim restoreFileDialog As New OpenFileDialog() With {
                    .FileName = "Aurora Database Backup File",
                    .DefaultExt = ".kad",
                    .Filter = "Aurora Database Backup File (*.kad)|*.kad",
                    .FilterIndex = 0,
                    .Multiselect = False}

            Dim result = restoreFileDialog.ShowDialog()
            ' ShowDialog returns a nullable Boolean. A cancelled dialog yields False and returns
            ' without restoring.
            If result Then
                restoreFile = restoreFileDialog.FileName
                ' The extension is compared without regard to case, so "Backup.KAD" is accepted.
                ' Any other extension shows an error and stops.
                If Not [String].Equals(Path.GetExtension(restoreFile), ".kad", StringComparison.OrdinalIgnoreCase) Then
                    MessageBox.Show(Utils.GetResource("SelectDatabaseRestoreFile"), caption, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                If [String].IsNullOrWhiteSpace(restoreFile) Then
                    Return
                End If
            Else
                Return
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Dim result1 = MessageBoxResult.Yes

        ' Returns a description of other software connections, excluding this user's own under
        ' this title. An empty string means nothing else is connected, so the confirmation prompt
        ' is skipped.
        Dim connections As String = SoftwareConnection.GetSoftwareConnections(CType(_user, ValvivioPrincipal).ID, appTitle)
        If connections <> String.Empty Then
            connections += String.Format(Utils.GetResource("RestoreCloseConnectionsMessage"))
            result1 = MessageBox.Show(connections, appTitle, MessageBoxButton.YesNo, MessageBoxImage.Error)
        End If

        ' Choosing No on the connections prompt cancels the restore before the heartbeat is
        ' touched.
        If result1 <> MessageBoxResult.Yes Then
            Return
        End If

        Using New WaitCursor
            Try

                ' The heartbeat is stopped before the restore begins.
                TryCast(_user, ValvivioPrincipal).SoftwareConnection.StopHeartBeat()
                ' A False result is reported as a tampered backup rather than as an exception.
                restored = dbMaintenance.Restore(restoreFile)

                If restored Then
                    MessageBox.Show(String.Format(Utils.GetResource("DatabaseRestoreCompletedMessage"), appTitle), caption, MessageBoxButton.OK, MessageBoxImage.Information)
                    End
                Else
                    MessageBox.Show(Utils.GetResource("DatabaseBackupTampered"), caption,
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            Catch ex As ValvivioDatabaseException
                MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
            ' This is reached after a failed restore or a ValvivioDatabaseException, so the
            ' heartbeat stopped above resumes. A successful restore ends the process before this
            ' line.
            TryCast(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
        End Using
    End Sub

    ''' <summary>
    ''' Shows the text from GetTableSizes. Both an empty result and any exception produce the same
    ''' retrieval error.
    ''' </summary>
    Private Sub TableSizeButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TableSizeButton.Click
        Try
            Dim status As String = [String].Empty
            Using New WaitCursor
                status = dbMaintenance.GetTableSizes()
            End Using
            If status = [String].Empty Then
                MessageBox.Show(Utils.GetResource("DataRetrievingError"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                MessageBox.Show(status, appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("DataRetrievingError"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CompressButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CompressButton.Click
        ' Placeholder {0} is a newline. For example, the title, then two blank lines, the warning,
        ' one blank line and the question. The default button is No.
        Dim messageFormat = "{1}{0}{0}{0}{2}{0}{0}{3}"
        Dim result = MessageBox.Show(String.Format(messageFormat, Environment.NewLine, Utils.GetResource("CompressDatabase"),
                                             Utils.GetResource("DatabaseTimeWarning"),
                                             Utils.GetResource("DoYouWishToContinue")), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
        If result = MessageBoxResult.Yes Then
            CompressDatabase()
        End If
    End Sub


    ''' <summary>
    ''' Shared by the compress button and by the photo resize flow after images were reduced.
    ''' Failures are logged with the exception text and stack trace, and the user sees only a
    ''' generic message.
    ''' </summary>
    Private Sub CompressDatabase()
        Using New WaitCursor
            Try
                dbMaintenance.ShrinkUsingSQL()

                MessageBox.Show(Utils.GetResource("DatabaseCompressCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                Dim errorMessage as string = Utils.GetResource("CompressDatabaseError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Database Compression Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(errorMessage, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Runs without a confirmation prompt, unlike the other purge buttons. Any exception shows the
    ''' failure message.
    ''' </summary>
    Private Sub PurgePackagesButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PurgePackagesButton.Click
        Try
            Using New WaitCursor
                dbMaintenance.PurgeServerPackages()
            End Using
            MessageBox.Show(Utils.GetResource("PurgePendingPackagesCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgePendingPackagesFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PurgeTransactionsButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PurgeTransactionsButton.Click
        Try
            ' The prompt defaults to No, so pressing Enter does not purge. A confirmed purge
            ' reports completion only if Purge throws nothing.
            Dim result = MessageBox.Show(Utils.GetResource("RemoveTransactionsInstructions"), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If result = MessageBoxResult.Yes Then
                Using New WaitCursor
                    dbMaintenance.Purge()
                End Using
                MessageBox.Show(Utils.GetResource("PurgeTransactionCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgeTransactionFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    Private Sub PurgeSystemLogsButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PurgeSystemLogsButton.Click
        Try
            ' Follows the same confirm, run and report pattern as the transaction purge, applied
            ' to the system log.
            Dim result = MessageBox.Show(Utils.GetResource("RemoveSystemLogsInstructions"), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If result = MessageBoxResult.Yes Then
                Using New WaitCursor
                    dbMaintenance.PurgeSystemLog()
                End Using
                MessageBox.Show(Utils.GetResource("PurgeSystemLogCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgeSystemLogFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PurgeDeletedButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PurgeDeletedButton.Click
        Try
            ' Follows the same confirm, run and report pattern, applied to deleted records.
            Dim result = MessageBox.Show(Utils.GetResource("RemoveDeletedInstructions"), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If result = MessageBoxResult.Yes Then
                Using New WaitCursor
                    dbMaintenance.PurgeDeleted()
                End Using
                MessageBox.Show(Utils.GetResource("PurgeDeletedCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgeDeletedFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub BackupPathButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BackupPathButton.Click
        ' The folder is the location returned by the last backup, as shown in BackupPathLabel.
        Process.Start("explorer.exe", lastBackupLocation)
    End Sub


    ''' <summary>
    ''' Reduces stored photos from one size to another chosen in the two combo boxes. When any
    ''' photos were changed, it offers to compress the database afterwards.
    ''' </summary>
    Private Sub ReducePhotoButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ReducePhotoButton.Click
        Dim r As MessageBoxResult
        Try
            ' Each selected item's Tag is scaled by 1024. For example, a Tag of 200 gives 204800.
            ' With no selection, SelectedValue is Nothing, and the resulting exception shows the
            ' failure message.
            Dim OriginalSize As Integer = CType(OriginalSizeComboBox.SelectedValue.Tag, Integer) * 1024
            Dim result As Integer
            Dim TargetSize As Integer = CType(TargetSizeComboBox.SelectedValue.Tag, Integer) * 1024

            ' Only a target larger than the original is rejected. Equal sizes pass this check.
            If OriginalSize < TargetSize Then
                MessageBox.Show(Utils.GetResource("PhotoSizesError"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            Dim messageFormat = "{1}{0}{0}{0}{2}{0}{0}{3}"
            r = MessageBox.Show(String.Format(messageFormat, Environment.NewLine, Utils.GetResource("ReducePhotoSizeInstructions"),
                                           Utils.GetResource("DatabaseTimeWarning"),
                                           Utils.GetResource("DoYouWishToContinue")), appTitle, MessageBoxButton.YesNo,
                                MessageBoxImage.Question, MessageBoxResult.No)
            If r = MessageBoxResult.Yes Then
                Using New WaitCursor
                    ' The returned count is inserted into the completion message.
                    result = dbMaintenance.ResizeImages(OriginalSize, TargetSize)
                End Using
                ' A count above zero leads to a prompt offering compression that defaults to No. A
                ' count of zero gets a plain completion message.
                If result > 0 Then
                    r = MessageBox.Show(String.Format(Utils.GetResource("ReducePhotoSizeCompletedWithQuestion"), result),
                                        appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                    If r = MessageBoxResult.Yes Then CompressDatabase()
                Else
                    MessageBox.Show(String.Format(Utils.GetResource("ReducePhotoSizeCompleted"), result), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("ReducePhotoSizeFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Upgrades the SQL Server edition. It requires Windows administrator rights and an installer
    ''' chosen by the user, adds a database login for the Windows account and pauses the heartbeat,
    ''' then starts setup and disables the window until setup exits.
    ''' </summary>
    Private Sub FullSQLButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles FullSQLButton.Click

        Try
            ' The call writes the Windows account name into currentUser even when the user is not
            ' an administrator, so the field is reset before returning. Unloaded then attempts no
            ' login removal.
            If Not IsUserAdministrator(currentUser) Then
                MessageBox.Show("You have to be a system administrator to run SQL Server upgrade", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                currentUser = [String].Empty
                Return
            End If

            Dim installationFile As String = [String].Empty
            Dim installationFileDialog As New OpenFileDialog() With {
                    .FileName = "Setup",
                    .DefaultExt = ".exe",
                    .Filter = "Setup (*.exe)|*.exe",
                    .FilterIndex = 0,
                    .Multiselect = False}
            Dim result = installationFileDialog.ShowDialog()
            ' A cancelled dialog leaves installationFile empty, and the length check below ends
            ' the handler.
            If result Then
                installationFile = installationFileDialog.FileName
            End If
            If installationFile.Length <= 0 Then
                currentUser = [String].Empty
                Return
            End If

            ' From this point currentUser marks an outstanding login. SQLUpgradeProcess_Exited or
            ' Unloaded removes it.
            If Not dbMaintenance.AddDatabaseUser(currentUser) Then
                MessageBox.Show("Failed to create login", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                currentUser = [String].Empty
                Return
            End If

            CType(_user, ValvivioPrincipal).SoftwareConnection.StopHeartBeat()

            ' These are SQL Server setup arguments that request an edition upgrade of the instance
            ' named AURORA.
            Dim args = "/ACTION=editionupgrade " &
                         "/INSTANCENAME=AURORA"

            SQLUpgradeProcess = New Process
            ' Without EnableRaisingEvents the Exited event is never raised, and the window would
            ' stay disabled.
            SQLUpgradeProcess.EnableRaisingEvents = True
            SQLUpgradeProcess.StartInfo.FileName = installationFile
            SQLUpgradeProcess.StartInfo.Arguments = args
            SQLUpgradeProcess.Start()

            ' Disabled only after Start returns. A failure to start lands in the Catch, which
            ' keeps the window enabled.
            Me.IsEnabled = False
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Me.IsEnabled = True
        End Try
    End Sub


    ''' <summary>
    '''     Checks whether the current user is a system administrator.
    ''' </summary>
    ''' <returns></returns>
    Public Function IsUserAdministrator(ByRef currentUser As String) As Boolean
        ' Reports whether the current Windows identity is in the built-in Administrators role. The
        ' ByRef argument receives the identity name. Any exception yields False, and currentUser
        ' keeps its value if the failure happens before the name is read.
        Dim isAdmin = False
        Try
            Dim user = WindowsIdentity.GetCurrent()
            Dim principal = New WindowsPrincipal(user)
            currentUser = user.Name
            isAdmin = principal.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As UnauthorizedAccessException
            isAdmin = False
        Catch ex As Exception
            isAdmin = False
        End Try
        Return isAdmin
    End Function

    ''' <summary>
    ''' Process.Exited is raised on a thread-pool thread here, because no synchronizing object is
    ''' set. That is why re-enabling the window goes through the Dispatcher.
    ''' </summary>
    Private Sub SQLUpgradeProcess_Exited(ByVal sender As Object, ByVal e As EventArgs) Handles SQLUpgradeProcess.Exited
        ' Shows the installer's exit code, whatever its value.
        MessageBox.Show(String.Format("SQL Server upgrade is finished{0}" + "Exit code:    {1}", Environment.NewLine, SQLUpgradeProcess.ExitCode), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Try
            If Not dbMaintenance.RemoveDatabaseUser(currentUser) Then
                MessageBox.Show("Failed to remove login", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            ' Cleared even when removal failed, so Unloaded does not try to remove the login
            ' again.
            currentUser = [String].Empty
            ' Resumes the heartbeat stopped before setup started.
            CType(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
        Catch ex As Exception
            Dim caption = "SQL Server Upgrade Error"
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "SQL Server Upgrade Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(caption, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs on every path through this handler, so the window is always re-enabled once
            ' setup exits.
            Dispatcher.Invoke(New Action(Sub() Me.IsEnabled = True))
        End Try
    End Sub

#End Region
End Class
