Partial Class VideoActionSetup

    Friend WithEvents RootGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents DVRComboBox As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TimeZoneComboBox As Global.Valvivio.TimeZoneComboBox

    Friend WithEvents DuringTimeZoneCheckBox As Global.System.Windows.Controls.CheckBox
End Class
