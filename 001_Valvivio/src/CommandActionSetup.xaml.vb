' Keeps this control's enabled state and the during-time-zone check box in step with the chosen
' time zone. On load it re-reads the IsEnabled binding on the root element. Each time-zone
' selection either checks and locks the check box for the all-day zone, or unlocks it for any
' other zone.
Imports System.Windows.Controls

Public Class CommandActionSetup

    Private Sub CommandActionSetup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        CommandActionSetupRoot.GetBindingExpression(UserControl.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub TimeZoneComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If TimeZoneComboBox.SelectedItem IsNot Nothing Then
            Dim tz As TimeZone = TryCast(TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)
            If tz IsNot Nothing Then
                If tz.ID = TimeZone.AllDay.ID Then
                    If Not DuringTimeZoneCheckBox.IsChecked.GetValueOrDefault() Then
                        DuringTimeZoneCheckBox.IsChecked = True
                    End If
                    ' Checking before disabling means the box stays checked and cannot be cleared
                    ' while the all-day zone is selected.
                    DuringTimeZoneCheckBox.IsEnabled = False
                Else
                    DuringTimeZoneCheckBox.IsEnabled = True
                End If
            End If
        End If
    End Sub

End Class
