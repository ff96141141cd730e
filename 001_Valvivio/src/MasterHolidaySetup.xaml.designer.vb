Option Strict On
Option Explicit On


'''<summary>
'''MasterHolidaySetup
'''</summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class MasterHolidaySetup
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    
    '''<summary>
    '''AddButton Name field
    '''</summary>
    Friend WithEvents AddButton As System.Windows.Controls.Button
    
    '''<summary>
    '''HolidayListing Name field
    '''</summary>
    Friend WithEvents HolidayListing As System.Windows.Controls.ListView
    
    '''<summary>
    '''HolidayDetails Name field
    '''</summary>
    Friend WithEvents HolidayDetails As System.Windows.Controls.GroupBox
    
    '''<summary>
    '''HolidayDetailsContent Name field
    '''</summary>
    Friend WithEvents HolidayDetailsContent As System.Windows.Controls.DockPanel
    
    '''<summary>
    '''RecurrenceDetails Name field
    '''</summary>
    Friend WithEvents RecurrenceDetails As System.Windows.Controls.DockPanel
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/Aurora;component/masterholidaysetup.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\Setup\MasterHolidaySetup.xaml",14)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Overloads Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.AddButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 2) Then
            Me.HolidayListing = CType(target,System.Windows.Controls.ListView)
            Return
        End If
        If (connectionId = 4) Then
            Me.HolidayDetails = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.HolidayDetailsContent = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 6) Then
            Me.RecurrenceDetails = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IStyleConnector.Connect
        If (connectionId = 3) Then
            
            #ExternalSource("..\..\Setup\MasterHolidaySetup.xaml",102)
            AddHandler CType(target,System.Windows.Controls.Button).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DeleteButton_Click)
            
            #End ExternalSource
        End If
    End Sub
End Class
