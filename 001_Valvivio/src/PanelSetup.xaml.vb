' Code-behind for a panel setup view that rearranges and rebinds its sections whenever the bound
' object changes. A Panel-subclass context is wrapped in a PanelViewModel for the content area,
' and CommunicationInfo is placed by panel type. Enabled states and the status selector are
' refreshed from their bindings. Click handlers clear the master panel or set a status.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class PanelSetup
    Private Sub PanelSetup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' Re-reads IsEnabled from each section's binding source on load instead of waiting for a
        ' change notification.
        PanelInfo.GetBindingExpression(Me.IsEnabledProperty).UpdateTarget()
        CommunicationInfo.GetBindingExpression(Me.IsEnabledProperty).UpdateTarget()
        FirmwareAndPing.GetBindingExpression(Me.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub PanelSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' IsSubclassOf excludes Panel itself, so an object whose exact type is Panel gets no view
        ' model or layout change.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType().IsSubclassOf(GetType(Panel)) Then
            Dim viewModel As New PanelViewModel(Me.DataContext)
            PanelContent.DataContext = viewModel

            Dim thisPanelsType As Type = Me.DataContext.GetType()

            'if panel is ecu
            If thisPanelsType = GetType(ECU) Then

                'change margin so everything isnt the width of the control
                CommunicationInfo.Margin = New Thickness(5, 10, 5, 10)

                'change grid column to 0, column span to 2 so it mimics the other rows
                Grid.SetRow(CommunicationInfo, 1)
                ' For an ECU, CommunicationInfo moves to row 1 and spans both columns, as
                ' PanelInfo does, so the two stack at full width.
                Grid.SetColumn(CommunicationInfo, 0)
                Grid.SetColumnSpan(CommunicationInfo, 2)

                Grid.SetColumnSpan(PanelInfo, 2)
            Else
                ' Non-ECU panels restore the side-by-side layout, undoing any ECU placement left
                ' from a previous DataContext.
                CommunicationInfo.Margin = New Thickness(0, 0, 0, 0)

                Grid.SetRow(CommunicationInfo, 0)
                Grid.SetColumn(CommunicationInfo, 1)
                Grid.SetColumnSpan(CommunicationInfo, 1)

                Grid.SetColumnSpan(PanelInfo, 1)
            End If

        End If

        ' Runs on every DataContext change, including Nothing, so the status selector follows the
        ' new context.
        ThePanelStatus.GetBindingExpression(Selector.SelectedItemProperty).UpdateTarget()
    End Sub

    Private Sub ClearMasterPanel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' An ACUViewModel exposes its panel through Panel; otherwise the context must itself be a
        ' Panel subclass, and any other context is ignored.
        If Me.DataContext IsNot Nothing AndAlso TypeOf DataContext Is ACUViewModel Then
            DirectCast(Me.DataContext, ACUViewModel).Panel.Communication.MasterPanel = Nothing
        ElseIf Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType().IsSubclassOf(GetType(Panel)) Then
            DirectCast(Me.DataContext, Panel).Communication.MasterPanel = Nothing
        End If
    End Sub

    Private Sub ThePanelStatus_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim viewModel As ACUViewModel = TryCast(Me.DataContext, ACUViewModel)

        If Not viewModel Is Nothing Then
            Dim selectedPanel As Panel = viewModel.Panel
            ' The clicked item's DataContext holds a numeric status, converted with CInt and then
            ' to the enum.
            Dim status As Enums.PanelStatus = CInt(sender.DataContext)

            If Not selectedPanel Is Nothing Then
                selectedPanel.SetPanelStatus(status)
            End If
        End If
    End Sub
End Class
