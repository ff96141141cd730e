Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Enums
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

''' <summary>
''' Shows the elevator controllers of one bank. The floor grid and bank name follow the selected
''' controller through the selection-bound resources.
''' </summary>
Public Class ElevatorBankSetup
#Region "Private Properties"
#Region "Binding Helpers"
    ''' <summary>
    ''' Provides access to the set selected ECU when it is bound.
    ''' </summary>
    ''' <value></value>
    ''' <returns>The selected ECU (or null if nothing is selected).</returns>
    Friend ReadOnly Property SelectedECU As ECU
        Get
            ' Nothing when no item is selected.
            Return DirectCast(ElevatorPanelsListing.SelectedItem, ECU)
        End Get
    End Property
#End Region
#End Region

#Region "Event Handlers"
    Private Sub ElevatorBankSetup_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Only rows that already have a container are refreshed. ContainerFromItem gives Nothing for
    ''' rows not yet generated, and those are skipped.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        ' Update the element permission bindings indicating the edit bank permissions
        ElevatorBankNameDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        ViewFloors.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()

        Dim items = TryCast(FloorsGridView.ItemsSource, System.Collections.IEnumerable)
        If items IsNot Nothing Then
            For Each item In items
                Dim row = TryCast(FloorsGridView.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    ' Update the element permission bindings indicating the edit group permissions
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' The selection is set first so the selection-bound resources follow it. The detail area is
    ''' then pointed at the same panel.
    ''' </summary>
    Friend Sub ShowPanel(selectedPanel As Panel)
        Dim selectedType = selectedPanel.PanelType

        ElevatorPanelsListing.SelectedItem = selectedPanel
        UnitDetails.DataContext = selectedPanel

    End Sub

    ''' <summary>
    ''' LoadAll runs before ECUs is read. An empty bank leaves the previous selection in place.
    ''' </summary>
    Private Sub ElevatorBankSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim currentBank = TryCast(DataContext, Bank)
        If currentBank IsNot Nothing Then
            currentBank.LoadAll()
            If currentBank.ECUs.Count > 0 Then
                ShowPanel(currentBank.ECUs.Item(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The details follow the controller chosen in the list. While another bank's controllers
    ''' load, the list's selection clears and the details keep the one ShowPanel gave them.
    ''' </summary>
    Private Sub ElevatorPanelsListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ElevatorPanelsListing.SelectionChanged
        If SelectedECU IsNot Nothing Then UnitDetails.DataContext = SelectedECU
    End Sub

    Private Sub ecuSetup_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ecuSetup.Loaded
        ' Quite a bit of this works better if we have a reference to the parent panel of the tab that we're viewing
        ecuSetup.ParentGrid = ElevatorsTabContent
    End Sub
#End Region
End Class
