' Limits the ACU output list to outputs numbered 1 to 8 and refreshes the grid's enabled state
' when the control loads.
Imports System.Windows
Imports System.Windows.Data

Public Class ACUInformationSetup

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ACUInformationSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' Re-reads the IsEnabled binding source so that permission changes since construction
        ' apply on load.
        ACUGrid.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub CollectionViewSource_Filter(sender As Object, e As FilterEventArgs)
        ' This method is used to show only the first 8 outputs for each ACU
        If DirectCast(e.Item, AuxiliaryOutput).Number < 9 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If

    End Sub
End Class
