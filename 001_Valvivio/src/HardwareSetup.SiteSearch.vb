Partial Public Class HardwareSetup

    ''' <summary>
    ''' Opens in the ACUs tab the panel picked in the site search's panel list, as a bank
    ''' double-clicked in the overview opens in the elevators tab: the tab lists the ACUs' view
    ''' models, so the one of the panel is selected.
    ''' </summary>
    Friend Sub ShowHardware(ByVal hardware As Object)
        PanelTabs.SelectedItem = ACUsTab
        If PanelTabs.SelectedItem Is ACUsTab Then
            PanelListing.SelectedItem = CType(DataContext, SiteViewModel).ACUViewModels.Cast(Of ACUViewModel).FirstOrDefault(Function(vm) vm.ACU Is hardware)
        End If
    End Sub

End Class
