' Drives a database maintenance screen where a user in the "Master" role can view database size
' and version, start or schedule backups, compress or reindex the database, and export or purge
' transaction data for chosen sites. The Loaded handler fills the site grid, the transaction-type
' grid and the default purge options, which the Export, Calculate and Purge buttons later read.
' Database work goes through one DatabaseMaintenance instance made in the constructor, and backup
' work goes through Agent. The backup schedule lives in ApplicationSettings and is shown through a
' DataContext binding, so each Add, Delete or Refresh call re-reads that binding. A Navigating
' handler stops the user leaving while the schedule has unsaved edits.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports Telerik.Windows.Controls
Imports System.Text
Imports Valvivio.Daily.CountDbModel
Imports Valvivio.Schedule.ScheduledTaskDbModel
Imports Valvivio.ResourceTools
Imports Valvivio.DAL
Imports System.Timers

''' <summary>
''' Every action that changes data checks the current thread principal for the "Master" role.
''' Without it, the action only shows a NoPermission message.
''' </summary>
Public Class DatabaseMaintenanceSetup
    ''' <summary>
    ''' Made once in the constructor and used by every size, version, site, export, compress,
    ''' reindex and purge call on this page.
    ''' </summary>
    Private dbMaintenance As DatabaseMaintenance
    ''' <summary>
    ''' Set in the constructor. After a successful manual backup, the backup-path label and explorer
    ''' button are shown only when this is True.
    ''' </summary>
    Private ServerIsLocal As Boolean
    ''' <summary>
    ''' Becomes True after the first Calculate prompt, whatever the user answers, so later Calculate
    ''' clicks run without asking again.
    ''' </summary>
    Private DatesQuestionAsked As Boolean = False
    Private CheckingLoop As Boolean
    ''' <summary>
    ''' Holds the manual backup state read by dbTimer_Elapsed. 0 means waiting, 2 means success, and
    ''' any other value of 2 or more ends the wait as a failure.
    ''' </summary>
    Private BackupStatus As Integer = 0
    ''' <summary>
    ''' Shown in BackupPathLabel and opened by BackupPathButton.
    ''' </summary>
    Private DefaultBackupPath As String

    Public Event BackupScheduleDisplayed As EventHandler
    Public Event OtherTabsDisplayed As EventHandler
    ''' <summary>
    ''' Holds one TransTypes wrapper for each TransactionType enum value and is the item source of
    ''' TransactionGridView.
    ''' </summary>
    Private TransactionTypes As List(Of TransTypes)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Must be created before GetDatabaseVersion, which reads DatabaseVersion from it.
        dbMaintenance = New DatabaseMaintenance
        GetDatabaseVersion()
        ' The field starts as Nothing, so this branch always runs in the constructor. It walks
        ' Enum.GetValues to get each enum member in order.
        If TransactionTypes Is Nothing Then
            TransactionTypes = New List(Of TransTypes)
            For Each enumval As Enums.TransactionType In [Enum].GetValues(GetType(Enums.TransactionType))
                TransactionTypes.Add(New TransTypes(enumval))
            Next
        End If

        ' Add any initialization after the InitializeComponent() call.
        DeleteButton.IsEnabled = True

        ' Set up the path to the database backup directory
        If dbMaintenance.IsLocalServer Then ' Server is local
            ServerIsLocal = True
        Else ' Server is remote
            ServerIsLocal = False
        End If

        ' This fixed folder is what the label shows and what the explorer button opens. It is not
        ' read from the server.
        DefaultBackupPath = "C:\Program Files\Microsoft SQL Server\MSSQL11.AURORA\MSSQL\Backup"
        BackupPathLabel.Content = String.Format(Utils.GetResource("BackupFilePath"), DefaultBackupPath)

        'If the database isn't connected for any reason then display an error message instead of crashing.
        If (Not DbExtensions.DatabaseState.CanConnect) Then
            ' A failed connection shows a message here but construction goes on, so later calls to
            ' dbMaintenance can still fail.
            HelperFunctions.DisplayDatabaseNotFoundMessage()
        End If
    End Sub

    ''' <summary>
    ''' Runs every time the page is loaded. It refreshes the size, last backup and site data, sets
    ''' the default purge options, and hooks navigation.
    ''' </summary>
    Private Sub DatabaseMaintenanceSetup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Get the database size info and display
        GetDatabaseSize()

        ' Get last upload date
        GetLastDatabaseBackup()

        ' Clears and reloads the site grid. SiteGridView_Loaded then uses the rows to decide
        ' whether the deleted-sites note is shown.
        GetAllSites()

        ' Set Purge From and To dates
        SetDates()

        ' define default transaction deletion filters and options
        If (RemoveSystemLogsCheckBox IsNot Nothing) Then RemoveSystemLogsCheckBox.IsChecked = True
        If (CompressCheckBox IsNot Nothing) Then CompressCheckBox.IsChecked = True
        If (RemovePersonLastSeenCheckBox IsNot Nothing) Then RemovePersonLastSeenCheckBox.IsChecked = True

        ' Binding after the list is built makes the grid show one row per transaction type.
        TransactionGridView.ItemsSource = TransactionTypes
        ' Setting this raises AllTransactionsCheckBox_Checked, which clears any selected
        ' transaction rows.
        AllTransactionsCheckBox.IsChecked = True

        ' The handler is removed again in NavigationService_Navigating once leaving is allowed.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        ' Forces the schedule grid to re-read its DataContext, so it shows the current
        ' ScheduledDatabaseBackup.
        ScheduledDatabaseBackupGrid.GetBindingExpression(FrameworkElement.DataContextProperty).UpdateTarget()
        ' The path controls stay hidden until a manual backup succeeds on a local server.
        BackupPathLabel.Visibility = Windows.Visibility.Hidden
        BackupPathButton.Visibility = Windows.Visibility.Hidden

        MaintenanceTab.Focus()

    End Sub

    ''' <summary>
    ''' The grid is cleared first, so a user without the role, or a Nothing result, leaves it empty
    ''' rather than showing stale sites.
    ''' </summary>
    Private Sub GetAllSites()
        SiteGridView.ItemsSource = Nothing
        If (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master")) Then
            Dim SitesDT As New DataTable
            Try
                SitesDT = dbMaintenance.GetAllSites()
                ' Exit Sub here skips the binding below, so the grid keeps the Nothing set at the
                ' top.
                If SitesDT Is Nothing Then Exit Sub ' Nothing returned so no need to set datatable as item
            Catch ex As ValvivioDatabaseConnectionLostException
                'Display a warning
                HelperFunctions.DisplayDatabaseNotFoundMessage()
            End Try
            ' After a lost connection, SitesDT is still the empty DataTable made above, so the
            ' grid binds to an empty view.
            SiteGridView.ItemsSource = SitesDT.DefaultView
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Each item is a row view from the sites table, read by column name. One row with Deleted =
    ''' True is enough to show the note.
    ''' </summary>
    Private Sub SiteGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles SiteGridView.Loaded
        DeletedSitesTextBlock.Visibility = Windows.Visibility.Collapsed
        ' Use the Deleted property to determine whether to include this text block
        For Each item In SiteGridView.Items
            ' Late-bound column access, so the "Deleted" column must exist in the data GetAllSites
            ' returns.
            If item.Item("Deleted") = True Then
                DeletedSitesTextBlock.Visibility = Windows.Visibility.Visible
                Exit For
            End If
        Next
        ' Leaves no site selected after loading, so Export, Calculate and Purge need an explicit
        ' choice.
        SiteGridView.UnselectAll()
    End Sub

#Region " Tab Control "
    ''' <summary>
    ''' Raises BackupScheduleDisplayed when the scheduled-backup tab is chosen, and
    ''' OtherTabsDisplayed for any other tab.
    ''' </summary>
    Private Sub DatabaseTabControl_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles DatabaseTabControl.SelectionChanged
        ' SelectionChanged is a routed event, so selectors inside the tabs also raise it. Only
        ' changes whose source is this tab control itself are handled.
        If TypeOf e.Source Is Controls.TabControl AndAlso e.Source Is sender Then
            ' A selection change with no added item counts as "other tabs".
            If e.AddedItems.Count > 0 AndAlso Object.Equals(e.AddedItems(0), Me.ScheduledDatabaseBackupTab) Then
                OnBackScheduleDisplayed(EventArgs.Empty)
            Else
                OnOtherTabsDisplayed(EventArgs.Empty)
            End If
        End If
    End Sub

    Protected Overridable Sub OnBackScheduleDisplayed(e As EventArgs)
        RaiseEvent BackupScheduleDisplayed(Me, e)
    End Sub

    Protected Overridable Sub OnOtherTabsDisplayed(e As EventArgs)
        RaiseEvent OtherTabsDisplayed(Me, e)
    End Sub
#End Region

#Region " Purge Screen "

    ''' <summary>
    ''' Sets the purge range to one whole day, from midnight to 23:59:59. These are only initial
    ''' values, and the user can change both pickers.
    ''' </summary>
    Private Sub SetDates()
        FromDate.SelectedValue = New Date(2014, 1, 1, 0, 0, 0)
        ToDate.SelectedValue = New Date(2014, 1, 1, 23, 59, 59)
    End Sub

#End Region

#Region " Size Tab "
    ''' <summary>
    ''' DatabaseSize returns the total size and fills gbLimit and gbUsed through its ByRef
    ''' arguments. The label colour is then picked from those two values.
    ''' </summary>
    Private Sub GetDatabaseSize()
        Dim gbLimit As Double, gbUsed As Double
        Dim sizeGB As Double = dbMaintenance.DatabaseSize(gbLimit, gbUsed)
        ' A return value of -1 or lower means the size could not be read.
        If sizeGB > -1 Then
            SizeLabel.Content = String.Format(LocalizationExtension.GetResource("TotalDatabaseSize"), sizeGB, gbLimit, gbUsed, Now)
            ' When gbLimit is 8 or more, the colour depends on gbLimit alone. For example, 8.5
            ' gives Gold and 9 or more gives Crimson. Below 8, gbUsed decides: 10 or more gives
            ' Gold, otherwise White.
            If gbLimit >= 8 Then
                If gbLimit < 9 Then
                    SizeLabel.Foreground = Brushes.Gold
                Else
                    SizeLabel.Foreground = Brushes.Crimson
                End If
            Else
                If gbUsed >= 10 Then
                    SizeLabel.Foreground = Brushes.Gold
                Else
                    SizeLabel.Foreground = Brushes.White
                End If
            End If
        Else
            ' Gold is also used when the size is unknown.
            SizeLabel.Content = LocalizationExtension.GetResource("CouldNotGetDatabaseSize")
            SizeLabel.Foreground = Brushes.Gold
        End If
    End Sub

    ''' <summary>
    ''' LastManualBackup returns whether a backup record exists and writes its date into BackDate.
    ''' Without one, the NoRecordsFound text fills the same format slot.
    ''' </summary>
    Private Sub GetLastDatabaseBackup()
        Dim BackDate As Date
        If dbMaintenance.LastManualBackup(BackDate) Then
            LastBackupLabel.Content = String.Format(LocalizationExtension.GetResource("LastManualBackup"), BackDate)
        Else
            LastBackupLabel.Content = String.Format(LocalizationExtension.GetResource("LastManualBackup"), LocalizationExtension.GetResource("NoRecordsFound"))
        End If
    End Sub

    ''' <summary>
    ''' A null or empty version string shows the localized failure text in place of a version.
    ''' </summary>
    Private Sub GetDatabaseVersion()
        Dim V As String = dbMaintenance.DatabaseVersion
        If String.IsNullOrEmpty(V) Then
            VersionLabel.Content = LocalizationExtension.GetResource("CouldNotGetDatabaseVersion")
        Else
            VersionLabel.Content = V
        End If
    End Sub
#End Region

#Region " Backup & Restore "

#Region " Backup "
    ''' <summary>
    ''' Checks the role and the agent state, then asks whether to wait. Yes queues the backup and
    ''' waits for it to finish, No queues it and returns at once, and Cancel does nothing.
    ''' </summary>
    Private Sub BackupButton_Click(sender As Object, e As RoutedEventArgs) Handles BackupButton.Click
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Try
                'check the backup agent is running
                Select Case Agent.IsAgentRunning
                    Case Enums.ReturnStatus.No
                        MessageBox.Show(LocalizationExtension.GetResource("AgentNotRunningMessage"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    Case Enums.ReturnStatus.NotConnected
                        MessageBox.Show(LocalizationExtension.GetResource("DatabaseDisconnected"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                End Select

                Dim answer As MessageBoxResult
                ' The default button is No, so pressing Enter queues the backup without waiting.
                answer = MessageBox.Show(LocalizationExtension.GetResource("DatabaseBackupWaitQuestion"), Me.Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.No)
                Select Case answer
                    ' The click handler does not return until the backup ends, and the wait cursor
                    ' stays up until then.
                    Case MessageBoxResult.Yes
                        Using New WaitCursor
                            ' set a task to manual backup
                            Agent.SetManualBackupToRun()

                            ' wait for agent to start backup
                            Me.BackupStatus = 0
                            ' The timer polls the backup state from a pool thread every 10000 ms.
                            ' The first check therefore comes about ten seconds after the backup
                            ' is queued.
                            Dim dbTimer As New System.Timers.Timer()
                            AddHandler dbTimer.Elapsed, AddressOf Me.dbTimer_Elapsed
                            dbTimer.Interval = 10000
                            dbTimer.Start()
                            Try
                                ' wait for agent to complete backup
                                Do
                                    ' VolatileRead in the loop condition makes each pass see the
                                    ' latest value the timer thread wrote to BackupStatus.
                                    Thread.Sleep(100)
                                Loop Until (Thread.VolatileRead(Me.BackupStatus) >= 2)
                                ' Stops polling once the state reaches 2 or more.
                                dbTimer.Stop()

                                ' show result
                                If Me.BackupStatus = 2 Then ' -> success
                                    ' A status of exactly 2 counts as success. Any higher value
                                    ' shows the failure message.
                                    MessageBox.Show(Utils.GetResource("DatabaseBackupCompleted"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                                Else
                                    MessageBox.Show(Utils.GetResource("DatabaseBackupFailed"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                                End If

                                'update the latest back up date
                                If Me.BackupStatus = 2 Then LastBackupLabel.Content = String.Format(LocalizationExtension.GetResource("LastManualBackup"), Now)

                                ' The shown path is a local folder, so the controls only make
                                ' sense when the server runs on this machine.
                                If Me.ServerIsLocal Then ' Server is local
                                    BackupPathLabel.Visibility = Windows.Visibility.Visible
                                    BackupPathButton.Visibility = Windows.Visibility.Visible
                                End If
                            Catch ex As Exception
                                Dim msg As String = Utils.GetResource("DatabaseBackupFailed")
                                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Manual Database Backup", Environment.NewLine, ex.ToString, ex.StackTrace))
                                MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Finally
                                RemoveHandler dbTimer.Elapsed, AddressOf Me.dbTimer_Elapsed
                            End Try
                        End Using
                    ' The backup is queued just as in the Yes case, but no timer is started and no
                    ' result is reported.
                    Case MessageBoxResult.No
                        ' set a task to manual backup
                        Agent.SetManualBackupToRun()
                    Case Else ' cancelled
                        Exit Sub
                End Select
            Catch ex As ValvivioDatabaseException
                MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Opens the fixed backup folder in the shell's file explorer.
    ''' </summary>
    Private Sub BackupPathButton_Click(sender As Object, e As RoutedEventArgs) Handles BackupPathButton.Click
        System.Diagnostics.Process.Start("explorer.exe", DefaultBackupPath)
    End Sub

    Public Sub dbTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        ' System.Timers.Timer raises Elapsed on a thread-pool thread, so BackupStatus is written
        ' from a thread other than the one polling it in BackupButton_Click. The timer swallows
        ' what this throws, and an unreachable database reads as 0, so either one reports the
        ' backup failed (3), or that wait would never end.
        Try
            BackupStatus = Valvivio.Agent.ManualBackupStatus()
            If Not DbExtensions.DatabaseState.CanConnect Then BackupStatus = 3
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Manual Database Backup", Environment.NewLine, ex.ToString, ex.StackTrace))
            BackupStatus = 3
        End Try
    End Sub
#End Region

#Region " Restore "
    ''' <summary>
    ''' Only shows restore instructions; no restore is run from this page.
    ''' </summary>
    Private Sub RestoreButton_Click(sender As Object, e As RoutedEventArgs) Handles RestoreButton.Click
        MessageBox.Show(LocalizationExtension.GetResource("DatabaseRestoreInstructions"), LocalizationExtension.GetResource("DatabaseMaintenance"), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub
#End Region

#End Region

#Region " Maintenance "

#Region " Compress "
    ''' <summary>
    ''' After a confirmed shrink, the size label is refreshed so it shows the new figures.
    ''' </summary>
    Private Sub CompressButton_Click(sender As Object, e As RoutedEventArgs) Handles CompressButton.Click
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            ' The prompt is the title, three line breaks, the time warning, two line breaks and
            ' the question. No is the default button.
            Dim answer As MessageBoxResult = MessageBox.Show(String.Format("{1}{0}{0}{0}{2}{0}{0}{3}", Environment.NewLine, Utils.GetResource("CompressDatabase"),
                                                             Utils.GetResource("DatabaseTimeWarning"), Utils.GetResource("DoYouWishToContinue")),
                                                             Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If answer = MessageBoxResult.Yes Then
                Using New WaitCursor
                    Try
                        dbMaintenance.ShrinkUsingSQL()
                        ' Calling GetDatabaseSize here also resets the label colour from the new
                        ' size values.
                        GetDatabaseSize()
                        MessageBox.Show(Utils.GetResource("DatabaseCompressCompleted"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Catch ex As Exception
                        Dim msg As String = Utils.GetResource("DatabaseCompressError")
                        ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Database Compression Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                        MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End Using
            End If
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
#End Region

#Region " Reindex "
    ''' <summary>
    ''' Follows the same confirm, wait-cursor and error-logging pattern as CompressButton_Click, but
    ''' leaves the size label unchanged.
    ''' </summary>
    Private Sub ReindexButton_Click(sender As Object, e As RoutedEventArgs) Handles ReindexButton.Click
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Dim answer As MessageBoxResult = MessageBox.Show(String.Format("{1}{0}{0}{0}{2}{0}{0}{3}", Environment.NewLine, LocalizationExtension.GetResource("ReindexDatabase"),
                                                             Utils.GetResource("DatabaseTimeWarning"), Utils.GetResource("DoYouWishToContinue")),
                                                             Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If answer = MessageBoxResult.Yes Then
                Using New WaitCursor
                    Try
                        ' Any exception here is logged and shown as the reindex error message.
                        dbMaintenance.Reindex()
                        MessageBox.Show(LocalizationExtension.GetResource("DatabaseReindexCompleted"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Catch ex As Exception
                        Dim msg As String = LocalizationExtension.GetResource("DatabaseReindexError")
                        ErrorManagement.LogError(String.Format("Database Reindex Error{0}{1}{0}{2}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End Using
            End If
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
#End Region

#Region " Size "
    Private Sub SizeButton_Click(sender As Object, e As RoutedEventArgs) Handles SizeButton.Click
        GetDatabaseSize()
    End Sub
#End Region

#End Region

#Region " Purge "
    ''' <summary>
    ''' Checking "all transactions" clears the per-type selection, so PurgeButton_Click sends an
    ''' empty type list. The grid can be Nothing while XAML is still loading, before this check box
    ''' is set.
    ''' </summary>
    Private Sub AllTransactionsCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles AllTransactionsCheckBox.Checked
        If TransactionGridView Is Nothing Then Return
        TransactionGridView.UnselectAll()
    End Sub

    ''' <summary>
    ''' Builds a CSV from the DailyCount table for the selected sites and writes it to the user's
    ''' Documents folder.
    ''' </summary>
    Private Sub ExportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportButton.Click
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            If (SiteGridView.SelectedItems.Count = 0) Then
                'Must use dates and site
                MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Using New WaitCursor
                Try
                    'Get and Export DSR Daily Count transaction data
                    Dim SitesList As New List(Of Guid)
                    ' Each selected item is a site row, and its "ID" value is added as a Guid.
                    For Each site In SiteGridView.SelectedItems
                        SitesList.Add(site.Item("ID"))
                    Next
                    Dim dailycountsSet As DataSet = dbMaintenance.DailyCounts(SitesList)
                    ' When the DailyCount table has no rows, the method reports it and exits
                    ' before creating any file.
                    If dailycountsSet.Tables("DailyCount").Rows.Count = 0 Then
                        ' report no data found for GUI and then exit
                        MessageBox.Show(LocalizationExtension.GetResource("ExportDailyCounts") & Environment.NewLine &
                                        LocalizationExtension.GetResource("NoRecordsFound"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    Dim outputString As New StringBuilder
                    ' The header holds five localized column names. The data columns are written
                    ' in the order the DailyCount table returns them.
                    outputString.Append(LocalizationExtension.GetResource("DailyCount") & "," & Utils.GetResource("Day") & "," & Utils.GetResource("Month") & "," & Utils.GetResource("Year") & "," & Utils.GetResource("Site") & Environment.NewLine)
                    For Each row As DataRow In dailycountsSet.Tables("DailyCount").Rows
                        ' Each field is followed by a comma, so a row with values 12, 3, 7 first
                        ' becomes "12,3,7,".
                        For Each field In row.ItemArray
                            outputString.Append(field.ToString + ",")
                        Next
                        ' Replaces only the final character, the trailing comma, with CR LF. So
                        ' "12,3,7," becomes "12,3,7" and a line break.
                        outputString.Replace(",", Chr(13) & Chr(10), outputString.Length - 1, 1)
                    Next
                    ' save to CSV file at My Documents
                    Dim filename As String = String.Format("{0}\Aurora Transaction Daily Count {1:D2}-{2:D2}-{3:D2}.csv", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Now.Year, Now.Month, Now.Day)
                    ' The file name holds today's year, month and day with Append set to False, so
                    ' a second export on the same day overwrites the first.
                    My.Computer.FileSystem.WriteAllText(filename, outputString.ToString, False)

                    ' report success for GUI
                    MessageBox.Show(String.Format("{1}{0}{0}{2}: {3}", Environment.NewLine, LocalizationExtension.GetResource("ExportDailyCounts"), LocalizationExtension.GetResource("SavedTo"), filename) _
                    , Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As Exception
                    ' report exception encountered for GUI
                    Dim msg As String = LocalizationExtension.GetResource("DailyCountError")
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Daily Count Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End Using
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Checks, in order, that a site is selected, that a transaction filter exists and that the
    ''' dates are in order. After confirmation it passes everything to DatabaseMaintenance.Purge.
    ''' </summary>
    Private Sub PurgeButton_Click(sender As Object, e As RoutedEventArgs) Handles PurgeButton.Click
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            If SiteGridView.SelectedItems.Count = 0 Then
                'Must use dates and site
                MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                ' A filter is needed only when "all transactions" is unchecked. Then at least one
                ' type row must be selected.
                If (AllTransactionsCheckBox.IsChecked = False AndAlso TransactionGridView.SelectedItems.Count = 0) Then
                    'Must use dates and site
                    MessageBox.Show(Utils.GetResource("OneTransactionFilter"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If

            ' Both pickers are read even when the all-dates option is chosen. The range is checked
            ' either way.
            Dim FromDateVal As Date = CDate(FromDate.SelectedValue)
            Dim ToDateVal As Date = CDate(ToDate.SelectedValue)
            ' Only To earlier than From is rejected. Equal dates pass.
            If (ToDateVal < FromDateVal) Then
                MessageBox.Show(LocalizationExtension.GetResource("FromDateGreaterThanToDate"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            'check if user wants to continue
            Dim answer As MessageBoxResult = MessageBox.Show(String.Format("{1}{0}{0}{2}", Environment.NewLine, LocalizationExtension.GetResource("DatabasePurgeInfo"), Utils.GetResource("DoYouWishToContinue")),
                                                             Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If answer = MessageBoxResult.Yes Then

                'Prepare the variables needed to call the Purge method from DatabaseMaintenance.vb
                Dim SitesList As New List(Of Guid)
                ' Builds a readable list of site names for Purge. For example, sites North and
                ' South give "North, South, ", and the check below strips the last two characters
                ' to leave "North, South".
                Dim selectedSites As New StringBuilder
                For Each site In SiteGridView.SelectedItems
                    SitesList.Add(site.Item("ID"))
                    selectedSites.Append(String.Format("{0}, ", site.Item("Name").ToString()))
                Next
                ' Guards the Remove. The site check above makes at least one name likely, but an
                ' empty builder would make Remove throw.
                If selectedSites.Length > 0 Then
                    selectedSites.Remove(selectedSites.Length - 2, 2)
                End If
                Dim TransactionsList As New List(Of Enums.TransactionType)
                ' The list stays empty when "all transactions" is checked.
                If AllTransactionsCheckBox.IsChecked = False Then
                    For Each trans As TransTypes In TransactionGridView.SelectedItems
                        Dim trantype As Enums.TransactionType = trans.EnumValue
                        ' Skips duplicate enum values, so each type is passed once.
                        If Not TransactionsList.Contains(trantype) Then
                            TransactionsList.Add(trantype)
                        End If
                    Next
                End If
                Using New WaitCursor
                    Try
                        dbMaintenance.Purge(SitesList, selectedSites.ToString, TransactionsList,
                                        AllDatesRadioButton.IsChecked, FromDateVal, ToDateVal,
                                        RemoveSystemLogsCheckBox.IsChecked, CompressCheckBox.IsChecked, RemovePersonLastSeenCheckBox.IsChecked)
                        MessageBox.Show(LocalizationExtension.GetResource("PurgeCompleted"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Catch ex As Exception
                        Dim msg As String = LocalizationExtension.GetResource("PurgeError")
                        ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Purge Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                        MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End Using
            End If
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Fills FirstTransaction and LastTransaction through DatabaseMaintenance and shows both in one
    ''' message. Callers check first that a site is selected.
    ''' </summary>
    Private Sub CalculateTransactionDates()
        Using New WaitCursor
            Try
                Dim FirstTransaction As New Date
                Dim LastTransaction As New Date
                Dim SitesList As New List(Of Guid)
                For Each site In SiteGridView.SelectedItems
                    SitesList.Add(site.Item("ID"))
                Next
                ' The two dates are passed so the call can fill them. If it leaves them unchanged,
                ' the message shows the default Date value.
                dbMaintenance.CalculateTransactionDates(SitesList, FirstTransaction, LastTransaction)
                MessageBox.Show(String.Format(LocalizationExtension.GetResource("CalculatedTransactionDates"), FirstTransaction, LastTransaction), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                Dim msg As String = LocalizationExtension.GetResource("CalculateFirstAndLastTransactionDatesError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Calculate Dates Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The time-warning prompt appears only on the first click per page instance, and its default
    ''' button is Yes.
    ''' </summary>
    Private Sub CalculateButton_Click(sender As Object, e As RoutedEventArgs) Handles CalculateButton.Click
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            If SiteGridView.SelectedItems.Count = 0 Then
                'Must use dates and site
                MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                ' If the user answers No the first time, the flag is still set. A later click then
                ' calculates with no prompt.
                If Not DatesQuestionAsked Then
                    Dim answer As MessageBoxResult = MessageBox.Show(String.Format("{1}{0}{0}{0}{2}{0}{0}{3}", Environment.NewLine, LocalizationExtension.GetResource("CalculateFirstAndLastTransactionDates"),
                                                                     Utils.GetResource("DatabaseTimeWarning"), Utils.GetResource("DoYouWishToContinue")),
                                                                     Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)
                    If answer = MessageBoxResult.Yes Then CalculateTransactionDates()
                    DatesQuestionAsked = True
                Else
                    CalculateTransactionDates()
                End If
            End If
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
#End Region

#Region " Backup Schedule "
    ''' <summary>
    ''' Removes the single scheduled backup after confirmation. When no schedule exists, it returns
    ''' without a message.
    ''' </summary>
    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteButton.Click
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            If Not DbExtensions.DatabaseState.CanConnect Then
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            Try
                ' The page works only on the one ScheduledDatabaseBackup held by
                ' ApplicationSettings, never on a grid selection.
                Dim SelectedScheduledTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup
                If SelectedScheduledTask Is Nothing Then Return

                Dim answer As MessageBoxResult = MessageBox.Show(String.Format(LocalizationExtension.GetResource("ConfirmDeletionOf"), SelectedScheduledTask.Name),
                                                                 Utils.GetResource("ScheduledDatabaseBackup"), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                If answer = MessageBoxResult.Yes Then
                    ' The grid's DataContext is re-read after removal, so it reflects the missing
                    ' schedule.
                    ApplicationSettings.ScheduledTasks.Remove(SelectedScheduledTask)
                    ScheduledDatabaseBackupGrid.GetBindingExpression(FrameworkElement.DataContextProperty).UpdateTarget()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim msg As String = LocalizationExtension.GetResource("DeleteError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(msg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Creates a database backup schedule only when none exists, so clicking again while one is
    ''' present does nothing.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            If Not DbExtensions.DatabaseState.CanConnect Then
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            ' Delete is then disabled until Save succeeds and enables it again.
            If ApplicationSettings.ScheduledDatabaseBackup Is Nothing Then
                ApplicationSettings.ScheduledTasks.Create(Enums.ScheduleType.DatabaseBackup)
                ScheduledDatabaseBackupGrid.GetBindingExpression(FrameworkElement.DataContextProperty).UpdateTarget()

                'update Delete button enabling
                DeleteButton.IsEnabled = False
            End If
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when both validation passes succeed and the schedule saves without an
    ''' exception. Every failure path shows a message and returns False.
    ''' </summary>
    Public Function Save() As Boolean
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            If Not DbExtensions.DatabaseState.CanConnect Then
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If

            Dim SelectedScheduledTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup
            If SelectedScheduledTask Is Nothing Then Return False

            Dim Saved As Boolean = False

            ' ErrorList collects the binding errors from the grid, and validationErrorList
            ' collects the errors from the ScheduledTask's own Validate.
            Dim ErrorList As New List(Of String)
            Dim validationErrorList As New List(Of ValvivioValidationError)
            ' AndAlso means Validate runs only when the UI bindings are valid. With UI errors,
            ' only those are shown.
            If ValidationHelper.IsValid(ScheduledDatabaseBackupGrid, ErrorList) AndAlso SelectedScheduledTask.Validate(validationErrorList) Then
                Try
                    SelectedScheduledTask.Save()
                    Saved = True
                    DeleteButton.IsEnabled = True
                Catch ex As ValvivioValidationException
                    ' Errors raised by Save are mapped back onto the grid's bindings, so the bad
                    ' fields are marked.
                    ValidationHelper.RevalidateBindings(ScheduledDatabaseBackupGrid, ex.InvalidPropertyErrors)
                    MessageBox.Show(ex.Message)
                Catch ex As ValvivioConcurrencyException
                    ' Yes calls Refresh(True) and No calls Refresh(False) on the scheduled tasks.
                    ' Either way Saved stays False.
                    Dim answer As MessageBoxResult = MessageBox.Show(LocalizationExtension.GetResource("ConcurrencyExceptionMessage"), LocalizationExtension.GetResource("ConcurrencyExceptionTitle"), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

                    If answer = MessageBoxResult.No Then
                        ApplicationSettings.ScheduledTasks.Refresh(False)
                    Else
                        ApplicationSettings.ScheduledTasks.Refresh(True)
                    End If
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    Dim msg As String = LocalizationExtension.GetResource("SaveError")
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(msg, LocalizationExtension.GetResource("ScheduledTask"), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Else
                ' Each domain error is labelled with the instance's Name when it has a non-blank
                ' one, otherwise with its type name. Example: "Nightly: message". A text already
                ' in ErrorList is not added twice.
                For Each err As ValvivioValidationError In validationErrorList
                    Dim errMsg As String

                    ' determine error message
                    If err.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(err.Instance.Name) Then
                        ' Name is read late-bound, after the reflection check above confirms the
                        ' property exists.
                        errMsg = String.Format("{0}: {1}", err.Instance.Name, err.ErrorMessage)
                    Else
                        errMsg = String.Format("{0}: {1}", err.Instance.GetType().Name, err.ErrorMessage)
                    End If

                    ' add if new
                    If Not ErrorList.Contains(errMsg) Then
                        ErrorList.Add(errMsg)
                    End If
                Next

                'show errors from UI and domain layer.
                Dim sb As New StringBuilder
                ' The remaining messages are joined one per line in a single box.
                For Each err As String In ErrorList
                    sb.AppendLine(err)
                Next
                MessageBox.Show(sb.ToString, LocalizationExtension.GetResource("ScheduledTask"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            Return Saved
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True when leaving is allowed. That happens when there is no schedule, when it is
    ''' unchanged, when the user rejects the changes, or when the user saves them successfully.
    ''' Cancel returns False.
    ''' </summary>
    Public Function ConfirmExit(Optional goToSearch As Boolean = True) As Boolean
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Dim SelectedScheduledTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup
            If SelectedScheduledTask Is Nothing Then Return True

            Dim Confirmed = True
            ' Only a modified schedule triggers the Yes, No or Cancel prompt.
            If SelectedScheduledTask.WasModified Then
                Dim answer As MessageBoxResult = MessageBox.Show(LocalizationExtension.GetResource("SaveChangesQuestion"), LocalizationExtension.GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                If answer = MessageBoxResult.Yes Then
                    'save schedule
                    Using (New WaitCursor())
                        ' A failed Save leaves Confirmed False, which keeps the user on the page.
                        Confirmed = Save()
                    End Using
                ElseIf answer = MessageBoxResult.No Then
                    'reject changes
                    Using (New WaitCursor())
                        ' The changes are rolled back on the schedule object itself. Clearing the
                        ' local variable does not change ApplicationSettings.
                        Dim RejectSchedule = SelectedScheduledTask
                        SelectedScheduledTask = Nothing
                        RejectSchedule.RejectChanges()
                    End Using
                Else
                    'Cancels Close
                    Confirmed = False
                End If
            End If

            Return Confirmed
        Else
            'user does not have permissions
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Leaving is cancelled when the database is unreachable or ConfirmExit returns False.
    ''' Otherwise the handler unhooks itself, so the next navigation does not ask again.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Calls Refresh(False) on the scheduled tasks and then rebinds the grid, so it shows the
    ''' reloaded ScheduledDatabaseBackup.
    ''' </summary>
    Friend Sub Refresh()
        ApplicationSettings.ScheduledTasks.Refresh(False)
        ScheduledDatabaseBackupGrid.GetBindingExpression(FrameworkElement.DataContextProperty).UpdateTarget()
    End Sub
#End Region

End Class
