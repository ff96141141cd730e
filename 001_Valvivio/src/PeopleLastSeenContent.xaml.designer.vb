Partial Public Class PeopleLastSeenContent
    Inherits System.Windows.Controls.UserControl

    '''<summary>
    '''PeopleInOutContent name.
    '''</summary>
    Friend WithEvents PeopleInOutContent As PeopleLastSeenContent

    '''<summary>
    '''LookBackDaysComboBox name.
    '''</summary>
    Friend WithEvents LookBackDaysComboBox As System.Windows.Controls.ComboBox

    '''<summary>
    '''NameFilterText name.
    '''</summary>
    Friend WithEvents NameFilterText As System.Windows.Controls.TextBox

    '''<summary>
    '''PersonTypeFilterComboBox name.
    '''</summary>
    Friend WithEvents PersonTypeFilterComboBox As System.Windows.Controls.ComboBox

    '''<summary>
    '''GroupNameFilterText name.
    '''</summary>
    Friend WithEvents GroupNameFilterText As System.Windows.Controls.TextBox

    '''<summary>
    '''OptionalFieldFilterText name.
    '''</summary>
    Friend WithEvents OptionalFieldFilterText As System.Windows.Controls.TextBox

    '''<summary>
    '''PeopleLastSeenDataGrid name.
    '''</summary>
    Friend WithEvents PeopleLastSeenDataGrid As System.Windows.Controls.DataGrid
End Class
