' This window hosts dialogs whose DataContext is a DialogViewModel. It tracks DataContext changes
' so that only the current model's CloseWindow event closes it. On initialization it centres
' itself and sets a black background. On closing, if its content is a StatusDock, it saves the
' dock's layout and then disposes the dock.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls


Public Class ValvivioDialogWindow

    Private Sub ValvivioDialogWindow_Initialized(sender As Object, e As EventArgs) Handles MyClass.Initialized
        
        '=== Set the startup location (in places not overriden, which is alot of them, so set this global
        WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        Background = Media.Brushes.Black
    End Sub

    Private Sub ValvivioDialogWindow_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MyClass.DataContextChanged

        Dim oldVm = TryCast(e.OldValue, DialogViewModel)
        ' Detaching the old model stops a replaced model from closing this window, and drops the
        ' window from that model's event list.
        If oldVm IsNot Nothing Then RemoveHandler oldVm.CloseWindow, AddressOf CloseWindow
        Dim vm = TryCast(DataContext, DialogViewModel)
        ' A DataContext that is not a DialogViewModel gets no handler, so it cannot close the
        ' window.
        If vm IsNot Nothing Then AddHandler (DirectCast(Me.DataContext, DialogViewModel)).CloseWindow, AddressOf CloseWindow
    End Sub

    Protected Overridable Sub CloseWindow()
        Me.Close()

    End Sub

    Private Sub ValvivioDialogWindow_Closing(sender As Object, e As CancelEventArgs) Handles MyClass.Closing
        Dim statusDock = TryCast(Content, StatusDock)

        If statusDock IsNot Nothing Then
            ' The layout is serialized before Dispose, while the dock is still usable.
            statusDock.SerializeLayout()
            statusDock.Dispose()
        End If
    End Sub
End Class
