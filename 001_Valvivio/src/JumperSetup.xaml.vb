' This is code-behind for a setup view. When the view finishes loading, it calls its own
' UpdatePermissionBindings routine.
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls
Imports System.Windows

Public Class JumperSetup


    Private Sub JumperSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        
    End Sub

End Class
