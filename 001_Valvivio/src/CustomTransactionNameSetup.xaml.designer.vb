Option Strict On
Option Explicit On


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class CustomTransactionNameSetup
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    
    Friend WithEvents Root As System.Windows.Controls.Grid
    
    Friend WithEvents AddToggleButton As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents HeaderText As System.Windows.Controls.TextBlock
    
    Friend WithEvents NamePopup As System.Windows.Controls.Primitives.Popup
    
    Friend WithEvents CloseNamePopupButton As System.Windows.Controls.Button
    
    Friend WithEvents DeviceComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents TransactionListBox As System.Windows.Controls.ListBox
    
    Friend WithEvents TransactionListing As Telerik.Windows.Controls.RadGridView
    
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
        Dim resourceLocater As System.Uri = New System.Uri("/Aurora;component/customtransactionnamesetup.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\..\Views\Options\CustomTransactionNameSetup.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.[Delegate]
        Return System.[Delegate].CreateDelegate(delegateType, Me, handler)
    End Function
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            
            #ExternalSource("..\..\..\Views\Options\CustomTransactionNameSetup.xaml",125)
            AddHandler CType(target,System.Windows.Data.CollectionViewSource).Filter, New System.Windows.Data.FilterEventHandler(AddressOf Me.DeviceType_Filter)
            
            #End ExternalSource
        Else If (connectionId = 2) Then
            Me.Root = CType(target,System.Windows.Controls.Grid)
        Else If (connectionId = 3) Then
            Me.AddToggleButton = CType(target,System.Windows.Controls.Primitives.ToggleButton)
        Else If (connectionId = 4) Then
            Me.HeaderText = CType(target,System.Windows.Controls.TextBlock)
        Else If (connectionId = 5) Then
            Me.NamePopup = CType(target,System.Windows.Controls.Primitives.Popup)
        Else If (connectionId = 6) Then
            Me.CloseNamePopupButton = CType(target,System.Windows.Controls.Button)
        Else If (connectionId = 7) Then
            Me.DeviceComboBox = CType(target,System.Windows.Controls.ComboBox)
        Else If (connectionId = 8) Then
            Me.TransactionListBox = CType(target,System.Windows.Controls.ListBox)
        Else If (connectionId = 10) Then
            Me.TransactionListing = CType(target,Telerik.Windows.Controls.RadGridView)
        Else
            Me._contentLoaded = true
        End If
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IStyleConnector.Connect
        If (connectionId = 9) Then
            
            #ExternalSource("..\..\..\Views\Options\CustomTransactionNameSetup.xaml",229)
            AddHandler CType(target,System.Windows.Controls.Button).Click, New System.Windows.RoutedEventHandler(AddressOf Me.AddNameButton_Click)
            
            #End ExternalSource
        End If
        If (connectionId = 11) Then
            
            #ExternalSource("..\..\..\Views\Options\CustomTransactionNameSetup.xaml",298)
            AddHandler CType(target,System.Windows.Controls.Button).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DeleteButton_Click)
            
            #End ExternalSource
        End If
    End Sub
End Class
