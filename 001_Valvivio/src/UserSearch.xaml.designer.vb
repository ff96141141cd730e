Partial Class UserSearch

    Friend WithEvents AddButton As Global.System.Windows.Controls.Button

    Friend WithEvents ShowPhotosCheckBox As Global.System.Windows.Controls.CheckBox

    Friend WithEvents UserGridCount As Global.System.Windows.Controls.Label

    Friend WithEvents UserGridView As Global.Telerik.Windows.Controls.RadGridView

    Friend WithEvents DeleteColumn As Global.Telerik.Windows.Controls.GridViewColumn
End Class
