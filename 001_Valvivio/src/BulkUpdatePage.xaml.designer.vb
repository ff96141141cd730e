<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class BulkUpdatePage
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    
    Friend WithEvents BulkUpdatePage As Global.Valvivio.BulkUpdatePage
    
    Friend WithEvents PeopleContent As System.Windows.Controls.DockPanel
    
    Friend WithEvents ClearSearchButton As System.Windows.Controls.Button
    
    Friend WithEvents NameFilterText As System.Windows.Controls.TextBox
    
    Friend WithEvents CardNumberFilterText As System.Windows.Controls.TextBox
    
    Friend WithEvents ActiveFilterComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents GroupNameFilterText As System.Windows.Controls.TextBox
    
    Friend WithEvents OptionalFieldFilterText As System.Windows.Controls.TextBox
    
    Friend WithEvents PINText As System.Windows.Controls.TextBox
    
    Friend WithEvents SiteFilterComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents PersonTypeFilterComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents MatchingCredentialsOnlyCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents ActionComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents OptionalFieldsPanel As System.Windows.Controls.DockPanel
    
    Friend WithEvents OptionalFieldSitesComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents CommonOptionalFieldsExpander As System.Windows.Controls.Expander
    
    Friend WithEvents CommonOptionalFieldsItemsControl As System.Windows.Controls.ItemsControl
    
    Friend WithEvents SiteOptionalFieldsExpander As System.Windows.Controls.Expander
    
    Friend WithEvents SiteOptionalFieldsItemsControl As System.Windows.Controls.ItemsControl
    
    Friend WithEvents CredentialsPanel As System.Windows.Controls.DockPanel
    
    Friend WithEvents GroupSitesComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents SiteGroups As System.Windows.Controls.ScrollViewer
    
    Friend WithEvents Groups As System.Windows.Controls.ItemsControl
    
    Friend WithEvents OptionalFieldsExplanationLabel As System.Windows.Controls.TextBlock
    
    Friend WithEvents GroupsExplanationLabel As System.Windows.Controls.TextBlock
    
    Friend WithEvents FullUpload As System.Windows.Controls.CheckBox
    
    Friend WithEvents UpdateButton As System.Windows.Controls.Button
    
    Friend WithEvents ClearButton As System.Windows.Controls.Button
    
    Friend WithEvents ShowPhotosCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents PeopleGridView As Telerik.Windows.Controls.RadGridView
    
    Friend WithEvents SelectAllPeopleCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents SelectAllCredentialsCheckBox As System.Windows.Controls.CheckBox
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/Aurora;component/bulkupdatepage.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.BulkUpdatePage = CType(target,Global.Valvivio.BulkUpdatePage)
            Return
        End If
        If (connectionId = 2) Then
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",32)
            AddHandler CType(target,System.Windows.Data.CollectionViewSource).Filter, New System.Windows.Data.FilterEventHandler(AddressOf Me.PersonType_Filter)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 3) Then
            Me.PeopleContent = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 4) Then
            Me.ClearSearchButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 5) Then
            Me.NameFilterText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 6) Then
            Me.CardNumberFilterText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.ActiveFilterComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 8) Then
            Me.GroupNameFilterText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.OptionalFieldFilterText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 10) Then
            Me.PINText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.SiteFilterComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.PersonTypeFilterComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 13) Then
            Me.MatchingCredentialsOnlyCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.ActionComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.OptionalFieldsPanel = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 16) Then
            Me.OptionalFieldSitesComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 17) Then
            Me.CommonOptionalFieldsExpander = CType(target,System.Windows.Controls.Expander)
            Return
        End If
        If (connectionId = 18) Then
            Me.CommonOptionalFieldsItemsControl = CType(target,System.Windows.Controls.ItemsControl)
            Return
        End If
        If (connectionId = 20) Then
            Me.SiteOptionalFieldsExpander = CType(target,System.Windows.Controls.Expander)
            Return
        End If
        If (connectionId = 21) Then
            Me.SiteOptionalFieldsItemsControl = CType(target,System.Windows.Controls.ItemsControl)
            Return
        End If
        If (connectionId = 23) Then
            Me.CredentialsPanel = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 24) Then
            Me.GroupSitesComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 25) Then
            Me.SiteGroups = CType(target,System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 26) Then
            Me.Groups = CType(target,System.Windows.Controls.ItemsControl)
            Return
        End If
        If (connectionId = 28) Then
            Me.OptionalFieldsExplanationLabel = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 29) Then
            Me.GroupsExplanationLabel = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 30) Then
            Me.FullUpload = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 31) Then
            Me.UpdateButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 32) Then
            Me.ClearButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 33) Then
            Me.ShowPhotosCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 34) Then
            Me.PeopleGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 35) Then
            Me.SelectAllPeopleCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 37) Then
            Me.SelectAllCredentialsCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IStyleConnector.Connect
        If (connectionId = 19) Then
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",857)
            AddHandler CType(target,Telerik.Windows.Controls.RadAutoCompleteBox).LostFocus, New System.Windows.RoutedEventHandler(AddressOf Me.OptionalFieldTextBox_LostFocus)
            
            #End ExternalSource
        End If
        If (connectionId = 22) Then
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",952)
            AddHandler CType(target,Telerik.Windows.Controls.RadAutoCompleteBox).LostFocus, New System.Windows.RoutedEventHandler(AddressOf Me.SiteOptionalFieldTextBox_LostFocus)
            
            #End ExternalSource
        End If
        If (connectionId = 27) Then
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",1073)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.GroupActiveCheckBox_Checked)
            
            #End ExternalSource
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",1073)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Unchecked, New System.Windows.RoutedEventHandler(AddressOf Me.GroupActiveCheckBox_Unchecked)
            
            #End ExternalSource
        End If
        If (connectionId = 36) Then
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",1182)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.PersonCheckbox_StateChange)
            
            #End ExternalSource
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",1182)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Unchecked, New System.Windows.RoutedEventHandler(AddressOf Me.PersonCheckbox_StateChange)
            
            #End ExternalSource
        End If
        If (connectionId = 38) Then
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",1243)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.CredentialCheckbox_StateChange)
            
            #End ExternalSource
            
            #ExternalSource("..\..\Pages\BulkUpdatePage.xaml",1243)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Unchecked, New System.Windows.RoutedEventHandler(AddressOf Me.CredentialCheckbox_StateChange)
            
            #End ExternalSource
        End If
    End Sub
End Class
