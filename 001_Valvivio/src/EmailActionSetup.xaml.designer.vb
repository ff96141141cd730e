Partial Public Class EmailActionSetup
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''LeftDockPanel name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents LeftDockPanel As System.Windows.Controls.DockPanel
    
    '''<summary>
    '''TimeZoneComboBox name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents TimeZoneComboBox As Valvivio.TimeZoneComboBox
    
    '''<summary>
    '''DuringTimeZoneCheckBox name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents DuringTimeZoneCheckBox As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''PeopleGroupBox name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents PeopleGroupBox As System.Windows.Controls.GroupBox
    
    '''<summary>
    '''ShowAddPeoplePopUp name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents ShowAddPeoplePopUp As System.Windows.Controls.Button
    
    '''<summary>
    '''PeopleItemsControl name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents PeopleItemsControl As System.Windows.Controls.ItemsControl
    
    '''<summary>
    '''AddPeoplePopup name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents AddPeoplePopup As System.Windows.Controls.Primitives.Popup
    
    '''<summary>
    '''CloseAddPeoplePopUp name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents CloseAddPeoplePopUp As System.Windows.Controls.Button
    
    '''<summary>
    '''PersonTextBox name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents PersonTextBox As System.Windows.Controls.TextBox
    
    '''<summary>
    '''AddPeopleItemsControl name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents AddPeopleItemsControl As System.Windows.Controls.ItemsControl
End Class
