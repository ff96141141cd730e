Imports System.Windows
Imports System.Threading
Imports Valvivio

Public Class Application
    Inherits System.Windows.Application

    Private Sub Application_Exit(ByVal sender As Object, ByVal e As ExitEventArgs) Handles Me.[Exit]
        Dim _currentPrincipal As ValvivioPrincipal
        ' TryCast gives Nothing for any other principal type, so only a ValvivioPrincipal gets
        ' disposed.
        _currentPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If _currentPrincipal IsNot Nothing Then
            _currentPrincipal.Dispose()
        End If
    End Sub

End Class
