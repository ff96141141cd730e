' Keeps a video action setup panel in step with its bindings and time zone choice: each load
' re-reads the root grid's IsEnabled binding, and choosing the all-day zone forces the
' during-time-zone box checked and locked.
Imports System.Windows
Imports System.Windows.Controls

Public Class VideoActionSetup
    Inherits UserControl

#Region "Constructors"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region "Load Events"

    Private Sub VideoActionSetup_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        'Bindings related to permissions
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' Re-reads IsEnabled from its source on every load, so the grid shows the current value
        ' rather than one read earlier.
        RootGrid.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

#End Region

#Region "Control Events"
    Private Sub TimeZoneComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If TimeZoneComboBox.SelectedItem IsNot Nothing Then
            ' TimeZone is looked up late-bound at run time; if it is not a TimeZone, zone is
            ' Nothing and the checkbox is left unchanged.
            Dim zone = TryCast(TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)
            If zone IsNot Nothing Then
                If Equals(zone.ID, TimeZone.AllDay.ID) Then
                    If Not DuringTimeZoneCheckBox.IsChecked.GetValueOrDefault() Then
                        DuringTimeZoneCheckBox.IsChecked = True
                    End If
                    DuringTimeZoneCheckBox.IsEnabled = False
                Else
                    ' Leaving the all-day zone only unlocks the box; it stays checked until the
                    ' user clears it.
                    DuringTimeZoneCheckBox.IsEnabled = True
                End If
            End If
        End If
    End Sub

#End Region

End Class
