' Code-behind for a WPF setup page where a user assigns time zones to group access levels of a
' site for doors, elevator floors and E-Plex doors, each tab offering an advanced grid and a basic
' group-then-items view. Initialize sets a SiteViewModel as DataContext, and the selection
' handlers and ResetFilters rebuild Telerik FilterDescriptors so each grid shows active groups and
' the rows of the chosen group and ACU, bank or door group. Apply buttons write the chosen time
' zone to the selected rows. Copy and paste move time zones between groups through
' _copiedGroupAccessLevels, which is cleared on tab, data context and bank changes. _selectedGroup
' carries the last chosen group across the three basic group lists, and a Navigating handler
' hooked on Loaded routes leaving the page through ConfirmExit, which may call Save.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Charting
Imports Telerik.Windows.Controls.ScheduleView
Imports System.ComponentModel
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports System.Data.Objects.DataClasses
Imports Telerik.Windows.Controls.Legend
Imports Valvivio.Enums
Imports ValvivioIOServiceConsumer
Imports Valvivio.DAL
Imports System.Threading
Imports System.Data.Entity
Imports System.Data.Objects
Imports System.Data.SqlClient
Imports System.Windows.Media.Animation
Imports System.Text.RegularExpressions
Imports System.Security
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Enums.ActivationState
Imports Valvivio.ResourceTools
Imports Microsoft.Expression.Encoder
Imports System.Timers
Imports System.Windows.Interop
Imports System.Runtime.InteropServices

Partial Public Class GroupAccessLevelsSetup
    Implements IAuroraSetupControl

#Region "Structures"
    ''' <summary>
    ''' Access levels captured by the last copy, all from one group and of one kind. Paste decides
    ''' door or elevator from the first entry alone, so the list must never mix kinds; for that
    ''' reason it is cleared whenever the tab, the data context or the bank changes.
    ''' </summary>
    Private _copiedGroupAccessLevels As New List(Of GroupAccessLevel)
    ''' <summary>
    ''' Group last selected in any of the three basic group lists. The Loaded handlers of those
    ''' lists re-select it, so switching tabs keeps the same group where that list can show it.
    ''' SetDefaultSelectedGroup seeds it with the first active group.
    ''' </summary>
    Private _selectedGroup As Group
#End Region

#Region "Attributes"

    ''' <summary>
    ''' Created with Owner pointing back at this control; site listing selection changes are
    ''' forwarded to it before this page applies its own defaults.
    ''' </summary>
    Private _pageManager As AuroraSetupPageManager = New AuroraSetupPageManager() With {.Owner = Me}

#End Region

#Region "Properties"

    ''' <summary>
    ''' The getter reflects only the door tab's toggle, while the setter pushes one value to the
    ''' door, E-Plex and elevator toggles, so all three tabs switch between advanced grid and basic
    ''' view together.
    ''' </summary>
    Friend Property AdvancedView As Boolean
        Get
            Return ShowAdvancedView.IsChecked
        End Get
        Set(value As Boolean)
            ShowAdvancedView.IsChecked = value
            ShowAdvancedEPlexView.IsChecked = value
            ShowAdvancedElevatorView.IsChecked = value
        End Set
    End Property

    ''' <summary>
    ''' False until a copy finds at least one access level; copying a group that has no rows of that
    ''' kind leaves it False, so nothing can be pasted.
    ''' </summary>
    Public ReadOnly Property HasCopiedGroupAccessLevels As Boolean
        Get
            Return _copiedGroupAccessLevels.Count > 0
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates a new group setup control
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Runs on every load of the page: permission bindings are refreshed first, then the navigation
    ''' hook is added, the door tab is focused and the E-Plex time zone view is refreshed.
    ''' </summary>
    Private Sub GroupSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        UpdatePermissionBindings()

        ' Leaving the page now goes through NavigationService_Navigating, which removes this
        ' handler once the exit is allowed.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        'ensures that the door group access levels tab is selected
        Me.DoorGroupAccessLevelsSetupTab.Focus()

        ' Refresh reapplies the view's filter against the current selections; the view is checked
        ' for Nothing because it only exists once the source has been bound.
        Dim cvs As CollectionViewSource = EPlexDoorGroupAccessLevelsSetupControl.FindResource("EPlexTimeZonesCVS")
        If cvs IsNot Nothing AndAlso cvs.View IsNot Nothing Then
            cvs.View.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Re-reads every permission-dependent binding on the door and elevator tabs: tab visibility,
    ''' each realized row's IsEnabled, time zone column visibility, the time zone picker panels and
    ''' the destination columns. The E-Plex tab's controls are not touched here.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        'This control needs to be updated because the binding is before permissions are checked.
        DoorGroupAccessLevelsSetupTab.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()

        ' Only generated rows have a container; ContainerFromItem yields Nothing for a row that
        ' has not been realized, so such rows are skipped and pick up their bindings when they are
        ' created.
        Dim doorGalItems As IEnumerable = TryCast(GroupAccessLevelsGrid.ItemsSource, IEnumerable)
        If doorGalItems IsNot Nothing Then
            For Each item In doorGalItems
                Dim row As GridViewRow = TryCast(GroupAccessLevelsGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        ' Hides or shows the time zone column after the permission check, since its IsVisible
        ' binding was evaluated too early.
        TimeZoneComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        Dim readerItems As IEnumerable = TryCast(BasicViewReaders.ItemsSource, IEnumerable)
        If readerItems IsNot Nothing Then
            For Each item In readerItems
                Dim row As GridViewRow = TryCast(BasicViewReaders.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        TimeZoneReadersComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        ' The panel holding the door time zone picker and Apply button is re-evaluated for both
        ' visibility and enablement.
        DoorGALTimeZoneGrid.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        DoorGALTimeZoneGrid.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        'This control needs to be updated because the binding is before permissions are checked.
        ElevatorGroupAccessLevelsSetupTab.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()

        ' Same per-row refresh as the door grids, for the elevator advanced grid and then the
        ' basic floor list.
        Dim elevatorGalItems As IEnumerable = TryCast(ElevatorGroupAccessLevelsGrid.ItemsSource, IEnumerable)
        If elevatorGalItems IsNot Nothing Then
            For Each item In elevatorGalItems
                Dim row As GridViewRow = TryCast(ElevatorGroupAccessLevelsGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        TimeZoneElevatorsComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        Dim floorItems As IEnumerable = TryCast(BasicViewFloors.ItemsSource, IEnumerable)
        If floorItems IsNot Nothing Then
            For Each item In floorItems
                Dim row As GridViewRow = TryCast(BasicViewFloors.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        TimeZoneFloorsComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        ElevatorGALTimeZoneGrid.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        ElevatorGALTimeZoneGrid.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        ' The four destination columns, front and rear in both the advanced and basic floor grids,
        ' are refreshed the same way.
        DestinationFrontCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        DestinationRearCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        BasicDestFrontCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        BasicDestRearCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' When a SiteViewModel arrives, the elevator controls are collapsed and the current tab index
    ''' is jogged through 0 and back. When a tab other than the first is open, this raises
    ''' SelectionChanged so GroupSetupTabs_SelectionChanged recomputes panel visibility for the new
    ''' site. The WaitCursor is disposed at End Using even on exceptions.
    ''' </summary>
    Private Sub GroupAccessLevelsSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Using New WaitCursor
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is SiteViewModel Then
                ' The elevator branch of GroupSetupTabs_SelectionChanged makes these controls
                ' visible again only when the site has banks and an active group.
                ElevatorGroupAccessLevelsSetupControls.Visibility = Visibility.Collapsed
                Dim index As Integer = GroupSetupTabs.SelectedIndex
                GroupSetupTabs.SelectedIndex = 0
                GroupSetupTabs.SelectedIndex = index
            End If

            'All copy data gets clear because it can be of a differente type(Elevator, Door), which results in exceptions when pasting.
            Me._copiedGroupAccessLevels.Clear()
        End Using
    End Sub

    ''' <summary>
    ''' Only a non-empty selection rebuilds filters. ResetFilters ignores any grid other than the
    ''' three basic group lists, so wiring this to another grid has no effect.
    ''' </summary>
    Private Sub GroupGrid_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs)
        Using New WaitCursor
            If DirectCast(sender, RadGridView).SelectedItem IsNot Nothing Then
                Me.ResetFilters(sender)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' In advanced mode a time zone must be chosen; it is then written to every selected grid row
    ''' and the selection is cleared. In basic mode it is written to the selected reader rows of the
    ''' group chosen in BasicViewGroups.
    ''' </summary>
    Private Sub ApplyDoorGroupAccessLevel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Using New WaitCursor
                If ShowAdvancedView.IsChecked.GetValueOrDefault Then
                    If DoorGroupAccessLevelOptions.SelectedValue IsNot Nothing Then
                        For Each item As GroupAccessLevel In GroupAccessLevelsGrid.SelectedItems
                            ' Setting TimeZone can raise a ValidationException, caught below. Rows
                            ' earlier in the loop keep the value they already received.
                            item.TimeZone = DoorGroupAccessLevelOptions.SelectedValue
                        Next
                        GroupAccessLevelsGrid.SelectedItems.Clear()
                    End If
                Else
                    Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
                    If viewModel IsNot Nothing AndAlso viewModel.Site IsNot Nothing Then
                        Dim site As Site = viewModel.Site
                        Dim group As Group = DirectCast(BasicViewGroups.SelectedItem, Group)
                        If group IsNot Nothing Then
                            For Each item As GroupAccessLevel In BasicViewReaders.SelectedItems
                                If item IsNot Nothing Then
                                    item.TimeZone = DoorGroupAccessLevelOptions.SelectedValue
                                End If
                            Next
                        End If
                        ' Clearing and then restoring the group selection raises SelectionChanged
                        ' again for the same group, so handlers that follow the group selection,
                        ' such as the one that rebuilds the reader filters, run once more.
                        BasicViewGroups.SelectedItem = Nothing
                        BasicViewGroups.SelectedItem = group
                        BasicViewReaders.SelectedItems.Clear()
                    End If
                End If
            End Using
        Catch ex As System.ComponentModel.DataAnnotations.ValidationException
            ' Both catch blocks log the same heading plus exception text. A validation error shows
            ' its own message to the user, while any other exception shows only the generic
            ' SaveError resource text.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Door Group Access Levels Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(ex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = ResourceTools.GetResource("SaveError")
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Door Group Access Levels Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the door Apply, driven by ShowAdvancedElevatorView: the advanced grid's
    ''' selected rows, or in basic view the floors selected for the group chosen in
    ''' BasicViewElevatorGroups.
    ''' </summary>
    Private Sub ApplyElevatorGroupAccessLevel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Using New WaitCursor
                If ShowAdvancedElevatorView.IsChecked.GetValueOrDefault Then
                    If ElevatorGroupAccessLevelOptions.SelectedValue IsNot Nothing Then
                        For Each item As GroupAccessLevel In ElevatorGroupAccessLevelsGrid.SelectedItems
                            item.TimeZone = ElevatorGroupAccessLevelOptions.SelectedValue
                        Next

                        ElevatorGroupAccessLevelsGrid.SelectedItems.Clear()
                    End If
                Else
                    Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
                    If viewModel IsNot Nothing AndAlso viewModel.Site IsNot Nothing Then
                        Dim site As Site = viewModel.Site
                        Dim group As Group = DirectCast(BasicViewElevatorGroups.SelectedItem, Group)
                        If group IsNot Nothing Then
                            For Each item As GroupAccessLevel In BasicViewFloors.SelectedItems
                                If item IsNot Nothing Then
                                    item.TimeZone = ElevatorGroupAccessLevelOptions.SelectedValue
                                End If
                            Next
                        End If
                        BasicViewElevatorGroups.SelectedItem = Nothing
                        BasicViewElevatorGroups.SelectedItem = group
                        BasicViewFloors.SelectedItems.Clear()
                    End If
                End If
            End Using
        Catch ex As System.ComponentModel.DataAnnotations.ValidationException
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Elevator Group Access Levels Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(ex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = ResourceTools.GetResource("SaveError")
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Elevator Group Access Levels Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the door Apply for E-Plex doors, driven by ShowAdvancedEPlexView and using
    ''' BasicViewEPlexGroups and BasicViewEPlexDoors in basic view.
    ''' </summary>
    Private Sub ApplyEPlexDoorGroupAccessLevel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Using New WaitCursor
                If ShowAdvancedEPlexView.IsChecked.GetValueOrDefault Then
                    If EPlexDoorGroupAccessLevelOptions.SelectedValue IsNot Nothing Then
                        For Each item As GroupAccessLevel In EPlexGroupAccessLevelsGrid.SelectedItems
                            item.TimeZone = EPlexDoorGroupAccessLevelOptions.SelectedValue
                        Next
                        EPlexGroupAccessLevelsGrid.SelectedItems.Clear()
                    End If
                Else
                    Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
                    If viewModel IsNot Nothing AndAlso viewModel.Site IsNot Nothing Then
                        Dim site As Site = viewModel.Site
                        Dim group As Group = DirectCast(BasicViewEPlexGroups.SelectedItem, Group)
                        If group IsNot Nothing Then
                            For Each item As GroupAccessLevel In BasicViewEPlexDoors.SelectedItems
                                If item IsNot Nothing Then
                                    item.TimeZone = EPlexDoorGroupAccessLevelOptions.SelectedValue
                                End If
                            Next
                        End If
                        BasicViewEPlexGroups.SelectedItem = Nothing
                        BasicViewEPlexGroups.SelectedItem = group
                        BasicViewEPlexDoors.SelectedItems.Clear()
                    End If
                End If
            End Using
        Catch ex As System.ComponentModel.DataAnnotations.ValidationException
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set E-Plex Door Group Access Levels Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(ex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = ResourceTools.GetResource("SaveError")
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set E-Plex Door Group Access Levels Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the floor filters for a new bank. The basic floor list keeps rows of the selected
    ''' elevator group, and the advanced grid keeps rows of active groups. A real bank adds a
    ''' Floor.Parent.ID filter to both. For example, with group ID 3 and bank ID 7, the basic list
    ''' shows floors where Group.ID is 3 and Floor.Parent.ID is 7.
    ''' </summary>
    Private Sub BankOptions_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' SelectionChanged can fire while the XAML is still being loaded, before BasicViewFloors
        ' has been assigned; the check skips that early call.
        If Me.BasicViewFloors IsNot Nothing Then
            Using New WaitCursor
                Dim filter As New FilterDescriptor()
                filter.Member = "Group.ID"
                filter.Operator = FilterOperator.IsEqualTo
                If Me.BasicViewElevatorGroups.SelectedItem IsNot Nothing Then filter.Value = DirectCast(Me.BasicViewElevatorGroups.SelectedItem, Group).ID

                Dim groupActiveFilter As New FilterDescriptor()
                groupActiveFilter.Member = "Group.Active"
                groupActiveFilter.Operator = FilterOperator.IsEqualTo
                groupActiveFilter.Value = True

                ElevatorGroupAccessLevelsGrid.FilterDescriptors.Clear()
                BasicViewFloors.FilterDescriptors.Clear()

                BasicViewFloors.FilterDescriptors.Add(filter)
                Me.ElevatorGroupAccessLevelsGrid.FilterDescriptors.Add(groupActiveFilter)

                ' Copied floor access levels are dropped whenever the bank changes.
                Me._copiedGroupAccessLevels.Clear()
                ' Real entries are Bank objects; a literal ComboBoxItem entry means no bank
                ' restriction, so only an actual Bank adds the parent filter.
                If TypeOf (Me.BankOptions.SelectedItem) IsNot ComboBoxItem AndAlso Me.BankOptions.SelectedItem IsNot Nothing Then
                    Dim floorParentsFilter As New FilterDescriptor()
                    floorParentsFilter.Member = "Floor.Parent.ID"
                    floorParentsFilter.Operator = FilterOperator.IsEqualTo
                    floorParentsFilter.Value = DirectCast(BankOptions.SelectedItem, Bank).ID
                    BasicViewFloors.FilterDescriptors.Add(floorParentsFilter)

                    Dim readerParentsFilter As New FilterDescriptor()
                    readerParentsFilter.Member = "Floor.Parent.ID"
                    readerParentsFilter.Operator = FilterOperator.IsEqualTo
                    readerParentsFilter.Value = DirectCast(BankOptions.SelectedItem, Bank).ID
                    Me.ElevatorGroupAccessLevelsGrid.FilterDescriptors.Add(readerParentsFilter)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' SelectionChanged bubbles up from nested selectors such as combos and grids, so only changes
    ''' raised by the tab control itself are processed. Setting Handled stops the event from
    ''' bubbling further.
    ''' </summary>
    Private Sub GroupSetupTabs_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Using New WaitCursor
            If Object.Equals(e.OriginalSource, GroupSetupTabs) Then

                _copiedGroupAccessLevels.Clear()
                Dim selectedTab As TabItem = DirectCast(GroupSetupTabs.SelectedItem, TabItem)
                Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
                Dim hasGroup As Boolean = False
                If viewModel IsNot Nothing AndAlso viewModel.Site IsNot Nothing AndAlso viewModel.Site.Groups IsNot Nothing Then
                    ' True when the site has at least one active group. The E-Plex case below
                    ' replaces it with whether any active E-Plex group exists.
                    hasGroup = viewModel.Site.Groups.FirstOrDefault((Function(x) x.Active)) IsNot Nothing
                End If

                If selectedTab IsNot Nothing Then
                    Select Case selectedTab.Name
                        Case "DoorGroupAccessLevelsSetupTab"
                            ' With door access levels present, the controls show only when an
                            ' active group exists and the message shows otherwise. An empty
                            ' collection leaves both untouched, and a Nothing collection updates
                            ' only the message.
                            If viewModel.Site.DoorGroupAccessLevels IsNot Nothing Then
                                If viewModel.Site.DoorGroupAccessLevels.Count > 0 Then
                                    DoorGroupAccessLevelsSetupControls.Visibility = If(hasGroup, Visibility.Visible, Visibility.Collapsed)
                                    noDoorGroupsMessage.Visibility = If(hasGroup, Visibility.Collapsed, Visibility.Visible)
                                End If
                            Else
                                noDoorGroupsMessage.Visibility = If(hasGroup, Visibility.Collapsed, Visibility.Visible)
                            End If

                        ' Without banks the message is hidden and the controls keep the collapsed
                        ' state set on data context change, so the tab shows neither.
                        Case "ElevatorGroupAccessLevelsSetupTab"
                            If viewModel.Site.Banks IsNot Nothing Then
                                If viewModel.Site.Banks.Count > 0 Then
                                    ElevatorGroupAccessLevelsSetupControls.Visibility = If(hasGroup, Visibility.Visible, Visibility.Collapsed)
                                    noElevatorGroupsMessage.Visibility = If(hasGroup, Visibility.Collapsed, Visibility.Visible)
                                Else
                                    noElevatorGroupsMessage.Visibility = Visibility.Collapsed
                                End If
                            Else
                                noElevatorGroupsMessage.Visibility = Visibility.Collapsed
                            End If

                        Case "EPlexGroupAccessLevelsSetupTab"
                            If viewModel IsNot Nothing AndAlso viewModel.ActiveEPlexGroups IsNot Nothing Then
                                hasGroup = viewModel.ActiveEPlexGroups.Count > 0
                            End If

                            If viewModel.Site.EPlexGroupAccessLevels IsNot Nothing Then
                                If viewModel.Site.EPlexGroupAccessLevels.Count > 0 Then
                                    EPlexDoorGroupAccessLevelsSetupControl.Visibility = If(hasGroup, Visibility.Visible, Visibility.Collapsed)
                                    noEPlexGroupsMessage.Visibility = If(hasGroup, Visibility.Collapsed, Visibility.Visible)
                                End If
                            Else
                                noEPlexGroupsMessage.Visibility = If(hasGroup, Visibility.Collapsed, Visibility.Visible)
                            End If
                    End Select

                End If
                e.Handled = True
            End If
        End Using
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns True when leaving may proceed. It prompts only if the groups or any of the three
    ''' access level collections were modified. Yes returns the result of Save, No rejects pending
    ''' changes on the three access level collections and allows leaving, and Cancel or closing the
    ''' box returns False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim continueExit = True
        Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.Site.Groups IsNot Nothing And viewModel.Site.DoorGroupAccessLevels IsNot Nothing And viewModel.Site.ElevatorGroupAccessLevels IsNot Nothing AndAlso viewModel.Site.EPlexGroupAccessLevels IsNot Nothing Then
            If viewModel.Site.Groups.WasModified Or viewModel.Site.DoorGroupAccessLevels.WasModified Or viewModel.Site.ElevatorGroupAccessLevels.WasModified Or viewModel.Site.EPlexGroupAccessLevels.WasModified Then

                Dim result = MessageBox.Show(ResourceTools.GetResource("SaveChangesQuestion"), ResourceTools.GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)

                Select Case result
                    Case MessageBoxResult.Yes
                        Using New WaitCursor
                            continueExit = Me.Save
                        End Using

                    Case MessageBoxResult.No
                        Using New WaitCursor
                            viewModel.Site.DoorGroupAccessLevels.RejectChanges()
                            viewModel.Site.ElevatorGroupAccessLevels.RejectChanges()
                            viewModel.Site.EPlexGroupAccessLevels.RejectChanges()
                        End Using

                    Case Else
                        continueExit = False

                End Select

            End If
        End If
        Return continueExit
    End Function

    ''' <summary>
    ''' Returns True only when the save call completes. A lost connection or a missing edit role
    ''' stops it before any save is attempted, and each caught exception type shows its own message
    ''' and leaves the result False.
    ''' </summary>
    Public Function Save() As Boolean
        'Connectivity Check
        Dim ErrorMessage As String
        Dim caption As String

        Dim success As Boolean = False

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return success
        End If

        ' The current principal must hold the Edit-GroupAccessLevels role; otherwise a message
        ' naming the page is shown and nothing is saved.
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)).IsInRole("Edit-GroupAccessLevels") Then
            Dim errorCaption As String = ResourceTools.GetResource("GroupAccessLevels")
            Dim permissionMessage As String = String.Format(ResourceTools.GetResource("NoPermissionToEdit"), errorCaption)
            MessageBox.Show(permissionMessage, errorCaption, MessageBoxButton.OK, MessageBoxImage.Error)
            Return success
        End If

        Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing Then
            Try
                ' One call saves every kind at once through GroupAccessLevelTypes.All, rather than
                ' each tab saving separately.
                viewModel.Site.SaveGroupAccessLevels(GroupAccessLevelTypes.All)
                success = True
            Catch ex As SecurityException
                caption = ResourceTools.GetResource("GroupAccessLevels")
                ErrorMessage = String.Format(ResourceTools.GetResource("NoPermissionToEdit"), caption)
                MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                caption = ResourceTools.GetResource("ConcurrencyExceptionTitle")
                ErrorMessage = ResourceTools.GetResource("ConcurrencyExceptionMessage")

                Dim result As MessageBoxResult = MessageBox.Show(ErrorMessage, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning)
                If result = MessageBoxResult.No Then
                    ' The door, elevator and E-Plex collections are refreshed in this handler.
                    viewModel.Site.DoorGroupAccessLevels.Refresh(False)
                    viewModel.Site.ElevatorGroupAccessLevels.Refresh(False)
                    viewModel.Site.EPlexGroupAccessLevels.Refresh(False)
                Else
                    viewModel.Site.DoorGroupAccessLevels.Refresh(True)
                    viewModel.Site.ElevatorGroupAccessLevels.Refresh(True)
                    viewModel.Site.EPlexGroupAccessLevels.Refresh(True)
                    success = Save()
                End If
            Catch dclEx As ValvivioDatabaseConnectionLostException
                MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch kvex As ValvivioValidationException
                MessageBox.Show(kvex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                caption = ResourceTools.GetResource("SaveError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
                MessageBox.Show(caption, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        Return success
    End Function

    ''' <summary>
    ''' Reloads every collection that is present, passing True to each Refresh; DoorGroups takes an
    ''' extra Nothing argument. Collections that are Nothing are skipped.
    ''' </summary>
    Public Sub Refresh()
        Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing Then
            If viewModel.Site.TimeZones IsNot Nothing Then viewModel.Site.TimeZones.Refresh(True)
            If viewModel.Site.Groups IsNot Nothing Then viewModel.Site.Groups.Refresh(True)
            If viewModel.Site.DoorGroupAccessLevels IsNot Nothing Then viewModel.Site.DoorGroupAccessLevels.Refresh(True)
            If viewModel.Site.ElevatorGroupAccessLevels IsNot Nothing Then viewModel.Site.ElevatorGroupAccessLevels.Refresh(True)
            If viewModel.Site.DoorGroups IsNot Nothing Then viewModel.Site.DoorGroups.Refresh(True, Nothing)
            If viewModel.Site.EPlexGroupAccessLevels IsNot Nothing Then viewModel.Site.EPlexGroupAccessLevels.Refresh(True)
        End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Applies defaults after the site listing selection changes. Empty bank and door group combos
    ''' take their first entry, and basic group lists without a selection get the first active
    ''' group. All row selections are cleared and the time zone pickers are set from the site
    ''' default.
    ''' </summary>
    Private Sub SetDefaultSelectedGroup()
        If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is SiteViewModel Then

            If Me.BankOptions.SelectedItem Is Nothing Then
                Me.BankOptions.SelectedIndex = 0
            End If

            If Me.DoorGroupOptions.SelectedItem Is Nothing Then
                Me.DoorGroupOptions.SelectedIndex = 0
            End If

            ' Runs when at least one of the three lists lacks a selection; a list that already has
            ' one keeps it.
            If Me.BasicViewGroups.SelectedItem Is Nothing OrElse Me.BasicViewElevatorGroups.SelectedItem Is Nothing OrElse Me.BasicViewEPlexGroups.SelectedItem Is Nothing Then

                If DirectCast(Me.DataContext, SiteViewModel).Site.Groups IsNot Nothing Then
                    Dim defaultGroup As Group = DirectCast(Me.DataContext, SiteViewModel).Site.Groups.FirstOrDefault(Function(x) _
                                                                                                                        x.Active)

                    _selectedGroup = defaultGroup

                    If Me.BasicViewGroups.SelectedItem Is Nothing Then
                        Me.BasicViewGroups.SelectedItem = defaultGroup
                        Me.BasicViewGroups.SelectedItems.Add(defaultGroup)
                    End If

                    If Me.BasicViewElevatorGroups.SelectedItem Is Nothing Then
                        Me.BasicViewElevatorGroups.SelectedItem = defaultGroup
                        Me.BasicViewElevatorGroups.SelectedItems.Add(defaultGroup)
                    End If

                    If Me.BasicViewEPlexGroups.SelectedItem Is Nothing Then
                        ' The E-Plex list needs its own lookup that also requires IsEPlex, so it
                        ' can get a different group from the door and elevator lists.
                        defaultGroup = DirectCast(Me.DataContext, SiteViewModel).Site.Groups.FirstOrDefault(Function(x) _
                                                                                                                x.IsEPlex AndAlso _
                                                                                                                x.Active)
                        Me.BasicViewEPlexGroups.SelectedItem = defaultGroup
                        Me.BasicViewEPlexGroups.SelectedItems.Add(defaultGroup)
                    End If
                End If
            End If

            Me.BasicViewReaders.SelectedItems.Clear()
            Me.GroupAccessLevelsGrid.SelectedItems.Clear()
            Me.BasicViewFloors.SelectedItems.Clear()
            Me.ElevatorGroupAccessLevelsGrid.SelectedItems.Clear()
            Me.BasicViewEPlexDoors.SelectedItems.Clear()
            Me.EPlexGroupAccessLevelsGrid.SelectedItems.Clear()

            Me.DoorGroupAccessLevelOptions.SelectedValue = DirectCast(Me.DataContext, SiteViewModel).Site.DefaultTimeZone
            Me.ElevatorGroupAccessLevelOptions.SelectedValue = DirectCast(Me.DataContext, SiteViewModel).Site.DefaultTimeZone
            ' The E-Plex picker falls back to Always unless the default is NotApplicable. For
            ' example, a site default of AllDay gives Always, while NotApplicable stays
            ' NotApplicable.
            Me.EPlexDoorGroupAccessLevelOptions.SelectedValue = If(DirectCast(Me.DataContext, SiteViewModel).Site.DefaultTimeZone = TimeZone.NotApplicable, TimeZone.NotApplicable, TimeZone.Always)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the item list filter of a basic tab from its group list: rows whose Group.ID equals
    ''' the selected group, plus a parent filter when the ACU, door group or bank combo holds a real
    ''' entry. For example, selecting group ID 4 with ACU ID 2 leaves readers with Group.ID 4 and
    ''' Reader.Parent.ID 2. Other grids are ignored.
    ''' </summary>
    Private Sub ResetFilters(ByVal sender As Object)
        Dim grid As RadGridView = DirectCast(sender, RadGridView)

        If Object.Equals(grid, BasicViewGroups) OrElse Object.Equals(grid, BasicViewElevatorGroups) OrElse Object.Equals(grid, BasicViewEPlexGroups) Then
            Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)

            If viewModel IsNot Nothing AndAlso viewModel.Site IsNot Nothing Then
                Dim filter As New FilterDescriptor()
                filter.Member = "Group.ID"
                filter.Operator = FilterOperator.IsEqualTo
                If grid.SelectedItem IsNot Nothing Then filter.Value = DirectCast(grid.SelectedItem, Group).ID

                If Object.Equals(grid, BasicViewGroups) Then
                    BasicViewReaders.FilterDescriptors.Clear()

                    If TypeOf (ACUOptions.SelectedItem) IsNot ComboBoxItem AndAlso ACUOptions.SelectedItem IsNot Nothing Then
                        Dim filter2 As New FilterDescriptor()
                        filter2.Member = "Reader.Parent.ID"
                        filter2.Operator = FilterOperator.IsEqualTo
                        filter2.Value = DirectCast(ACUOptions.SelectedItem, ACU).ID
                        Me.BasicViewReaders.FilterDescriptors.Add(filter2)
                    End If

                    Me.BasicViewReaders.FilterDescriptors.Add(filter)
                ElseIf Object.Equals(grid, BasicViewEPlexGroups) Then
                    BasicViewEPlexDoors.FilterDescriptors.Clear()

                    If TypeOf (DoorGroupOptions.SelectedItem) IsNot ComboBoxItem AndAlso DoorGroupOptions.SelectedItem IsNot Nothing Then
                        Dim eplexDoorFilter As New FilterDescriptor()
                        eplexDoorFilter.Member = "EPlexDoor.Parent.ID"
                        eplexDoorFilter.Operator = FilterOperator.IsEqualTo
                        eplexDoorFilter.Value = DirectCast(DoorGroupOptions.SelectedItem, DoorGroup).ID
                        BasicViewEPlexDoors.FilterDescriptors.Add(eplexDoorFilter)
                    End If

                    BasicViewEPlexDoors.FilterDescriptors.Add(filter)
                Else
                    BasicViewFloors.FilterDescriptors.Clear()
                    If TypeOf (BankOptions.SelectedItem) IsNot ComboBoxItem AndAlso BankOptions.SelectedItem IsNot Nothing Then
                        Dim filter2 As New FilterDescriptor()
                        filter2.Operator = FilterOperator.IsEqualTo
                        filter2.Member = "Floor.Parent.ID"
                        filter2.Value = DirectCast(BankOptions.SelectedItem, Bank).ID
                        BasicViewFloors.FilterDescriptors.Add(filter2)
                    End If

                    BasicViewFloors.FilterDescriptors.Add(filter)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the grids with their appropriate filters applied
    ''' </summary>
    Private Sub AccessLevelsSetupControls_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        If e.NewValue = True Then
            If Object.Equals(BasicViewGroups, sender) OrElse
               Object.Equals(BasicViewReaders, sender) OrElse
               Object.Equals(BasicViewElevatorGroups, sender) OrElse
               Object.Equals(BasicViewFloors, sender) OrElse
               Object.Equals(BasicViewEPlexGroups, sender) OrElse
               Object.Equals(BasicViewEPlexDoors, sender) OrElse
               Object.Equals(GroupAccessLevelsGrid, sender) OrElse
               Object.Equals(ElevatorGroupAccessLevelsGrid, sender) Then


                Dim newFilter As New FilterDescriptor()
                If Not Object.Equals(GroupAccessLevelsGrid, sender) AndAlso Not Object.Equals(ElevatorGroupAccessLevelsGrid, sender) Then
                    newFilter.Member = "Active"
                    newFilter.Operator = FilterOperator.IsEqualTo
                    newFilter.Value = True
                Else
                    newFilter.Member = "Group.Active"
                    newFilter.Operator = FilterOperator.IsEqualTo
                    newFilter.Value = True
                End If

                ' sender is typed Object, so these are late-bound calls; they work because every
                ' sender accepted above is a grid exposing FilterDescriptors.
                sender.FilterDescriptors.Clear()
                sender.FilterDescriptors.Add(newFilter)

                If Object.Equals(GroupAccessLevelsGrid, sender) AndAlso TypeOf (Me.ACUOptions.SelectedItem) IsNot ComboBoxItem AndAlso Not Me.ACUOptions.SelectedItem Is Nothing Then
                    Dim filter2 As New FilterDescriptor()
                    filter2.Member = "Reader.Parent.ID"
                    filter2.Operator = FilterOperator.IsEqualTo
                    filter2.Value = DirectCast(ACUOptions.SelectedItem, ACU).ID
                    Me.GroupAccessLevelsGrid.FilterDescriptors.Add(filter2)
                End If

            End If

            ' For basic views the group-based filters are then rebuilt by ResetFilters from the
            ' matching group list, which clears and repopulates the item list's filters after the
            ' active filter set above.
            If Object.Equals(BasicViewGroups, sender) OrElse Object.Equals(BasicViewReaders, sender) Then
                ResetFilters(Me.BasicViewGroups)
            ElseIf Object.Equals(BasicViewEPlexGroups, sender) OrElse Object.Equals(BasicViewEPlexDoors, sender) Then
                ResetFilters(Me.BasicViewEPlexGroups)
            ElseIf Object.Equals(BasicViewElevatorGroups, sender) OrElse Object.Equals(BasicViewFloors, sender) Then
                ResetFilters(Me.BasicViewElevatorGroups)
            ElseIf Object.Equals(GroupAccessLevelsGrid, sender) Then
                'do nothing
            ElseIf Object.Equals(ElevatorGroupAccessLevelsGrid, sender) Then
                'do nothing
            End If

        End If
    End Sub

    ''' <summary>
    ''' The Group comes from the DataContext of the clicked element. Any earlier copy is discarded
    ''' before the group's door access levels are captured.
    ''' </summary>
    Private Sub gal_copy_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim group = CType(CType(sender, FrameworkElement).DataContext, Group)
        _copiedGroupAccessLevels.Clear()
        CopyGroupAccessSettings(group, True)
    End Sub

    ''' <summary>
    ''' Same as the door copy, but captures the group's elevator access levels.
    ''' </summary>
    Private Sub egal_copy_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim group = CType(CType(sender, FrameworkElement).DataContext, Group)
        _copiedGroupAccessLevels.Clear()
        CopyGroupAccessSettings(group, False)
    End Sub

    ''' <summary>
    ''' Collects the access levels of the door or elevator collection whose Group equals grp, then
    ''' materializes them into a new list so the query is not re-run at paste time. With no view
    ''' model, site or group, the list stays as the caller left it, empty.
    ''' </summary>
    Private Sub CopyGroupAccessSettings(grp As Group, doorGroupAccessLevelsCopied As Boolean)
        Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.Site IsNot Nothing AndAlso grp IsNot Nothing Then
            Dim gals As IEnumerable(Of GroupAccessLevel)

            If doorGroupAccessLevelsCopied Then
                gals = (From gal As DoorGroupAccessLevel In viewModel.Site.DoorGroupAccessLevels
                       Select DirectCast(gal, GroupAccessLevel)).Where(Function(gal As GroupAccessLevel) gal.Group = grp).
                       Select(Function(gal) gal)
            Else
                gals = (From gal As ElevatorGroupAccessLevel In viewModel.Site.ElevatorGroupAccessLevels
                       Select DirectCast(gal, GroupAccessLevel)).Where(Function(gal As GroupAccessLevel) gal.Group = grp).
                       Select(Function(gal) gal)
            End If

            _copiedGroupAccessLevels = New List(Of GroupAccessLevel)(gals)
        End If
    End Sub

    ''' <summary>
    ''' Matches each access level of the target group to the copied one for the same reader or floor
    ''' ID and takes its TimeZone. For example, if readers 5 and 6 were copied as Always and
    ''' NotApplicable and the target has readers 5 and 9, reader 5 becomes Always and reader 9 is
    ''' unchanged.
    ''' </summary>
    Private Sub gal_paste_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim grp As Group = CType(CType(sender, FrameworkElement).DataContext, Group)
        Dim vm As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)

        If vm IsNot Nothing AndAlso vm.Site IsNot Nothing AndAlso Me._copiedGroupAccessLevels.Count > 0 Then

            ' The kind is read from the first copied entry; anything that is not a door access
            ' level is treated as an elevator access level.
            Dim isDoorGroupAccessLevel As Boolean = TypeOf (Me._copiedGroupAccessLevels(0)) Is DoorGroupAccessLevel

            If grp IsNot Nothing Then
                Dim gals As IEnumerable(Of GroupAccessLevel)
                If isDoorGroupAccessLevel Then
                    gals = (From gal As DoorGroupAccessLevel In vm.Site.DoorGroupAccessLevels
                        Select DirectCast(gal, GroupAccessLevel)).Where(Function(gal As GroupAccessLevel) gal.Group = grp).
                        Select(Function(gal) gal)

                    For Each currentGal In gals
                        Dim reader_id = CType(currentGal, DoorGroupAccessLevel).Reader.ID
                        Dim newGal As GroupAccessLevel = Me._copiedGroupAccessLevels.FirstOrDefault(Function(g) _
                                CType(g, DoorGroupAccessLevel).Reader.ID = reader_id)
                        If newGal IsNot Nothing Then
                            currentGal.TimeZone = newGal.TimeZone
                        End If
                    Next
                Else
                    gals = (From gal As ElevatorGroupAccessLevel In vm.Site.ElevatorGroupAccessLevels
                        Select DirectCast(gal, GroupAccessLevel)).Where(Function(gal As GroupAccessLevel) gal.Group = grp).
                        Select(Function(gal) gal)

                    For Each currentGal In gals
                        Dim floor_id = CType(currentGal, ElevatorGroupAccessLevel).Floor.ID
                        Dim newGal As GroupAccessLevel = Me._copiedGroupAccessLevels.FirstOrDefault(Function(g) _
                                CType(g, ElevatorGroupAccessLevel).Floor.ID = floor_id)
                        If newGal IsNot Nothing Then
                            currentGal.TimeZone = newGal.TimeZone
                        End If
                    Next

                End If
            End If
        End If
    End Sub

#End Region

#Region "IAuroraSetupControl"

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' DataContext is set first, so the DataContextChanged handler has already run for the new view
    ''' model when the listing selection changes.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        Me.DataContext = New SiteViewModel(site)
        Me.SitesListing.SelectedItem = site
    End Sub

    ''' <summary>
    ''' The page manager handles the site change first; defaults are applied afterwards against the
    ''' resulting DataContext.
    ''' </summary>
    Protected Friend Sub SitesListing_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        _pageManager.SitesListing_SelectionChanged(sender, e)
        SetDefaultSelectedGroup()
    End Sub

    ''' <summary>
    ''' Prompts the User to save when navigating away from this page.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        'If navigating away from this page, validate the current data.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            ' Removing the handler means later navigations are not intercepted again. With the
            ' database unreachable, ConfirmExit is not even called and navigation is always
            ' cancelled.
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Feeds the basic pickers' special entries; an item is accepted only when its TimeZone is
    ''' AllDay or NotApplicable.
    ''' </summary>
    Private Sub SpecialTimeZonesCVS_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        'Only allow the AllDay and NotApplicable TimeZones.
        If CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.AllDay OrElse CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.NotApplicable Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' An item is rejected when its TimeZone is AllDay, NotApplicable or Always, or when its Type
    ''' is FilterTimeZone; every other time zone is accepted.
    ''' </summary>
    Private Sub FilteredTimeZonesCVS_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        'Exclude the AllDay, NotApplicable and Always TimeZones and the filter time zones.
        If CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.AllDay OrElse _
            CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.NotApplicable OrElse _
            CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.Always OrElse _
            CType(e.Item, TimeZoneSettingsBySite).TimeZone.Type = ScheduleTypes.FilterTimeZone Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

    ''' <summary>
    ''' E-Plex special entries: only NotApplicable and Always pass, matching the values
    ''' SetDefaultSelectedGroup can assign to the E-Plex picker.
    ''' </summary>
    Private Sub EPlexSpecialTimeZonesCVS_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        'Only allow the NotApplicable and Always TimeZones.
        If CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.NotApplicable OrElse CType(e.Item, TimeZoneSettingsBySite).TimeZone.Equals(TimeZone.Always) Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Accepts only time zones that appear among the selected door group's schedules, and never
    ''' Always; with the "All" entry (a ComboBoxItem) or nothing chosen, none.
    ''' </summary>
    Private Sub EPlexFilteredTimeZonesCVS_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        'If DoorGroup doesn't have schedules hence always, don't allow to paste the access into door group
        If TypeOf (DoorGroupOptions.SelectedItem) IsNot ComboBoxItem AndAlso DoorGroupOptions.SelectedItem IsNot Nothing AndAlso TryCast(DoorGroupOptions.SelectedItem, DoorGroup).Schedules.FirstOrDefault(Function(x) x.TimeZone.Equals(CType(e.Item, TimeZoneSettingsBySite).TimeZone)) IsNot Nothing Then
            If Not CType(e.Item, TimeZoneSettingsBySite).TimeZone.Equals(TimeZone.Always) Then
                e.Accepted = True
            Else
                e.Accepted = False
            End If
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the reader filters for a new ACU. The basic reader list keeps rows of the selected
    ''' group, and the advanced grid keeps rows of active groups. A real ACU adds a Reader.Parent.ID
    ''' filter to both. For example, ACU ID 2 with group ID 4 leaves readers with Group.ID 4 and
    ''' Reader.Parent.ID 2.
    ''' </summary>
    Private Sub ACUOptions_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Me.BasicViewReaders IsNot Nothing Then

            Dim filter As New FilterDescriptor()
            filter.Member = "Group.ID"
            filter.Operator = FilterOperator.IsEqualTo
            If Me.BasicViewGroups.SelectedItem IsNot Nothing Then filter.Value = DirectCast(Me.BasicViewGroups.SelectedItem, Group).ID

            Dim groupActiveFilter As New FilterDescriptor()
            groupActiveFilter.Member = "Group.Active"
            groupActiveFilter.Operator = FilterOperator.IsEqualTo
            groupActiveFilter.Value = True

            Me.GroupAccessLevelsGrid.FilterDescriptors.Clear()
            BasicViewReaders.FilterDescriptors.Clear()

            BasicViewReaders.FilterDescriptors.Add(filter)
            Me.GroupAccessLevelsGrid.FilterDescriptors.Add(groupActiveFilter)

            If TypeOf (Me.ACUOptions.SelectedItem) IsNot ComboBoxItem AndAlso Me.ACUOptions.SelectedItem IsNot Nothing Then

                Dim readerParentsFilter As New FilterDescriptor()
                readerParentsFilter.Member = "Reader.Parent.ID"
                readerParentsFilter.Operator = FilterOperator.IsEqualTo
                readerParentsFilter.Value = DirectCast(ACUOptions.SelectedItem, ACU).ID
                BasicViewReaders.FilterDescriptors.Add(readerParentsFilter)

                Dim readerParentsFilter2 As New FilterDescriptor()
                readerParentsFilter2.Member = "Reader.Parent.ID"
                readerParentsFilter2.Operator = FilterOperator.IsEqualTo
                readerParentsFilter2.Value = DirectCast(ACUOptions.SelectedItem, ACU).ID
                Me.GroupAccessLevelsGrid.FilterDescriptors.Add(readerParentsFilter2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the E-Plex filters for a new door group. The basic door list keeps rows of the
    ''' selected E-Plex group, and the advanced grid keeps rows of active E-Plex groups. A real door
    ''' group adds EPlexDoor.Parent.ID to both.
    ''' </summary>
    Private Sub DoorGroupOptions_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Me.BasicViewEPlexGroups IsNot Nothing Then
            Dim filter As New FilterDescriptor()
            filter.Member = "Group.ID"
            filter.Operator = FilterOperator.IsEqualTo
            If Me.BasicViewEPlexGroups.SelectedItem IsNot Nothing Then filter.Value = DirectCast(Me.BasicViewEPlexGroups.SelectedItem, Group).ID

            Dim groupActiveFilter As New FilterDescriptor()
            groupActiveFilter.Member = "Group.Active"
            groupActiveFilter.Operator = FilterOperator.IsEqualTo
            groupActiveFilter.Value = True

            Dim groupEPlexFilter As New FilterDescriptor()
            groupEPlexFilter.Member = "Group.IsEPlex"
            groupEPlexFilter.Operator = FilterOperator.IsEqualTo
            groupEPlexFilter.Value = True

            BasicViewEPlexDoors.FilterDescriptors.Clear()
            BasicViewEPlexDoors.FilterDescriptors.Add(filter)

            EPlexGroupAccessLevelsGrid.FilterDescriptors.Clear()
            EPlexGroupAccessLevelsGrid.FilterDescriptors.Add(groupActiveFilter)
            EPlexGroupAccessLevelsGrid.FilterDescriptors.Add(groupEPlexFilter)

            If TypeOf (DoorGroupOptions.SelectedItem) IsNot ComboBoxItem AndAlso DoorGroupOptions.SelectedItem IsNot Nothing Then

                Dim eplexDoorFilter As New FilterDescriptor()
                eplexDoorFilter.Member = "EPlexDoor.Parent.ID"
                eplexDoorFilter.Operator = FilterOperator.IsEqualTo
                eplexDoorFilter.Value = DirectCast(DoorGroupOptions.SelectedItem, DoorGroup).ID
                BasicViewEPlexDoors.FilterDescriptors.Add(eplexDoorFilter)

                Dim eplexDoorFilter2 As New FilterDescriptor()
                eplexDoorFilter2.Member = "EPlexDoor.Parent.ID"
                eplexDoorFilter2.Operator = FilterOperator.IsEqualTo
                eplexDoorFilter2.Value = DirectCast(DoorGroupOptions.SelectedItem, DoorGroup).ID
                EPlexGroupAccessLevelsGrid.FilterDescriptors.Add(eplexDoorFilter2)

                ' The time zone view is refreshed only for a real door group, so any filter on it
                ' is applied again against the new selection.
                Dim cvs As CollectionViewSource = EPlexDoorGroupAccessLevelsSetupControl.FindResource("EPlexTimeZonesCVS")
                If cvs IsNot Nothing AndAlso cvs.View IsNot Nothing Then
                    cvs.View.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the list loads, for example when its tab is first shown, it takes over the group last
    ''' chosen on another tab if its own selection differs.
    ''' </summary>
    Private Sub BasicViewGroups_Loaded(sender As Object, e As RoutedEventArgs) Handles BasicViewGroups.Loaded
        If _selectedGroup IsNot Nothing AndAlso DirectCast(BasicViewGroups.SelectedItem, Base) <> _selectedGroup Then
            BasicViewGroups.SelectedItem = _selectedGroup
        End If
    End Sub

    Private Sub BasicViewElevatorGroups_Loaded(sender As Object, e As RoutedEventArgs) Handles BasicViewElevatorGroups.Loaded
        If _selectedGroup IsNot Nothing AndAlso DirectCast(BasicViewElevatorGroups.SelectedItem, Base) <> _selectedGroup Then
            BasicViewElevatorGroups.SelectedItem = _selectedGroup
        End If
    End Sub

    Private Sub BasicViewEPlexGroups_Loaded(sender As Object, e As RoutedEventArgs) Handles BasicViewEPlexGroups.Loaded
        If _selectedGroup IsNot Nothing AndAlso DirectCast(BasicViewEPlexGroups.SelectedItem, Base) <> _selectedGroup Then
            Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
            ' Restored only when the group is among ActiveEPlexGroups; otherwise the list keeps
            ' its own selection.
            If viewModel IsNot Nothing AndAlso viewModel.ActiveEPlexGroups.FirstOrDefault(Function(g) g = _selectedGroup) IsNot Nothing Then
                BasicViewEPlexGroups.SelectedItem = _selectedGroup
            End If
        End If
    End Sub

    ''' <summary>
    ''' A cleared selection keeps the previous group, so the Apply handlers' brief
    ''' deselect-and-reselect never loses _selectedGroup.
    ''' </summary>
    Private Sub BasicViewGroups_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles BasicViewGroups.SelectionChanged
        If BasicViewGroups.SelectedItem IsNot Nothing Then
            _selectedGroup = DirectCast(BasicViewGroups.SelectedItem, Group)
        End If
    End Sub

    Private Sub BasicViewElevatorGroups_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles BasicViewElevatorGroups.SelectionChanged
        If BasicViewElevatorGroups.SelectedItem IsNot Nothing Then
            _selectedGroup = DirectCast(BasicViewElevatorGroups.SelectedItem, Group)
        End If
    End Sub

    Private Sub BasicViewEPlexGroups_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles BasicViewEPlexGroups.SelectionChanged
        If BasicViewEPlexGroups.SelectedItem IsNot Nothing Then
            _selectedGroup = DirectCast(BasicViewEPlexGroups.SelectedItem, Group)
        End If
    End Sub
#End Region

End Class
