' On load, refreshes LoggingFilterDetails' IsEnabled binding so the control's enabled state
' matches its bound source.
Imports System.Windows

Partial Public Class LoggingFilterSetup

#Region "Base Page"

    Private Sub LoggingFilterSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub


    Private Sub UpdatePermissionBindings()
        ' UpdateTarget copies the current source value into IsEnabled.
        LoggingFilterDetails.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

#End Region

End Class
