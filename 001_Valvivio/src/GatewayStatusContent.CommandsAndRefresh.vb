' Hosts the gateway status view's routed commands, a periodic refresh timer and right-click row
' selection for the gateway grid. Each shared RoutedCommand has an Executed handler and a
' CanExecute handler here. Each Executed handler takes the Gateway from the DataContext of the
' element that raised the command, calls one gateway operation, and turns any exception into a
' localized message box. Each CanExecute handler checks the current thread principal's roles:
' Master or Administrator for control operations, and View-GatewayStatus for the four status
' queries. A lazily created DispatcherTimer reloads gateways, door groups and unassigned doors
' every ten seconds; Loaded starts it and Unloaded stops it.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports System.Security
Imports System.Windows.Input
Imports Valvivio.ResourceTools

Partial Public Class GatewayStatusContent
    Inherits UserControl


    ''' <summary>
    ''' Backing field for RefreshTimer; it stays Nothing until the property is first read, so the
    ''' timer is built only once per control instance.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

    ''' <summary>
    ''' Creates the timer on first read, hooks its Tick to RefreshDevices and starts it at once.
    ''' Because the first read always starts the timer, the Start in the Loaded handler does nothing
    ''' on first load but restarts the timer after Unloaded has stopped it.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                ' RefreshDevices takes no parameters; VB relaxed delegate conversion lets it
                ' handle Tick without the sender and EventArgs. A DispatcherTimer raises Tick on
                ' the dispatcher thread, so the refresh runs on the UI thread.
                AddHandler _refreshTimer.Tick, AddressOf RefreshDevices
                ' TimeSpan(hours, minutes, seconds), so (0, 0, 10) gives a ten-second interval
                ' between refreshes.
                _refreshTimer.Interval = New TimeSpan(0, 0, 10)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

#Region " Commands "
    ''' <summary>
    ''' Commands are Shared, so every instance of this control raises and handles the same
    ''' RoutedCommand objects; the handler pairs below are named after them.
    ''' </summary>
    Public Shared JoinOnCommand As New RoutedCommand()
    Public Shared JoinOffCommand As New RoutedCommand()
    Public Shared RebootGatewayCommand As New RoutedCommand()
    Public Shared RebootRoutersCommand As New RoutedCommand()
    Public Shared IdentityofGatewayCommand As New RoutedCommand()
    Public Shared IdentityofAllRoutersCommand As New RoutedCommand()
    Public Shared IdentityofAllLocksCommand As New RoutedCommand()
    Public Shared IdentityofAllDevicesCommand As New RoutedCommand()
    Public Shared StatusofGatewayCommand As New RoutedCommand()
    Public Shared StatusofAllRoutersCommand As New RoutedCommand()
    Public Shared StatusofAllLocksCommand As New RoutedCommand()
    Public Shared StatusofAllDevicesCommand As New RoutedCommand()
    Public Shared RequestNetworkQualityStatusCommand As New RoutedCommand()
    Public Shared IdentityandStatusofAllDevicesCommand As New RoutedCommand()
    Public Shared ChangeZigbeeChannelCommand As New RoutedCommand()
    Public Shared UpdateFirmwareCommand As New RoutedCommand()
#End Region


    ''' <summary>
    ''' Timer tick body: reloads the gateway list, then each gateway's status, then the door groups
    ''' of every site the user can reach, then the unassigned doors. An exception thrown here is not
    ''' caught in this method.
    ''' </summary>
    Private Sub RefreshDevices()

        ' The collection is refreshed before the loop below, so the status refresh runs over the
        ' refreshed list of gateways.
        ApplicationSettings.Gateways.Refresh(False)

        For Each g In ApplicationSettings.Gateways
            g.RefreshStatus()
        Next

        ' The current principal must be a ValvivioPrincipal here, because TryCast gives Nothing
        ' for any other principal type. Door groups are gathered from every site of that
        ' principal.
        For Each dg In (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.SelectMany(Function(s) s.DoorGroups))
            ' SelectMany flattens the sites into one sequence of door groups. For example, two
            ' sites with three and two groups give five Refresh calls.
            dg.Refresh(False)
        Next

        ' Runs last, after the gateways and door groups have been refreshed in this tick.
        ApplicationSettings.RefreshUnassignedEPlexDoors()

    End Sub

#Region " Gateway Commands "

    

    ''' <summary>
    ''' e.OriginalSource is typed Object, so .DataContext is resolved by late binding at run time.
    ''' If the source has no such member, the resulting exception falls to the general Catch. If the
    ''' DataContext is not a Gateway, TryCast gives Nothing and nothing is sent.
    ''' </summary>
    Private Sub JoinOnCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                ' True asks the gateway to start joining; the Join Off handler sends False through
                ' the same call.
                Gateway.SendJoin(True)
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("JoinOn", Nothing))
            ' The NoPermission resource is a format string, and the command caption fills its
            ' placeholder. The same caption is also the box title.
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            ' Any other failure shows a fixed CannotJoinOn text; the exception's own message is
            ' not shown.
            MessageBox.Show(LocalizationExtension.GetResource("CannotJoinOn", Nothing), LocalizationExtension.GetResource("JoinOn", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Enabled when the principal is in either the Master or the Administrator role. If neither
    ''' role is present, WPF disables the controls bound to this command.
    ''' </summary>
    Private Sub JoinOnCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Same flow as Join On, but it sends SendJoin(False) and uses the JoinOff and CannotJoinOff
    ''' resources for its messages.
    ''' </summary>
    Private Sub JoinOffCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.SendJoin(False)
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("JoinOff", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotJoinOff", Nothing), LocalizationExtension.GetResource("JoinOff", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same Master-or-Administrator rule as Join On.
    ''' </summary>
    Private Sub JoinOffCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls Reboot on the selected gateway. The error boxes use the RebootGateway caption.
    ''' </summary>
    Private Sub RebootGatewayCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.Reboot()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("RebootGateway", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotRebootGateway", Nothing), LocalizationExtension.GetResource("RebootGateway", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Rebooting requires Master or Administrator.
    ''' </summary>
    Private Sub RebootGatewayCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls RebootRouters on the gateway whose row raised the command. Its messages use the
    ''' RebootAllRouters resources.
    ''' </summary>
    Private Sub RebootRoutersCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.RebootRouters()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("RebootAllRouters", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotRebootAllRouters", Nothing), LocalizationExtension.GetResource("RebootAllRouters", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Master or Administrator only.
    ''' </summary>
    Private Sub RebootRoutersCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls Identify on the gateway. A general failure shows the CannotIdentifyGateway text under
    ''' the IdentityOfGateway caption.
    ''' </summary>
    Private Sub IdentityofGatewayCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.Identify()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("IdentityOfGateway", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotIdentifyGateway", Nothing), LocalizationExtension.GetResource("IdentityOfGateway", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Identify commands are gated by Master or Administrator, not by the status-view role.
    ''' </summary>
    Private Sub IdentityofGatewayCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls IdentifyAllRouters on the gateway taken from the DataContext. The messages use the
    ''' IdentityOfAllRouters resources.
    ''' </summary>
    Private Sub IdentityofAllRoutersCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.IdentifyAllRouters()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("IdentityOfAllRouters", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotIdentifyAllRouters", Nothing), LocalizationExtension.GetResource("IdentityOfAllRouters", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Master or Administrator only.
    ''' </summary>
    Private Sub IdentityofAllRoutersCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls IdentifyAllLocks on the gateway. The error captions use the IdentityOfAllLocks
    ''' resource.
    ''' </summary>
    Private Sub IdentityofAllLocksCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.IdentifyAllLocks()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("IdentityOfAllLocks", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotIdentifyAllLocks", Nothing), LocalizationExtension.GetResource("IdentityOfAllLocks", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Master or Administrator only.
    ''' </summary>
    Private Sub IdentityofAllLocksCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls IdentifyAll on the gateway. Its messages use the IdentityOfAll and CannotIdentifyAll
    ''' resources.
    ''' </summary>
    Private Sub IdentityofAllDevicesCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.IdentifyAll()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("IdentityOfAll", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotIdentifyAll", Nothing), LocalizationExtension.GetResource("IdentityOfAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Master or Administrator only.
    ''' </summary>
    Private Sub IdentityofAllDevicesCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls RefreshGatewayStatus on the gateway, for this one gateway only, unlike the timer,
    ''' which walks every gateway.
    ''' </summary>
    Private Sub StatusofGatewayCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.RefreshGatewayStatus()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("StatusOfGateway", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotStatusOfGateway", Nothing), LocalizationExtension.GetResource("StatusOfGateway", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Status queries check only View-GatewayStatus. A principal in Master or Administrator but not
    ''' in View-GatewayStatus gets this command disabled, and a viewer with only that role gets it
    ''' enabled.
    ''' </summary>
    Private Sub StatusofGatewayCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("View-GatewayStatus") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls RefreshAllRoutersStatus on the gateway. Its messages use the StatusOfAllRouters
    ''' resources.
    ''' </summary>
    Private Sub StatusofAllRoutersCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.RefreshAllRoutersStatus()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("StatusOfAllRouters", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotStatusOfAllRouters", Nothing), LocalizationExtension.GetResource("StatusOfAllRouters", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Same View-GatewayStatus rule as the gateway status command.
    ''' </summary>
    Private Sub StatusofAllRoutersCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("View-GatewayStatus") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls RefreshAllLockStatus on the gateway. The caption resource key is StatusofAllLocks, as
    ''' written, for both boxes.
    ''' </summary>
    Private Sub StatusofAllLocksCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.RefreshAllLockStatus()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("StatusofAllLocks", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotStatusOfAllLocks", Nothing), LocalizationExtension.GetResource("StatusofAllLocks", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Same View-GatewayStatus rule.
    ''' </summary>
    Private Sub StatusofAllLocksCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("View-GatewayStatus") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls RefreshAllStatus on the gateway. Its messages use the StatusOfAll resources.
    ''' </summary>
    Private Sub StatusofAllDevicesCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.RefreshAllStatus()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("StatusOfAll", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotStatusOfAll", Nothing), LocalizationExtension.GetResource("StatusOfAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Same View-GatewayStatus rule, the last of the four status queries that use it.
    ''' </summary>
    Private Sub StatusofAllDevicesCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("View-GatewayStatus") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' The network quality request calls ZigbeeNetworkTopology on the gateway.
    ''' </summary>
    Private Sub RequestNetworkQualityStatusCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.ZigbeeNetworkTopology()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("RequestNetworkQualityStatus", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotRequestNetworkQualityStatus", Nothing), LocalizationExtension.GetResource("RequestNetworkQualityStatus", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the status queries above, this one needs Master or Administrator, not
    ''' View-GatewayStatus.
    ''' </summary>
    Private Sub RequestNetworkQualityStatusCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls IdentityandStatusofAllDevices on the gateway. Its messages use the
    ''' IdentityandStatusOfAllDevices resources.
    ''' </summary>
    Private Sub IdentityandStatusofAllDevicesCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.IdentityandStatusofAllDevices()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("IdentityandStatusOfAllDevices", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotIdentifyandStatusOfAllDevices", Nothing), LocalizationExtension.GetResource("IdentityandStatusOfAllDevices", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Master or Administrator only.
    ''' </summary>
    Private Sub IdentityandStatusofAllDevicesCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' The only handler here that uses the command parameter, which carries the target channel.
    ''' </summary>
    Private Sub ChangeZigbeeChannelCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                ' CInt converts the parameter by VB rules. A parameter of "15" gives 15, Nothing
                ' gives 0, and 15.5 rounds to 16. Text that is not a number throws
                ' InvalidCastException, which ends in the CannotChangeZigbeeChannel box.
                Gateway.ChangeZigbeeChannel(CInt(e.Parameter))
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("ChangeZigbeeChannel", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotChangeZigbeeChannel", Nothing), LocalizationExtension.GetResource("ChangeZigbeeChannel", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Master or Administrator only.
    ''' </summary>
    Private Sub ChangeZigbeeChannelCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Calls UpdateFirmware on the gateway. Besides the permission case, it handles validation
    ''' errors separately.
    ''' </summary>
    Private Sub UpdateFirmwareCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try

            Dim Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If Not Gateway Is Nothing Then
                Gateway.UpdateFirmware()
            End If


        Catch ex As Security.SecurityException
            Dim Caption = CStr(LocalizationExtension.GetResource("UpdateFirmware", Nothing))
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Stop)

        Catch ex As System.ComponentModel.DataAnnotations.ValidationException
            MessageBox.Show(ex.Message, LocalizationExtension.GetResource("UpdateFirmware", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)


        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotUpdateFirmware", Nothing), LocalizationExtension.GetResource("UpdateFirmware", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
        End Try
    End Sub
    ''' <summary>
    ''' Master or Administrator only.
    ''' </summary>
    Private Sub UpdateFirmwareCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

#End Region


#Region "Start/Stop Refresh Timer"
    ''' <summary>
    ''' Reading RefreshTimer creates and starts the timer on the first load; on later loads, Start
    ''' resumes the timer that Unloaded stopped.
    ''' </summary>
    Private Sub GatewayStatusContent_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        RefreshTimer.Start()
    End Sub
    ''' <summary>
    ''' Stops the ticks while the control is off screen. The Tick handler stays attached, so a later
    ''' Loaded only needs Start.
    ''' </summary>
    Private Sub GatewayStatusContent_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Unloaded
        RefreshTimer.Stop()
    End Sub
#End Region


    



    ''' <summary>
    ''' Right-clicking the grid selects the row under the pointer and focuses the clicked cell.
    ''' </summary>
    Private Sub GatewayGrid_MouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles GatewayGrid.MouseRightButtonUp


        Dim _element As DependencyObject = CType(e.OriginalSource, DependencyObject)
        ' Walks up the visual tree from the clicked element until it reaches a GridViewCell or
        ' runs out of parents. Clicks on headers or empty grid space find no cell.
        While _element IsNot Nothing AndAlso Not (TypeOf _element Is Telerik.Windows.Controls.GridView.GridViewCell)
            _element = VisualTreeHelper.GetParent(_element)
        End While

        ' No cell ancestor means the click was not on a data cell, so the selection is left
        ' unchanged.
        If _element Is Nothing Then
            Return
        End If

        If TypeOf _element Is GridViewCell Then
            Dim cell As GridViewCell = TryCast(_element, GridViewCell)
            cell.Focus()

            ' Continues from the cell up to its containing GridViewRow, whose DataContext is the
            ' bound item.
            While _element IsNot Nothing AndAlso Not (TypeOf _element Is GridViewRow)
                _element = VisualTreeHelper.GetParent(_element)
            End While

            Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(_element, GridViewRow)

            ' Setting SelectedItem to the row's item makes the right-clicked gateway the grid's
            ' selection.
            GatewayGrid.SelectedItem = row.DataContext

        End If


    End Sub
End Class
