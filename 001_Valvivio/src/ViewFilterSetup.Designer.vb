<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ViewFilterSetup
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents ViewFilterSetupContent As System.Windows.Controls.Grid
    Friend WithEvents ViewFilterGrid As System.Windows.Controls.Grid
    Friend WithEvents DeletePriorityButton As System.Windows.Controls.Button
    Friend WithEvents TimeZoneComboBox As Valvivio.TimeZoneComboBox
    Friend WithEvents DeleteSoundButton As System.Windows.Controls.Button
    Friend WithEvents PlayButton As System.Windows.Controls.Button
    Friend WithEvents StopButton As System.Windows.Controls.Button
    Friend WithEvents TextColorPicker As Telerik.Windows.Controls.RadColorPicker
    Friend WithEvents AddUserButton As System.Windows.Controls.Button
    Friend WithEvents UsersSection As System.Windows.Controls.ScrollViewer
    Friend WithEvents UsersItemsControl As System.Windows.Controls.ItemsControl
    Friend WithEvents UserSearchSection As System.Windows.Controls.Grid
    Friend WithEvents UserGrid As Telerik.Windows.Controls.RadGridView
    Friend WithEvents OKAddUsersButton As System.Windows.Controls.Button
    Friend WithEvents CancelAddUsersButton As System.Windows.Controls.Button
End Class
