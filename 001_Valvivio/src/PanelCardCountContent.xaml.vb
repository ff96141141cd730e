' Code-behind for a view showing a selected panel's card count and its site's credential totals,
' reaching data context members by late binding. A lazily created five-second timer polls panel
' status and re-reads site totals; the Refresh button does this on demand and stamps the time.
' Unloading stops the timer and disposes the view model.
Imports System.Windows
Imports System.Windows.Threading

Public Class PanelCardCountContent

  Private _refreshTimer As DispatcherTimer

  Private Sub CardCountGrid_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles CardCountGrid.DataContextChanged
    ' Stamps the time whenever a new context arrives with a panel selected.
    If Me.DataContext.selectedPanel IsNot Nothing Then
      Me.LastRefreshed.Content = Now
    End If
  End Sub

  Private ReadOnly Property RefreshTimer As DispatcherTimer
    Get
      ' The first access builds, wires and starts the timer, so the Stop in Unloaded starts one
      ' first if none exists.
      If _refreshTimer Is Nothing Then
        _refreshTimer = New DispatcherTimer()
        AddHandler _refreshTimer.Tick, AddressOf RefreshDevice
        _refreshTimer.Interval = New TimeSpan(0, 0, 5)
        _refreshTimer.Start()
      End If
      Return _refreshTimer
    End Get
  End Property

  Private Sub CardCountGrid_Loaded(sender As Object, e As RoutedEventArgs) Handles CardCountGrid.Loaded
    RefreshTimer.Start()
  End Sub

  ''' <summary>
  ''' The dispatcher timer raises Tick on the UI thread, so controls can be updated directly.
  ''' </summary>
  Private Sub RefreshDevice(sender As Object, e As EventArgs)
    If Me.DataContext.selectedPanel IsNot Nothing Then
      CType(Me.DataContext.SelectedPanel, Device).RefreshStatus()
      GetSiteCredentialNumbers()
    End If
  End Sub

  Private Sub PanelCardCountContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    RefreshTimer.Stop()
    ' TryCast gives Nothing for other context types, so only this view model is disposed.
    Dim context As PanelCardCountViewModel = TryCast(Me.DataContext, PanelCardCountViewModel)
    If context IsNot Nothing Then
      context.Dispose()
    End If
  End Sub

  Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs) Handles Refresh.Click
    If Me.DataContext.selectedPanel IsNot Nothing Then
      CType(Me.DataContext.SelectedPanel, Panel).RefreshCardCount()
      Me.LastRefreshed.Content = Now
      GetSiteCredentialNumbers()
    End If
  End Sub

  Private Sub Synchronize_Click(sender As Object, e As RoutedEventArgs) Handles Synchronize.Click
    If Me.DataContext.selectedPanel IsNot Nothing Then
      CType(Me.DataContext.SelectedPanel, Panel).FullPersonUpload()
    End If
  End Sub

  Private Sub GetSiteCredentialNumbers()
    Dim siteinfo As Site = Me.DataContext.SelectedSite
    ' Labels are found by name and then set late-bound.
    Dim TotalActiveNumbers = Me.FindName("TotalActiveCred")
    Dim TotalInActiveNumbers = Me.FindName("TotalInactiveCred")

    TotalActiveNumbers.content = siteinfo.NumberOfActiveCredentials
    TotalInActiveNumbers.content = siteinfo.NumberOfInactiveCredentials

  End Sub

End Class
