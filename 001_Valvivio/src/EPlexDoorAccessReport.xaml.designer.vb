Partial Public Class EPlexDoorAccessReport
    Inherits System.Windows.Controls.Page
    
    '''<summary>
    '''SiteComboBox name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SiteComboBox As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''EPlexGridView name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents EPlexGridView As Telerik.Windows.Controls.RadGridView
    
    '''<summary>
    '''RunReportButton name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents RunReportButton As System.Windows.Controls.Button
End Class
