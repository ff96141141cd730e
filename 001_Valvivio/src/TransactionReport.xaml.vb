' Holds typed references to the controls of a WPF page laid out in XAML and binds them while the
' XAML loader builds that markup. The loader calls Connect once for each element that carries a
' connection id and passes the id with the created object. Connect casts the object to the
' matching field's type and stores it, so each field stays Nothing until loading reaches its
' element. Three ids also attach handlers: a CollectionViewSource filter goes to ReportTypeFilter,
' and Click handlers go to two select-all check boxes. Code that touches these fields therefore
' depends on loading having run first.
Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Within Connect this flag is only written, at the fall-through reached when the id matches
    ''' none of 1 to 75; no branch that binds a control sets it.
    ''' </summary>
    Private _contentLoaded As Boolean

    ''' <summary>
    ''' Because these fields are declared WithEvents, assigning one in Connect is what attaches any
    ''' method of this class that declares Handles on it, and a later reassignment detaches from the
    ''' old control. Friend lets other types in the same assembly reach them. Id 2 binds this group
    ''' box.
    ''' </summary>
    Friend WithEvents MainGroupBox As System.Windows.Controls.GroupBox

    Friend WithEvents AddButton As System.Windows.Controls.Button

    Friend WithEvents DeleteButton As System.Windows.Controls.Button

    ''' <summary>
    ''' Bound by id 5. The Filter handler on id 1 is kept separately from this combo box, so the two
    ''' are linked only through the markup, not through this field.
    ''' </summary>
    Friend WithEvents ReportComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents MainGrid As System.Windows.Controls.Grid

    Friend WithEvents IncludeGraphCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents IncludeReportSettingsCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents ExportReportButton As System.Windows.Controls.Button

    Friend WithEvents RunReportButton As System.Windows.Controls.Button

    ''' <summary>
    ''' This field and the other grid views are RadGridView controls from the Telerik library. They
    ''' are stored exactly like the standard WPF controls, and only the type used in the cast
    ''' differs. Id 11 binds this one.
    ''' </summary>
    Friend WithEvents SiteGridView As Telerik.Windows.Controls.RadGridView

    ''' <summary>
    ''' Ids 12 to 14 bind the three radio buttons in order. WPF keeps radio buttons that share a
    ''' parent or group name mutually exclusive, so code reading them normally finds at most one
    ''' checked.
    ''' </summary>
    Friend WithEvents DateRangeRadioButton As System.Windows.Controls.RadioButton

    Friend WithEvents LastDaysRadioButton As System.Windows.Controls.RadioButton

    Friend WithEvents OneDayRadioButton As System.Windows.Controls.RadioButton

    ''' <summary>
    ''' Despite its name this is a plain TextBox bound by id 15, so whatever it holds is read as
    ''' text and must be parsed by the caller before use as a number or date.
    ''' </summary>
    Friend WithEvents DayPicker As System.Windows.Controls.TextBox

    ''' <summary>
    ''' Ids 16 to 19 bind two Telerik date-time pickers and two time-only pickers in that order.
    ''' Each is a separate field, so each range end can be read without touching the others.
    ''' </summary>
    Friend WithEvents FromDateTime As Telerik.Windows.Controls.RadDateTimePicker

    Friend WithEvents ToDateTime As Telerik.Windows.Controls.RadDateTimePicker

    Friend WithEvents FromTime As Telerik.Windows.Controls.RadTimePicker

    Friend WithEvents ToTime As Telerik.Windows.Controls.RadTimePicker

    ''' <summary>
    ''' Ids 20 to 27 bind eight check boxes one after another in declaration order. That ordering
    ''' holds for most of the fields here, but it is not required by the code, because every id is
    ''' matched explicitly.
    ''' </summary>
    Friend WithEvents SelectedTimeOnlyCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents SiteCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents PanelCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents DeviceCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents TransactionCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents PersonCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents CredentialCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents DateCheckBox As System.Windows.Controls.CheckBox

    ''' <summary>
    ''' Bound by id 28. It is a RadGridView like the device grids further down, so the same cast
    ''' pattern applies.
    ''' </summary>
    Friend WithEvents CommonOptionalFieldsGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents AllTransactionsCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents QuickActionComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents TransactionGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents IncludeSimilarTransactions As System.Windows.Controls.CheckBox

    ''' <summary>
    ''' Id 33 binds a DockPanel rather than a single input. That gives code a reference to the whole
    ''' people area, for example to change its visibility or enabled state as one unit.
    ''' </summary>
    Friend WithEvents PeopleContent As System.Windows.Controls.DockPanel

    Friend WithEvents AllPeopleCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents ClearPeopleButton As System.Windows.Controls.Button

    Friend WithEvents NameFilterText As System.Windows.Controls.TextBox

    Friend WithEvents GroupNameFilterText As System.Windows.Controls.TextBox

    Friend WithEvents SiteNameFilterText As System.Windows.Controls.TextBox

    Friend WithEvents OptionalFieldFilterText As System.Windows.Controls.TextBox

    Friend WithEvents PersonTypeFilterComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents PeopleSortComboBox As System.Windows.Controls.ComboBox

    ''' <summary>
    ''' Besides being stored, this check box gets SelectAllSearch attached to its Click event
    ''' directly inside Connect with AddHandler. That attachment does not depend on the WithEvents
    ''' declaration.
    ''' </summary>
    Friend WithEvents SearchSelectAll As System.Windows.Controls.CheckBox

    Friend WithEvents PeopleGrid As System.Windows.Controls.ListBox

    Friend WithEvents AddPeopleButton As System.Windows.Controls.Button

    Friend WithEvents RemovePeopleButton As System.Windows.Controls.Button

    Friend WithEvents SelectedPeopleSortComboBox As System.Windows.Controls.ComboBox

    ''' <summary>
    ''' Like SearchSelectAll, this check box gets a Click handler in Connect, in this case
    ''' SelectAllReportPeople, as well as being stored under id 47.
    ''' </summary>
    Friend WithEvents ReportPeopleSelectAll As System.Windows.Controls.CheckBox

    Friend WithEvents SelectedPeopleGrid As System.Windows.Controls.ListBox

    ''' <summary>
    ''' Id 49 binds the DockPanel that groups the credential filters. It is the counterpart of
    ''' PeopleContent for credentials.
    ''' </summary>
    Friend WithEvents CredentialContent As System.Windows.Controls.DockPanel

    Friend WithEvents AllCredentialsCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents CredentialNumberFilter As System.Windows.Controls.TextBox

    Friend WithEvents PersonNameFilter As System.Windows.Controls.TextBox

    Friend WithEvents CredentialSiteFilterComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents PINNumberFilter As System.Windows.Controls.TextBox

    Friend WithEvents GroupNameFilter As System.Windows.Controls.TextBox

    Friend WithEvents ActiveCredentialsOnlyCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents IncludeDeletedCredentialsCheckBox As System.Windows.Controls.CheckBox

    Friend WithEvents ClearCredentialsButton As System.Windows.Controls.Button

    Friend WithEvents SearchCredentialsButton As System.Windows.Controls.Button

    Friend WithEvents CredentialGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents AllDevicesCheckBox As System.Windows.Controls.CheckBox

    ''' <summary>
    ''' Bound by id 62. It is a ListBox rather than a grid view, so its items come from whatever
    ''' source the page assigns to it.
    ''' </summary>
    Friend WithEvents FilterOptionsList As System.Windows.Controls.ListBox

    Friend WithEvents PanelGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents DoorGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents EPlexDoorGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents AuxiliaryOutputGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents InputGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents IOCBGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents FloorGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents ElevatorCabsGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents PartitionGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents ZoneGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents AreaGridView As Telerik.Windows.Controls.RadGridView

    Friend WithEvents AllSchedulesCheckBox As System.Windows.Controls.CheckBox

    ''' <summary>
    ''' Id 75 binds this grid. It is the highest id Connect recognizes, so any larger id falls
    ''' through to the end of the method.
    ''' </summary>
    Friend WithEvents ScheduleGridView As Telerik.Windows.Controls.RadGridView

    '''<summary>
    '''Connect
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Id 1 belongs to a CollectionViewSource that gets no field of its own: only its Filter
        ' event is hooked, to ReportTypeFilter. A FilterEventHandler receives each item of the
        ' source in FilterEventArgs, and the Accepted flag on those args decides whether the item
        ' stays in the view.
        If (connectionId = 1) Then
            AddHandler CType(target,System.Windows.Data.CollectionViewSource).Filter, New System.Windows.Data.FilterEventHandler(AddressOf Me.ReportTypeFilter)
            Return
        End If
        ' For ids 2 to 75, each branch casts target with CType to the field's declared type. A
        ' target of any other type throws InvalidCastException instead of leaving the field
        ' Nothing. The Return after each assignment ends the chain, so one call binds one control.
        If (connectionId = 2) Then
            Me.MainGroupBox = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.AddButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 4) Then
            Me.DeleteButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 5) Then
            Me.ReportComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 6) Then
            Me.MainGrid = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 7) Then
            Me.IncludeGraphCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 8) Then
            Me.IncludeReportSettingsCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.ExportReportButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 10) Then
            Me.RunReportButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 11) Then
            ' The cast names the Telerik type in full. If the markup element's type changed, this
            ' line would throw at load time.
            Me.SiteGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 12) Then
            Me.DateRangeRadioButton = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 13) Then
            Me.LastDaysRadioButton = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 14) Then
            ' The tests run in ascending order and stop at the first match. For example, id 14
            ' fails thirteen comparisons before it stores OneDayRadioButton.
            Me.OneDayRadioButton = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 15) Then
            Me.DayPicker = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.FromDateTime = CType(target,Telerik.Windows.Controls.RadDateTimePicker)
            Return
        End If
        If (connectionId = 17) Then
            Me.ToDateTime = CType(target,Telerik.Windows.Controls.RadDateTimePicker)
            Return
        End If
        If (connectionId = 18) Then
            Me.FromTime = CType(target,Telerik.Windows.Controls.RadTimePicker)
            Return
        End If
        If (connectionId = 19) Then
            Me.ToTime = CType(target,Telerik.Windows.Controls.RadTimePicker)
            Return
        End If
        If (connectionId = 20) Then
            Me.SelectedTimeOnlyCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 21) Then
            Me.SiteCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 22) Then
            Me.PanelCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 23) Then
            Me.DeviceCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 24) Then
            Me.TransactionCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 25) Then
            Me.PersonCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 26) Then
            Me.CredentialCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 27) Then
            Me.DateCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 28) Then
            Me.CommonOptionalFieldsGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 29) Then
            Me.AllTransactionsCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 30) Then
            Me.QuickActionComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 31) Then
            Me.TransactionGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 32) Then
            Me.IncludeSimilarTransactions = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 33) Then
            ' The DockPanel is cast like any other control. Its child inputs are bound by their
            ' own ids, 34 through 48, in later calls.
            Me.PeopleContent = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 34) Then
            Me.AllPeopleCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 35) Then
            Me.ClearPeopleButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 36) Then
            Me.NameFilterText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 37) Then
            Me.GroupNameFilterText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 38) Then
            Me.SiteNameFilterText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 39) Then
            Me.OptionalFieldFilterText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 40) Then
            Me.PersonTypeFilterComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 41) Then
            Me.PeopleSortComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        ' Id 42 does two things in order: it stores the check box, and then it attaches
        ' SelectAllSearch. The assignment must come first, because the AddHandler on the next line
        ' reads the control back through Me.SearchSelectAll, which would still be Nothing
        ' otherwise.
        If (connectionId = 42) Then
            Me.SearchSelectAll = CType(target,System.Windows.Controls.CheckBox)
            AddHandler Me.SearchSelectAll.Click, New System.Windows.RoutedEventHandler(AddressOf Me.SelectAllSearch)
            Return
        End If
        If (connectionId = 43) Then
            Me.PeopleGrid = CType(target,System.Windows.Controls.ListBox)
            Return
        End If
        If (connectionId = 44) Then
            Me.AddPeopleButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 45) Then
            Me.RemovePeopleButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 46) Then
            Me.SelectedPeopleSortComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 47) Then
            ' The same store-then-attach order as id 42 applies here. SelectAllReportPeople can
            ' only be hooked once ReportPeopleSelectAll holds the control.
            Me.ReportPeopleSelectAll = CType(target,System.Windows.Controls.CheckBox)
            AddHandler Me.ReportPeopleSelectAll.Click, New System.Windows.RoutedEventHandler(AddressOf Me.SelectAllReportPeople)
            Return
        End If
        If (connectionId = 48) Then
            Me.SelectedPeopleGrid = CType(target,System.Windows.Controls.ListBox)
            Return
        End If
        If (connectionId = 49) Then
            ' Id 49 starts the credential section. Ids 50 to 60 that follow bind the filters,
            ' buttons and grid inside this panel.
            Me.CredentialContent = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 50) Then
            Me.AllCredentialsCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 51) Then
            Me.CredentialNumberFilter = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 52) Then
            Me.PersonNameFilter = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 53) Then
            Me.CredentialSiteFilterComboBox = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 54) Then
            Me.PINNumberFilter = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 55) Then
            Me.GroupNameFilter = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 56) Then
            Me.ActiveCredentialsOnlyCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 57) Then
            Me.IncludeDeletedCredentialsCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 58) Then
            Me.ClearCredentialsButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 59) Then
            Me.SearchCredentialsButton = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 60) Then
            Me.CredentialGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 61) Then
            ' Ids 61 to 73 bind the device check box, the filter list and eleven grid views. Each
            ' is a plain cast and store with no handler attached here.
            Me.AllDevicesCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 62) Then
            Me.FilterOptionsList = CType(target,System.Windows.Controls.ListBox)
            Return
        End If
        If (connectionId = 63) Then
            Me.PanelGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 64) Then
            Me.DoorGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 65) Then
            Me.EPlexDoorGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 66) Then
            Me.AuxiliaryOutputGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 67) Then
            Me.InputGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 68) Then
            Me.IOCBGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 69) Then
            Me.FloorGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 70) Then
            Me.ElevatorCabsGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 71) Then
            Me.PartitionGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 72) Then
            Me.ZoneGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 73) Then
            Me.AreaGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        If (connectionId = 74) Then
            Me.AllSchedulesCheckBox = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        ' This is the last explicit test. An id of 75 passes through seventy-four failed
        ' comparisons before it matches and stores ScheduleGridView.
        If (connectionId = 75) Then
            Me.ScheduleGridView = CType(target,Telerik.Windows.Controls.RadGridView)
            Return
        End If
        ' Reached only when connectionId matches none of the values 1 to 75, for example 0 or 76.
        ' Every matched id has returned earlier, so calls that bind a control never set this flag.
        Me._contentLoaded = True
    End Sub

End Class
