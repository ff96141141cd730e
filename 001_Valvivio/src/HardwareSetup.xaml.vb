Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class HardwareSetup
    Inherits System.Windows.Controls.Page
    Implements IAuroraSetupControl, System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Stays empty until the constructor points Source at the style resource.
    ''' </summary>
    Private stylesDictionary As New ResourceDictionary
    Private _previousTabIndex As Integer = 0

    Private _pageManager As AuroraSetupPageManager

    ''' <summary>
    ''' Set once by InitializeComponent so that repeated calls load the XAML only once per instance.
    ''' </summary>
    Private _contentLoaded As Boolean

    ''' <summary>
    ''' These fields stay Nothing until InitializeComponent has loaded the XAML, so constructor code
    ''' placed before that call must not touch them.
    ''' </summary>
    Friend WithEvents HardwareSetup As Global.Valvivio.HardwareSetup
    Friend WithEvents Root As Grid
    Friend WithEvents WindowContent As Grid
    Friend WithEvents SiteInfoSection As Grid
    Friend WithEvents AddPanel As Telerik.Windows.Controls.RadSplitButton
    Friend WithEvents HardwareTypes As ListBox
    Friend WithEvents SiteSelectionSection As StackPanel
    Friend WithEvents SitesListing As ComboBox
    Friend WithEvents PanelTabs As TabControl
    Friend WithEvents AllHardwareTab As TabItem
    Friend WithEvents AllDevicesContainer As Grid
    Friend WithEvents AllPanelsSection As GroupBox
    Friend WithEvents AllPanelsGrid As Telerik.Windows.Controls.RadGridView
    Friend WithEvents DeletePanelColumn As Telerik.Windows.Controls.GridViewColumn
    Friend WithEvents VideoDevicesSection As GroupBox
    Friend WithEvents AllVideoDevicesGrid As Telerik.Windows.Controls.RadGridView
    Friend WithEvents DeleteVideoDeviceColumn As Telerik.Windows.Controls.GridViewColumn
    Friend WithEvents BanksSection As GroupBox
    Friend WithEvents Banks As Telerik.Windows.Controls.RadGridView
    Friend WithEvents DeleteBankColumn As Telerik.Windows.Controls.GridViewColumn
    Friend WithEvents DoorGroupSection As GroupBox
    Friend WithEvents AllDoorGroupsGrid As Telerik.Windows.Controls.RadGridView
    Friend WithEvents DeleteDoorGroupColumn As Telerik.Windows.Controls.GridViewColumn
    Friend WithEvents ACUsTab As TabItem
    Friend WithEvents ACUs_Details As GroupBox
    Friend WithEvents PanelListing As ComboBox
    Friend WithEvents UnitDetailsContent As Grid
    Friend WithEvents ACUSetupTab As TabControl
    Friend WithEvents ACUPanelSetupTab As TabItem
    Friend WithEvents AcuPanelSetup As Global.Valvivio.PanelSetup
    Friend WithEvents DoorsSetupTab As TabItem
    Friend WithEvents doorsSetup As Global.Valvivio.DoorsSetup
    Friend WithEvents AuxOutputsSetupTab As TabItem
    Friend WithEvents auxiliaryOutputsSetup As Global.Valvivio.AuxiliaryOutputsSetup
    Friend WithEvents InputsSetupTab As TabItem
    Friend WithEvents inputsSetup As Global.Valvivio.InputsSetup
    Friend WithEvents IOCBsSetupTab As TabItem
    Friend WithEvents iocbsSetup As Global.Valvivio.IOCBsSetup
    Friend WithEvents GlobalIOSetupTab As TabItem
    Friend WithEvents globalIORuleSetup As Global.Valvivio.GlobalIORuleSetup
    Friend WithEvents AdditionalSettingsTab As TabItem
    Friend WithEvents ACUInformationSetup As Global.Valvivio.ACUInformationSetup
    Friend WithEvents JumperSetup As Global.Valvivio.JumperSetup
    Friend WithEvents DoorGroupTab As TabItem
    Friend WithEvents DoorGroupListing As ComboBox
    Friend WithEvents DoorGroup_Details As Grid
    Friend WithEvents DoorGroupSetup As Global.Valvivio.DoorGroupSetup
    Friend WithEvents ElevatorsTab As TabItem
    Friend WithEvents AddBankButton As Button
    Friend WithEvents ElevatorBankListing As ComboBox
    Friend WithEvents Elevators_Details As Grid
    Friend WithEvents bankSetup As Global.Valvivio.ElevatorBankSetup
    Friend WithEvents VideoDeviceTab As TabItem
    Friend WithEvents VideoDeviceDetails As GroupBox
    Friend WithEvents VideoDeviceListing As ComboBox
    Friend WithEvents VideoDeviceDetailsContent As Grid
    Friend WithEvents VideoDeviceSetupControl As Global.Valvivio.VideoDeviceSetup
    Friend WithEvents IntrusionTab As TabItem
    Friend WithEvents Intrusion_Details As GroupBox
    Friend WithEvents IntrusionListing As ComboBox
    Friend WithEvents IntrusionSetup As Grid
    Friend WithEvents IntrusionSetupControl As Global.Valvivio.IntrusionSetup

    Public Sub New()
        ' The page manager is created before InitializeComponent so it already exists if any
        ' handler fired while the XAML loads reaches it.
        _pageManager = New AuroraSetupPageManager With {.Owner = Me}

        InitializeComponent()

        ' Setting Source loads the dictionary at once, so a missing or malformed resource throws
        ' here and the page is never constructed.
        stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/Aurora;component/hardwaresetup.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        ' The handler is looked up by name on this instance, so a renamed handler or one with the
        ' wrong signature throws at load time instead of compiling.
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
End Class
