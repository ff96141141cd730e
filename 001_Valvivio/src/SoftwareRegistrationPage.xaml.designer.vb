Option Strict On
Option Explicit On

'''<summary>
'''SoftwareRegistrationPage
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class SoftwareRegistrationPage
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",8)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents DeleteLicense As System.Windows.Input.CommandBinding
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",39)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Root As System.Windows.Controls.Grid
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",66)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ContactDetailsTab As System.Windows.Controls.TabItem
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",73)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents CustomerInfo As System.Windows.Controls.GroupBox
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",75)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ClientInformation As Global.Valvivio.ApplicationContactView
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",95)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents DealerInfo As System.Windows.Controls.GroupBox
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",97)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents DealerInformation As Global.Valvivio.ApplicationContactView
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",145)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents LicenseDetailsTab As System.Windows.Controls.TabItem
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",151)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents LicenseInformation As System.Windows.Controls.Grid
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",262)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents AddAdditionalLicense As Telerik.Windows.Controls.RadSplitButton
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",469)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents OtherAdditionalLicenseTypes As System.Windows.Controls.ListBox
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",545)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ReverseNetworkCountText As System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",558)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents EnterpriseCountText As System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",631)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ClientVersion As System.Windows.Controls.Label
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",644)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents MachineKeyPrompt As System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",650)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents MachineKey As System.Windows.Controls.TextBox
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",675)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents RegisterSoftware As System.Windows.Controls.Button
    
    #End ExternalSource
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/Aurora;component/softwareregistrationpage.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate Implements System.Windows.Markup.IComponentConnector._CreateDelegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.DeleteLicense = CType(target,System.Windows.Input.CommandBinding)
            
            #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",8)
            AddHandler Me.DeleteLicense.Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.DeleteLicense_Executed)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",8)
            AddHandler Me.DeleteLicense.CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.DeleteLicense_CanExecute)
            
            #End ExternalSource
            
            Return
        End If
        If (connectionId = 2) Then
            Me.Root = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 3) Then
            Me.ContactDetailsTab = CType(target,System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 4) Then
            Me.CustomerInfo = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.ClientInformation = CType(target,Global.Valvivio.ApplicationContactView)
            Return
        End If
        If (connectionId = 6) Then
            Me.DealerInfo = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.DealerInformation = CType(target,Global.Valvivio.ApplicationContactView)
            Return
        End If
        If (connectionId = 8) Then
            Me.LicenseDetailsTab = CType(target,System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 9) Then
            Me.LicenseInformation = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 10) Then
            Me.AddAdditionalLicense = CType(target,Telerik.Windows.Controls.RadSplitButton)
            
            #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",265)
            AddHandler Me.AddAdditionalLicense.Click, New System.Windows.RoutedEventHandler(AddressOf Me.AddAdditionalLicense_Click)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",265)
            AddHandler CType(Me.AddAdditionalLicense,System.Windows.UIElement).PreviewKeyDown, New System.Windows.Input.KeyEventHandler(AddressOf Me.AddAdditionalLicense_PreviewKeyDown)
            
            #End ExternalSource
            
            Return
        End If
        If (connectionId = 11) Then
            Me.OtherAdditionalLicenseTypes = CType(target,System.Windows.Controls.ListBox)
            
            #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",469)
            AddHandler Me.OtherAdditionalLicenseTypes.PreviewMouseDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.OtherAdditionalLicenseTypes_PreviewMouseDown)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",469)
            AddHandler Me.OtherAdditionalLicenseTypes.KeyDown, New System.Windows.Input.KeyEventHandler(AddressOf Me.AddAdditionalLicense_PreviewKeyDown)
            
            #End ExternalSource
            
            Return
        End If
        If (connectionId = 12) Then
            Me.ReverseNetworkCountText = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 13) Then
            Me.EnterpriseCountText = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 14) Then
            Me.ClientVersion = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 15) Then
            Me.MachineKeyPrompt = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 16) Then
            Me.MachineKey = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 17) Then
            Me.RegisterSoftware = CType(target,System.Windows.Controls.Button)
            
            #ExternalSource("..\..\..\Views\Global\SoftwareRegistrationPage.xaml",675)
            AddHandler Me.RegisterSoftware.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RegisterSoftware_Click)
            
            #End ExternalSource
            
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
