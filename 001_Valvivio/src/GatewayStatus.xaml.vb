' Code-behind for a gateway status tile that adds gateway-specific commands to the togglable
' device status base class. Each command is a shared RoutedCommand paired with an Executed handler
' and a CanExecute handler. Executed takes the Gateway from the DataContext of the element that
' raised the command, makes one Gateway call, and turns any failure into a localized modal message
' box. CanExecute checks roles on the current thread principal: Master or Administrator for
' operational commands, and View-GatewayStatus for the four status refresh commands. The
' constructor must finish InitializeComponent before it passes the named elements to the base
' class.
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Input
Imports Aurora.Common.Behaviours
' Threading.Thread below is System.Threading's; the System.Windows import would otherwise give System.Windows.Threading.
Imports Threading = System.Threading

Partial Public Class GatewayStatus
    Inherits AuroraTogglableDeviceStatus

#Region " Initialize "
    ''' <summary>
    ''' First throws InvalidOperationException when ApplicationSettings.DefaultDeviceImages has
    ''' no Gateway entry, so that entry must exist before any tile is created.
    ''' </summary>
    Public Sub New()

        InitializeComponent()
        ' InitializeComponent has to run first, because RootElement and DeviceImage are named XAML
        ' elements that it creates. Before that call they are Nothing when handed to the base
        ' Initialize.
        MyBase.Initialize(RootElement, DeviceImage)

        '*** Initialize Default Image PropertyChanged
        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.Gateway))

    End Sub
#End Region

#Region " PropertyHasChanged "
    ''' <summary>
    ''' The body is empty, so any PropertyChanged notification that reaches this override causes no
    ''' reaction in this tile.
    ''' </summary>
    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub
#End Region

#Region " RoutedCommands "

    ''' <summary>
    ''' Shared, so one command instance serves every GatewayStatus tile. The two handlers that
    ''' follow have the ExecutedRoutedEventHandler and CanExecuteRoutedEventHandler signatures that
    ''' a CommandBinding for this command expects.
    ''' </summary>
    Public Shared JoinOnCommand As New RoutedCommand
    ''' <summary>
    ''' The work is one synchronous call on the Gateway, made on the thread that raised the command,
    ''' so that thread waits for SendJoin to return before any message box appears.
    ''' </summary>
    Private Sub JoinOnCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Every Exception-derived failure from the DataContext lookup or the gateway call ends
        ' here, so none escapes the handler to the dispatcher.
        Try
            ' OriginalSource is typed Object, so DataContext is resolved by late binding at run
            ' time. A source without that member throws MissingMemberException, which falls to the
            ' generic Catch. TryCast yields Nothing for a DataContext that is not a Gateway, and
            ' the next line then does nothing and shows no message.
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' This call differs from the JoinOff handler's only in its Boolean argument, True here
            ' and False there.
            If selectedGateway IsNot Nothing Then selectedGateway.SendJoin(True)
        Catch ex As Security.SecurityException
            ' The SecurityException Catch must stay above Catch ex As Exception. Visual Basic
            ' takes the first matching Catch, so placed below it this branch would never run.
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("JoinOn", Nothing)
            ' The localized action name is the single String.Format argument, so it appears
            ' wherever the NoPermission text has {0}. It is also the box caption. MessageBox.Show
            ' blocks until OK is pressed.
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Any other failure, a late-binding failure on DataContext included, gets a fixed
            ' localized text. The exception itself is not shown, so its details do not reach the
            ' user.
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotJoinOn", Nothing), ResourceTools.LocalizationExtension.GetResource("JoinOn", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' WPF requeries this handler whenever CommandManager decides state may have changed. The
    ''' result enables or disables every source bound to JoinOnCommand.
    ''' </summary>
    Private Sub JoinOnCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Either role enables the command. OrElse skips the Administrator check once Master
        ' matches. If neither matches, CanExecute is False, bound buttons or menu items are
        ' disabled, and Executed is not invoked for them.
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared JoinOffCommand As New RoutedCommand
    ''' <summary>
    ''' Same pattern as JoinOn: the Gateway is taken from DataContext, one call is made, and
    ''' failures are mapped to the JoinOff and CannotJoinOff resource keys.
    ''' </summary>
    Private Sub JoinOffCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If selectedGateway IsNot Nothing Then selectedGateway.SendJoin(False)
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("JoinOff", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotJoinOff", Nothing), ResourceTools.LocalizationExtension.GetResource("JoinOff", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub JoinOffCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Same Master or Administrator gate as JoinOn, evaluated separately each time the command
        ' is requeried.
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared RebootGatewayCommand As New RoutedCommand
    ''' <summary>
    ''' No confirmation step exists here. Once CanExecute allows the command, one invocation calls
    ''' Reboot directly.
    ''' </summary>
    Private Sub RebootGatewayCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If selectedGateway IsNot Nothing Then selectedGateway.Reboot()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("RebootGateway", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotRebootGateway", Nothing), ResourceTools.LocalizationExtension.GetResource("RebootGateway", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Gated on Master or Administrator like the other operational commands.
    ''' </summary>
    Private Sub RebootGatewayCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared RebootRoutersCommand As New RoutedCommand
    ''' <summary>
    ''' The routers are reached only through the selected Gateway object; the tile never addresses
    ''' them itself.
    ''' </summary>
    Private Sub RebootRoutersCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If selectedGateway IsNot Nothing Then selectedGateway.RebootRouters()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("RebootAllRouters", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' The error text key here is the caption key with Cannot prefixed: RebootAllRouters
            ' pairs with CannotRebootAllRouters.
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotRebootAllRouters", Nothing), ResourceTools.LocalizationExtension.GetResource("RebootAllRouters", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub RebootRoutersCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared IdentityofGatewayCommand As New RoutedCommand
    ''' <summary>
    ''' Identify is called on the gateway object that owns this tile's DataContext, not on a device
    ''' chosen elsewhere.
    ''' </summary>
    Private Sub IdentityofGatewayCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If selectedGateway IsNot Nothing Then selectedGateway.Identify()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("IdentityOfGateway", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' The error key is not always Cannot plus the caption key. Here the caption key
            ' IdentityOfGateway pairs with CannotIdentifyGateway, so check both when renaming
            ' resources.
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotIdentifyGateway", Nothing), ResourceTools.LocalizationExtension.GetResource("IdentityOfGateway", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub IdentityofGatewayCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared IdentityofAllRoutersCommand As New RoutedCommand
    Private Sub IdentityofAllRoutersCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' Router-wide identification goes through IdentifyAllRouters on the gateway. The
            ' handler passes no router list and no parameter.
            If selectedGateway IsNot Nothing Then selectedGateway.IdentifyAllRouters()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("IdentityOfAllRouters", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotIdentifyAllRouters", Nothing), ResourceTools.LocalizationExtension.GetResource("IdentityOfAllRouters", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub IdentityofAllRoutersCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared IdentityofAllLocksCommand As New RoutedCommand
    Private Sub IdentityofAllLocksCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' Lock-wide identification goes through IdentifyAllLocks on the same gateway object.
            If selectedGateway IsNot Nothing Then selectedGateway.IdentifyAllLocks()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("IdentityOfAllLocks", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotIdentifyAllLocks", Nothing), ResourceTools.LocalizationExtension.GetResource("IdentityOfAllLocks", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub IdentityofAllLocksCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared IdentityofAllDevicesCommand As New RoutedCommand
    Private Sub IdentityofAllDevicesCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' The command name says AllDevices, but the Gateway method is IdentifyAll. The
            ' resource keys follow the method: IdentityOfAll and CannotIdentifyAll.
            If selectedGateway IsNot Nothing Then selectedGateway.IdentifyAll()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("IdentityOfAll", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotIdentifyAll", Nothing), ResourceTools.LocalizationExtension.GetResource("IdentityOfAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub IdentityofAllDevicesCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared StatusofGatewayCommand As New RoutedCommand
    Private Sub StatusofGatewayCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' A status request for the gateway alone. It is one of the four commands gated by
            ' View-GatewayStatus below.
            If selectedGateway IsNot Nothing Then selectedGateway.RefreshGatewayStatus()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("StatusOfGateway", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' The error key is CannotStatusOfGateway and the caption key is StatusOfGateway.
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotStatusOfGateway", Nothing), ResourceTools.LocalizationExtension.GetResource("StatusOfGateway", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub StatusofGatewayCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Status refreshes use the single View-GatewayStatus role. A principal that holds only
        ' Master or Administrator gets CanExecute False here unless it also holds
        ' View-GatewayStatus.
        If (Threading.Thread.CurrentPrincipal.IsInRole("View-GatewayStatus")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared StatusofAllRoutersCommand As New RoutedCommand
    Private Sub StatusofAllRoutersCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If selectedGateway IsNot Nothing Then selectedGateway.RefreshAllRoutersStatus()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("StatusOfAllRouters", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotStatusOfAllRouters", Nothing), ResourceTools.LocalizationExtension.GetResource("StatusOfAllRouters", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub StatusofAllRoutersCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Same View-GatewayStatus check as the gateway status command, independent of the Master
        ' and Administrator roles.
        If (Threading.Thread.CurrentPrincipal.IsInRole("View-GatewayStatus")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared StatusofAllLocksCommand As New RoutedCommand
    Private Sub StatusofAllLocksCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If selectedGateway IsNot Nothing Then selectedGateway.RefreshAllLockStatus()
        Catch ex As Security.SecurityException
            ' Both lookups in this handler use the key StatusofAllLocks exactly as written. A
            ' resource rename has to keep both calls in step.
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("StatusofAllLocks", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotStatusOfAllLocks", Nothing), ResourceTools.LocalizationExtension.GetResource("StatusofAllLocks", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub StatusofAllLocksCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("View-GatewayStatus")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared StatusofAllDevicesCommand As New RoutedCommand
    Private Sub StatusofAllDevicesCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' RefreshAllStatus is the device-wide status call. Its resource keys are StatusOfAll
            ' and CannotStatusOfAll.
            If selectedGateway IsNot Nothing Then selectedGateway.RefreshAllStatus()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("StatusOfAll", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotStatusOfAll", Nothing), ResourceTools.LocalizationExtension.GetResource("StatusOfAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub StatusofAllDevicesCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' The fourth and last command gated on View-GatewayStatus.
        If (Threading.Thread.CurrentPrincipal.IsInRole("View-GatewayStatus")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared RequestNetworkQualityStatusCommand As New RoutedCommand
    Private Sub RequestNetworkQualityStatusCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' The command name speaks of network quality, but the Gateway call is
            ' ZigbeeNetworkTopology. Search for that method name when tracing what this command
            ' does.
            If selectedGateway IsNot Nothing Then selectedGateway.ZigbeeNetworkTopology()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("RequestNetworkQualityStatus", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotRequestNetworkQualityStatus", Nothing), ResourceTools.LocalizationExtension.GetResource("RequestNetworkQualityStatus", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub RequestNetworkQualityStatusCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Unlike the status refresh commands, this status request is gated on Master or
        ' Administrator, not View-GatewayStatus.
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared IdentityandStatusofAllDevicesCommand As New RoutedCommand
    Private Sub IdentityandStatusofAllDevicesCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' This handler calls its own Gateway method rather than invoking the IdentifyAll and
            ' RefreshAllStatus handlers above. It is gated on Master or Administrator.
            If selectedGateway IsNot Nothing Then selectedGateway.IdentityandStatusofAllDevices()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("IdentityandStatusOfAllDevices", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotIdentifyandStatusOfAllDevices", Nothing), ResourceTools.LocalizationExtension.GetResource("IdentityandStatusOfAllDevices", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub IdentityandStatusofAllDevicesCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared ChangeZigbeeChannelCommand As New RoutedCommand
    Private Sub ChangeZigbeeChannelCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            ' The only command that reads e.Parameter. CInt converts it: a Parameter of "15"
            ' becomes 15, and Nothing becomes 0, which is passed to ChangeZigbeeChannel unchecked.
            ' A non-numeric string such as "abc" throws InvalidCastException before the gateway is
            ' called.
            If selectedGateway IsNot Nothing Then selectedGateway.ChangeZigbeeChannel(CInt(e.Parameter))
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("ChangeZigbeeChannel", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Conversion failures from CInt land here as well as gateway failures, so the user
            ' sees the same CannotChangeZigbeeChannel text for both.
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotChangeZigbeeChannel", Nothing), ResourceTools.LocalizationExtension.GetResource("ChangeZigbeeChannel", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub ChangeZigbeeChannelCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Public Shared UpdateFirmwareCommand As New RoutedCommand
    Private Sub UpdateFirmwareCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim selectedGateway As Gateway = TryCast(e.OriginalSource.DataContext, Gateway)
            If selectedGateway IsNot Nothing Then selectedGateway.UpdateFirmware()
        Catch ex As Security.SecurityException
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("UpdateFirmware", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), message), message, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ve As ValidationException
            ' This is the only branch that shows the exception's own Message text instead of a
            ' resource string. Whatever message the thrown ValidationException carries reaches the
            ' user unchanged.
            MessageBox.Show(ve.Message, ResourceTools.LocalizationExtension.GetResource("UpdateFirmware", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Any other firmware failure gets the fixed CannotUpdateFirmware text under the
            ' UpdateFirmware caption.
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CannotUpdateFirmware", Nothing), ResourceTools.LocalizationExtension.GetResource("UpdateFirmware", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub UpdateFirmwareCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Firmware updates share the Master or Administrator gate used by the other operational
        ' commands.
        If (Threading.Thread.CurrentPrincipal.IsInRole("Master")) OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then e.CanExecute = True Else e.CanExecute = False
    End Sub
#End Region

End Class
