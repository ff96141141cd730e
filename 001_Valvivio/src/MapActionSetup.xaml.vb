' Code-behind for the map action setup view: on load it re-reads the root's IsEnabled binding, and
' it keeps the during-time-zone checkbox in step with the chosen time zone.
Imports System.Windows

Public Class MapActionSetup
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MapActionSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub


    Private Sub UpdatePermissionBindings()
        MapActionSetupRoot.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

    End Sub

    Private Sub TimeZoneComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If Me.TimeZoneComboBox.SelectedItem IsNot Nothing Then
            ' SelectedItem is typed Object, so .TimeZone is resolved late-bound at run time;
            ' TryCast yields Nothing for any other type.
            Dim selectedTimeZone As TimeZone = TryCast(Me.TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)

            If selectedTimeZone IsNot Nothing Then
                'If the user selects the AllDay time zone option, disable the During TimeZone checkbox and set it to true
                If Object.Equals(selectedTimeZone.ID, TimeZone.AllDay.ID) Then
                    If Not Me.DuringTimeZoneCheckBox.IsChecked.GetValueOrDefault() Then Me.DuringTimeZoneCheckBox.IsChecked = True
                    Me.DuringTimeZoneCheckBox.IsEnabled = False
                Else
                    Me.DuringTimeZoneCheckBox.IsEnabled = True
                End If
            End If
        End If


    End Sub

End Class
