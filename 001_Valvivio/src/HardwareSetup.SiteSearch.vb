Partial Public Class HardwareSetup

    ''' <summary>
    ''' Opens in the ACUs tab the panel picked in the site search's panel list, as a bank
    ''' double-clicked in the overview opens in the elevators tab.
    ''' </summary>
    Friend Sub ShowHardware(ByVal hardware As Object)
        PanelTabs.SelectedItem = ACUsTab
        If PanelTabs.SelectedItem Is ACUsTab Then
            PanelListing.SelectedItem = hardware
        End If
    End Sub

End Class
