Partial Public Class PartitionStatusContent
    Inherits System.Windows.Controls.UserControl

    '''<summary>
    '''View name.
    '''</summary>
    Friend WithEvents View As System.Windows.Controls.DockPanel
End Class
