Partial Public Class UserPage

    Friend WithEvents UserInfo As System.Windows.Controls.Grid

    Friend WithEvents UserInfoDockPanel As System.Windows.Controls.DockPanel

    Friend WithEvents PhotoControls As System.Windows.Controls.Grid

    Friend WithEvents AddPhotoButton As System.Windows.Controls.Button

    Friend WithEvents DeletePhotoButton As System.Windows.Controls.Button

    Friend WithEvents userPhoto As System.Windows.Controls.Image

    Friend WithEvents AuthenticationTypeSection As System.Windows.Controls.DockPanel

    Friend WithEvents IdentityType As System.Windows.Controls.ComboBox

    Friend WithEvents UserNameControls As System.Windows.Controls.DockPanel

    Friend WithEvents username As System.Windows.Controls.TextBox

    Friend WithEvents SetPasswordControls As System.Windows.Controls.DockPanel

    Friend WithEvents password As System.Windows.Controls.PasswordBox

    Friend WithEvents ReenterPassword As System.Windows.Controls.PasswordBox

    Friend WithEvents ResetPasswordControls As System.Windows.Controls.WrapPanel

    Friend WithEvents ChangeForgottenPassword As System.Windows.Controls.Button

    Friend WithEvents PasswordReset As System.Windows.Controls.Button

    Friend WithEvents DomainUserNameControls As System.Windows.Controls.StackPanel

    Friend WithEvents GivenName As System.Windows.Controls.TextBox

    Friend WithEvents UserTypes As System.Windows.Controls.ComboBox

    Friend WithEvents CloneButton As System.Windows.Controls.Button

    Friend WithEvents SitesGroupBox As System.Windows.Controls.GroupBox

    Friend WithEvents SiteChangeCommandBinding As System.Windows.Input.CommandBinding

    Friend WithEvents SelectAllAvailableSites As System.Windows.Controls.CheckBox

    Friend WithEvents PermissionsGroupBox As System.Windows.Controls.GroupBox

    Friend WithEvents PermissionChange As System.Windows.Input.CommandBinding

    Friend WithEvents GroupPermissionChange As System.Windows.Input.CommandBinding

    Friend WithEvents QuickPermissionsGroupBox As System.Windows.Controls.GroupBox

    Friend WithEvents SelectAllButton As System.Windows.Controls.Button

    Friend WithEvents SelectNoneButton As System.Windows.Controls.Button

    Friend WithEvents AddAllButton As System.Windows.Controls.Button

    Friend WithEvents ViewAllButton As System.Windows.Controls.Button

    Friend WithEvents EditAllButton As System.Windows.Controls.Button

    Friend WithEvents DeleteAllButton As System.Windows.Controls.Button

    Friend WithEvents Permissions As System.Windows.Controls.TreeView

    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/Aurora;component/userpage.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Overloads Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.UserInfo = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 2) Then
            Me.UserInfoDockPanel = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 3) Then
            Me.PhotoControls = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 4) Then
            Me.AddPhotoButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 5) Then
            Me.DeletePhotoButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 6) Then
            Me.userPhoto = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 7) Then
            Me.AuthenticationTypeSection = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 8) Then
            Me.IdentityType = CType(target,System.Windows.Controls.ComboBox)
            AddHandler Me.IdentityType.SelectionChanged, AddressOf Me.IdentityType_SelectionChanged
            Return
        End If
        If (connectionId = 9) Then
            Me.UserNameControls = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 10) Then
            Me.username = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.SetPasswordControls = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 12) Then
            Me.password = CType(target,System.Windows.Controls.PasswordBox)
            AddHandler Me.password.LostFocus, AddressOf Me.password_LostFocus
            AddHandler Me.password.PasswordChanged, AddressOf Me.password_PasswordChanged
            Return
        End If
        If (connectionId = 13) Then
            Me.ReenterPassword = CType(target,System.Windows.Controls.PasswordBox)
            AddHandler Me.ReenterPassword.LostFocus, AddressOf Me.ReenterPassword_LostFocus
            Return
        End If
        If (connectionId = 14) Then
            Me.ResetPasswordControls = CType(target,System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 15) Then
            Me.ChangeForgottenPassword = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 16) Then
            Me.PasswordReset = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 17) Then
            Me.DomainUserNameControls = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 18) Then
            Me.GivenName = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 19) Then
            Me.UserTypes = CType(target,System.Windows.Controls.ComboBox)
            AddHandler Me.UserTypes.SelectionChanged, AddressOf Me.UserTypes_SelectionChanged
            Return
        End If
        If (connectionId = 20) Then
            Me.CloneButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 21) Then
            Me.SitesGroupBox = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 22) Then
            Me.SiteChangeCommandBinding = CType(target,System.Windows.Input.CommandBinding)
            AddHandler Me.SiteChangeCommandBinding.Executed, AddressOf Me.SiteSelectionChange_Executed
            AddHandler Me.SiteChangeCommandBinding.CanExecute, AddressOf Me.SiteSelectionChange_CanExecute
            Return
        End If
        If (connectionId = 23) Then
            Me.SelectAllAvailableSites = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 24) Then
            Me.PermissionsGroupBox = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 25) Then
            Me.PermissionChange = CType(target,System.Windows.Input.CommandBinding)
            AddHandler Me.PermissionChange.Executed, AddressOf Me.PermissionChange_Executed
            AddHandler Me.PermissionChange.CanExecute, AddressOf Me.PermissionChange_CanExecute
            Return
        End If
        If (connectionId = 26) Then
            Me.GroupPermissionChange = CType(target,System.Windows.Input.CommandBinding)
            AddHandler Me.GroupPermissionChange.Executed, AddressOf Me.GroupPermissionChange_Executed
            AddHandler Me.GroupPermissionChange.CanExecute, AddressOf Me.GroupPermissionChange_CanExecute
            Return
        End If
        If (connectionId = 27) Then
            Me.QuickPermissionsGroupBox = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 28) Then
            Me.SelectAllButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 29) Then
            Me.SelectNoneButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 30) Then
            Me.AddAllButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 31) Then
            Me.ViewAllButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 32) Then
            Me.EditAllButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 33) Then
            Me.DeleteAllButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 34) Then
            Me.Permissions = CType(target,System.Windows.Controls.TreeView)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
