''' <summary>
''' UserPreferencesSetup
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class UserPreferencesSetup
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents GeneralUserPreferencesExpander As System.Windows.Controls.Expander

    Friend WithEvents GeneralPreferences As System.Windows.Controls.GroupBox

    Friend WithEvents UserLanguageOptions As System.Windows.Controls.ComboBox

    Friend WithEvents DefaultUsersAddedToNewSitesComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents EnrollNewPeopleInAllSitesCheckbox As System.Windows.Controls.CheckBox

    Friend WithEvents AutoEnrollCredToAllPersonsSites As System.Windows.Controls.CheckBox

    Friend WithEvents AlarmSoundCheckbox As System.Windows.Controls.CheckBox

    Friend WithEvents UseAdvancedSearch As System.Windows.Controls.CheckBox

    Friend WithEvents PersonSearchDefaultsExpander As System.Windows.Controls.Expander

    Friend WithEvents PersonSearchPreferences As System.Windows.Controls.GroupBox

    Friend WithEvents PersonTypeFilterComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents CardNumberFilterText As System.Windows.Controls.TextBox

    Friend WithEvents SiteNameFilterText As System.Windows.Controls.TextBox

    Friend WithEvents GroupNameFilterText As System.Windows.Controls.TextBox

    Friend WithEvents OptionalFieldFilterText As System.Windows.Controls.TextBox

    Friend WithEvents ActiveFilterComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents SortBy As System.Windows.Controls.ComboBox

    Friend WithEvents SortDirection As System.Windows.Controls.ComboBox

    Friend WithEvents VisitStatusFilterComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents VisitsTodayFilterCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents DefaultPrintCardTemplatesExpander As System.Windows.Controls.Expander

    Friend WithEvents CardPrintTempalatePreferences As System.Windows.Controls.TabControl

    Friend WithEvents FrontTemplateOptions As System.Windows.Controls.ComboBox

    Friend WithEvents FrontVisitTemplateOptions As System.Windows.Controls.ComboBox

    Friend WithEvents PreferredSites As System.Windows.Controls.GroupBox

    Friend WithEvents SiteFilterTextBox As System.Windows.Controls.TextBox

    Friend WithEvents SiteOptionsList As System.Windows.Controls.ListBox

    Friend WithEvents AddSiteButton As System.Windows.Controls.Button

    Friend WithEvents RemoveSiteButton As System.Windows.Controls.Button

    Friend WithEvents SitesSelectedList As System.Windows.Controls.ListBox

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/Aurora;component/userpreferencessetup.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.GeneralUserPreferencesExpander = CType(target, System.Windows.Controls.Expander)
            Return
        End If
        If (connectionId = 2) Then
            Me.GeneralPreferences = CType(target, System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.UserLanguageOptions = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.DefaultUsersAddedToNewSitesComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.EnrollNewPeopleInAllSitesCheckbox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 6) Then
            Me.AutoEnrollCredToAllPersonsSites = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.AlarmSoundCheckbox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 8) Then
            Me.UseAdvancedSearch = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.PersonSearchDefaultsExpander = CType(target, System.Windows.Controls.Expander)
            Return
        End If
        If (connectionId = 10) Then
            Me.PersonSearchPreferences = CType(target, System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.PersonTypeFilterComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.CardNumberFilterText = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 13) Then
            Me.SiteNameFilterText = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.GroupNameFilterText = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.OptionalFieldFilterText = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.ActiveFilterComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 17) Then
            Me.SortBy = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 18) Then
            Me.SortDirection = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 19) Then
            Me.VisitStatusFilterComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 20) Then
            Me.VisitsTodayFilterCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 21) Then
            Me.DefaultPrintCardTemplatesExpander = CType(target, System.Windows.Controls.Expander)
            Return
        End If
        If (connectionId = 22) Then
            Me.CardPrintTempalatePreferences = CType(target, System.Windows.Controls.TabControl)
            Return
        End If
        If (connectionId = 23) Then
            Me.FrontTemplateOptions = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 24) Then
            Me.FrontVisitTemplateOptions = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 25) Then
            Me.PreferredSites = CType(target, System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 26) Then
            Me.SiteFilterTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 27) Then
            Me.SiteOptionsList = CType(target, System.Windows.Controls.ListBox)
            Return
        End If
        If (connectionId = 28) Then
            Me.AddSiteButton = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 29) Then
            Me.RemoveSiteButton = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 30) Then
            Me.SitesSelectedList = CType(target, System.Windows.Controls.ListBox)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
