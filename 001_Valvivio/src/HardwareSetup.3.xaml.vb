Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class HardwareSetup

    ''' <summary>
    ''' Raised when the overview of all the site's hardware is shown: only refresh applies there.
    ''' </summary>
    Public Event SearchDisplayed As SearchDisplayedEventHandler
    ''' <summary>
    ''' Raised when a device tab is shown: its details can be saved.
    ''' </summary>
    Public Event DetailsDisplayed As DetailsDisplayedEventHandler

    ''' <summary>
    ''' NavigationService exists only once the page is hosted, so leaving the page is watched from
    ''' here; NavigationService_Navigating removes the handler when leaving is allowed.
    ''' </summary>
    Private Sub HardwareSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Leaving a device tab asks to save its changes first; a refusal puts the previous tab back.
    ''' Selection changes of the listings inside the tabs bubble up to here and are ignored.
    ''' </summary>
    Private Sub PanelTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not Equals(e.OriginalSource, PanelTabs) OrElse PanelTabs.SelectedIndex < 0 Then Return

        If PanelTabs.SelectedIndex <> _previousTabIndex AndAlso e.RemovedItems.Count > 0 Then
            Dim previousTab = TryCast(e.RemovedItems(0), TabItem)
            If previousTab IsNot Nothing AndAlso Not ConfirmExit(previousTab.Name) Then
                PanelTabs.SelectedIndex = _previousTabIndex
                e.Handled = True
                Return
            End If
        End If
        _previousTabIndex = PanelTabs.SelectedIndex

        If PanelTabs.SelectedItem Is AllHardwareTab Then
            RaiseEvent SearchDisplayed()
        Else
            RaiseEvent DetailsDisplayed()
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A bank double-clicked in the overview opens in the elevators tab.
    ''' </summary>
    Private Sub RadGridView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim selectedBank = TryCast(CType(sender, Telerik.Windows.Controls.RadGridView).SelectedItem, Bank)
        If selectedBank Is Nothing Then Return

        PanelTabs.SelectedItem = ElevatorsTab
        If PanelTabs.SelectedItem Is ElevatorsTab Then
            ElevatorBankListing.SelectedItem = selectedBank
        End If
    End Sub

    ''' <summary>
    ''' Choosing another bank is a change within the elevators tab, not a change of tab.
    ''' </summary>
    Private Sub ElevatorBankListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Choosing another video device is a change within the video tab, not a change of tab.
    ''' </summary>
    Private Sub VideoDeviceListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

End Class
