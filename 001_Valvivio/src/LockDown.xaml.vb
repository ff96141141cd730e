' Shows a lockdown page where the user switches lockdown on or off for the panels and wireless
' doors of a selected site, while two dispatcher timers keep their status current. Choosing a site
' binds SitePanels to the site's non-ICU panels and EPlexDoors to its wireless doors that have a
' gateway, and the Loaded handlers of those two lists repeat the same filtering. While the page is
' loaded, a 2-second timer refreshes the status of every item in Panels and EPlexDoors, and a
' 10-second timer asks each panel to refresh its lockdown status. The two buttons apply a lockdown
' state to each selected panel in turn and then to all selected doors in one call. Leaving the
' page is cancelled while the database cannot be reached.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ExtremeDataClient
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Data
Imports Valvivio.Actions

Public Class LockDown
    Implements IAuroraSetupControl
    ''' <summary>
    ''' Returned by PageManager; Owner is set to this page when the instance is constructed.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager() With {.Owner = Me}
    Private _refreshLockdownPackageTimer As DispatcherTimer
    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' Set while RefreshDevices is running so that a tick arriving during a pass is skipped instead
    ''' of starting a second pass.
    ''' </summary>
    Private _isRefreshing As Boolean
    Private _isSendingRefreshPackage As Boolean

    ''' <summary>
    ''' Created on first read and started right away, ticking every 10 seconds. Later reads return
    ''' the same instance, so the Start in Loaded is what restarts it after Unloaded has stopped it.
    ''' </summary>
    Private ReadOnly Property RefreshLockdownPackageTimer As DispatcherTimer
        Get
            If _refreshLockdownPackageTimer Is Nothing Then
                _refreshLockdownPackageTimer = New DispatcherTimer()
                AddHandler _refreshLockdownPackageTimer.Tick, AddressOf SendRefreshLockdownPackage
                _refreshLockdownPackageTimer.Interval = New TimeSpan(0, 0, 10)
                _refreshLockdownPackageTimer.Start()
            End If

            Return _refreshLockdownPackageTimer
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern as RefreshLockdownPackageTimer, with a 2-second interval that drives
    ''' RefreshDevices.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDevices
                _refreshTimer.Interval = New TimeSpan(0, 0, 2)
                _refreshTimer.Start()
            End If

            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Every item in Panels must be a Panel and every item in EPlexDoors must be a Device, or the
    ''' cast throws out of the tick handler. The Finally still clears the flag, so the next tick
    ''' runs again.
    ''' </summary>
    Private Sub RefreshDevices(ByVal sender As Object, ByVal e As EventArgs)
        If Not _isRefreshing Then
            _isRefreshing = True
            Try
                For Each currentPanel As Panel In Panels.Items
                    currentPanel.RefreshStatus()
                Next
                For Each doorObj In EPlexDoors.Items
                    CType(doorObj, Device).RefreshStatus()
                Next

            Finally
                _isRefreshing = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Guarded by its own flag so a slow pass is not re-entered. Only Panels is walked here; doors
    ''' get no lockdown refresh on this timer.
    ''' </summary>
    Private Sub SendRefreshLockdownPackage(ByVal sender As Object, ByVal e As EventArgs)
        If Not _isSendingRefreshPackage Then
            _isSendingRefreshPackage = True
            Try
                For Each currentPanel As Panel In Panels.Items
                    currentPanel.RefreshLockDownStatus()
                Next
            Finally
                _isSendingRefreshPackage = False
            End Try
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Binding targets are refreshed first, then the navigation guard is hooked and both timers
    ''' start. The database warning is only informational; the timers keep running even when
    ''' CanConnect is false.
    ''' </summary>
    Private Sub LockDown_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' Added on every load and removed by NavigationService_Navigating once a navigation is
        ' allowed, so each visit adds it once.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Panels.Focus()
        RefreshTimer.Start()
        RefreshLockdownPackageTimer.Start()

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' The timers are stopped but kept, so the next Loaded restarts the same instances rather than
    ''' creating new ones.
    ''' </summary>
    Private Sub LockDown_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
        RefreshLockdownPackageTimer.Stop()
    End Sub

    ''' <summary>
    ''' Forces the Visibility bindings of LockdownButtons and Panels to re-read their sources, so
    ''' visibility reflects the current state when the page appears.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        LockdownButtons.GetBindingExpression(VisibilityProperty).UpdateTarget()
        Panels.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub

    Private Sub Sites_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            ' Returns early while SitePanels does not exist yet, so a selection change that comes
            ' before that element is created does nothing.
            If SitePanels Is Nothing Then Return

            If Sites.SelectedItem IsNot Nothing AndAlso TypeOf Sites.SelectedItem Is Site Then
                Dim selectedSite As Site = CType(Sites.SelectedItem, Site)

                ' A deferred query with ICU panels left out; it is evaluated when the bound list
                ' enumerates it, not here.
                Dim filteredPanels = From p In selectedSite.Panels Where Not TypeOf p Is ICU Select p
                SitePanels.DataContext = filteredPanels

                ' Flattens the assigned doors of every door group, keeping only wireless doors
                ' that have a gateway. SelectMany does not remove duplicates, so a door assigned
                ' to two groups appears twice.
                Dim devices = selectedSite.DoorGroups.SelectMany(Function(dg) dg.AssignedDoors.Where(Function(epd) epd.Gateway IsNot Nothing AndAlso epd.IsWireless))
                EPlexDoors.DataContext = devices

                ' Status is refreshed after binding, so the list shows the doors at once and their
                ' state follows.
                For Each siteDoorGroup In selectedSite.DoorGroups
                    siteDoorGroup.RefreshAssignedDoorsStatus()
                Next
            Else
                SitePanels.DataContext = Nothing
                EPlexDoors.DataContext = Nothing
            End If
        Catch ex As System.Security.SecurityException
            Dim title As String = LocalizationExtension.GetResource("Lockdown", Nothing)
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Starts from the generic prompt but is replaced by the inner exception's message when
            ' there is one. The log entry joins a heading, the full exception text and the stack
            ' trace, separated by new lines.
            Dim message As String = LocalizationExtension.GetResource("ErrorPrompt", Nothing)

            If ex.InnerException IsNot Nothing Then
                message = ex.InnerException.Message
            End If

            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Lockdown Site Selection Error", Environment.NewLine, ex.ToString, ex.StackTrace))

            MessageBox.Show(message, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the same door query as the site selection handler when the door list loads. Errors
    ''' are shown only when an inner exception carries a message and are otherwise silently dropped.
    ''' </summary>
    Private Sub SiteEPlexDoors_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Sites.SelectedItem IsNot Nothing AndAlso TypeOf Sites.SelectedItem Is Site Then
                Dim devices = CType(Sites.SelectedItem, Site).DoorGroups.SelectMany(Function(dg) dg.AssignedDoors.Where(Function(epd) epd.Gateway IsNot Nothing AndAlso epd.IsWireless))
                EPlexDoors.DataContext = devices

                For Each siteDoorGroup In CType(Sites.SelectedItem, Site).DoorGroups
                    siteDoorGroup.RefreshAssignedDoorsStatus()
                Next
            Else
                EPlexDoors.DataContext = Nothing
            End If
        Catch ex As Exception
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message IsNot Nothing Then
                MessageBox.Show(ex.InnerException.Message, LocalizationExtension.GetResource("EPlex", Nothing), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebinds the non-ICU panels of the selected site whenever the panel list loads, and clears
    ''' the binding when no Site is selected.
    ''' </summary>
    Private Sub SitePanels_Loaded(sender As Object, e As RoutedEventArgs)
        If Sites.SelectedItem IsNot Nothing AndAlso TypeOf Sites.SelectedItem Is Site Then
            Dim filteredPanels = From p In CType(Sites.SelectedItem, Site).Panels Where Not TypeOf p Is ICU Select p
            SitePanels.DataContext = filteredPanels
        Else
            SitePanels.DataContext = Nothing
        End If
    End Sub

    Private Sub EnableLockdown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles EnableLockdown.Click
        ' Each panel has its own Try, so one failure does not stop the rest; a lost database
        ' connection is skipped silently, and other failures name that panel in the message. Every
        ' selected panel is passed LockDownStatus.Unlocked.
        For Each currentPanel As Panel In Panels.SelectedItems
            Try
                currentPanel.ChangeLockDownState(Enums.LockDownStatus.Unlocked)
            Catch ex As System.Security.SecurityException
                Dim title As String = LocalizationExtension.GetResource("Lockdown", Nothing)
                Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), title)
                MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseConnectionLostException
                'Do Nothing
            Catch ex As Exception
                Dim message As String = String.Format(LocalizationExtension.GetResource("LockdownEnableFailed", Nothing), currentPanel.Name)

                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Lockdown Enable Error", Environment.NewLine, ex.ToString, ex.StackTrace))

                MessageBox.Show(message, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Next

        ' Doors are changed together in one call under the current thread's principal. The failure
        ' message is formatted with an empty string because no single door can be named, and
        ' nothing is called when no doors are selected.
        Dim eplexArray As EPlexDoor() = EPlexDoors.SelectedItems.Cast(Of EPlexDoor).ToArray()
        Try
            If eplexArray.Count > 0 Then EPlexDoor.ChangeLockDownState(System.Threading.Thread.CurrentPrincipal, eplexArray, Enums.LockDownStatus.Unlocked)
        Catch ex As System.Security.SecurityException
            Dim title As String = LocalizationExtension.GetResource("Lockdown", Nothing)
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = String.Format(LocalizationExtension.GetResource("LockdownEnableFailed", Nothing), String.Empty)

            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Lockdown Enable Error", Environment.NewLine, ex.ToString, ex.StackTrace))

            MessageBox.Show(message, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub DisableLockdown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DisableLockdown.Click
        ' Mirrors EnableLockdown_Click, passing LockDownStatus.Locked and the Disable messages
        ' instead.
        For Each currentPanel As Panel In Panels.SelectedItems
            Try
                currentPanel.ChangeLockDownState(Enums.LockDownStatus.Locked)
            Catch ex As System.Security.SecurityException
                Dim title As String = LocalizationExtension.GetResource("Lockdown", Nothing)
                Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), title)
                MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseConnectionLostException
                'Do Nothing
            Catch ex As Exception
                Dim message As String = String.Format(LocalizationExtension.GetResource("LockdownDisableFailed", Nothing), currentPanel.Name)

                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Lockdown Disable Error", Environment.NewLine, ex.ToString, ex.StackTrace))

                MessageBox.Show(message, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Next

        ' Same batched door call as in EnableLockdown_Click, with LockDownStatus.Locked.
        Dim eplexArray As EPlexDoor() = EPlexDoors.SelectedItems.Cast(Of EPlexDoor).ToArray()
        Try
            If eplexArray.Count > 0 Then EPlexDoor.ChangeLockDownState(System.Threading.Thread.CurrentPrincipal, eplexArray, Enums.LockDownStatus.Locked)
        Catch ex As System.Security.SecurityException
            Dim title As String = LocalizationExtension.GetResource("Lockdown", Nothing)
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = String.Format(LocalizationExtension.GetResource("LockdownDisableFailed", Nothing), String.Empty)

            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Lockdown Disable Error", Environment.NewLine, ex.ToString, ex.StackTrace))

            MessageBox.Show(message, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Always true, so leaving the page depends only on DatabaseState.CanConnect.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Return True
    End Function

    ''' <summary>
    ''' The new SiteViewModel becomes the page's DataContext before the site is selected in Sites.
    ''' </summary>
    Public Sub Initialize(ByVal site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        Sites.SelectedItem = site
    End Sub

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' When leaving is allowed, the handler removes itself so it does not keep running after the
    ''' page is gone; Loaded adds it again on the next visit. Otherwise the navigation is cancelled
    ''' and the user stays on this page.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        '   If confirming.. 
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub
End Class
