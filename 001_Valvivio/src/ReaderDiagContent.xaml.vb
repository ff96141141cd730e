' Shows reader diagnostics for the panel selected in the view model and keeps them current while
' the grid is on screen. Two lazily created five-second dispatcher timers run side by side: one
' asks the panel to start collecting diagnostics, and the other rebinds the grid to the panel's
' ReaderDiagnostics. Loading the grid starts both timers. Unloading stops them and deletes the
' panel's diagnostics, and Clear does the same deletion mid-session before restarting them.
' DataContext is read late-bound, so selectedPanel and SelectedPanel name the same member, since
' VB is case-insensitive.
Imports System
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Timers
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Partial Public Class ReaderDiagContent
    Inherits UserControl

    Private ReaderDiagList As List(Of DataRow)
    Private i As Integer
    Private _refreshTimer As System.Windows.Threading.DispatcherTimer
    Private _sendPackageTimer As System.Windows.Threading.DispatcherTimer

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The first read creates the timer, hooks Tick and starts it, so any read leaves it running,
    ''' even one followed by Stop, until that Stop runs; later reads return the same instance.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As System.Windows.Threading.DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Windows.Threading.DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf Me.RefreshDevice
                _refreshTimer.Interval = New TimeSpan(0, 0, 5)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get

    End Property

    Private ReadOnly Property SendPackageTimer As System.Windows.Threading.DispatcherTimer
        Get
            If _sendPackageTimer Is Nothing Then
                _sendPackageTimer = New System.Windows.Threading.DispatcherTimer
                AddHandler _sendPackageTimer.Tick, AddressOf Me.SendPackage
                _sendPackageTimer.Interval = New TimeSpan(0, 0, 5)
                _sendPackageTimer.Start()
            End If
            Return _sendPackageTimer
        End Get
    End Property

    ''' <summary>
    ''' Reassigns ItemsSource every five seconds so the grid shows whatever ReaderDiagnostics
    ''' returns at that moment.
    ''' </summary>
    Private Sub RefreshDevice(sender As Object, e As EventArgs)
        If DataContext.selectedPanel IsNot Nothing Then
            ReaderDiagGridView.ItemsSource = DataContext.SelectedPanel.ReaderDiagnostics
        End If
    End Sub

    Private Sub SendPackage(sender As Object, e As EventArgs)
        If DataContext.selectedPanel IsNot Nothing Then
            DataContext.SelectedPanel.StartReaderDiagonostics()
        End If
    End Sub

    Private Sub ReaderDiagGridView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles ReaderDiagGridView.DataContextChanged
        If DataContext.selectedPanel IsNot Nothing Then
            ReaderDiagGridView.ItemsSource = CType(DataContext.SelectedPanel, Panel).ReaderDiagnostics
        End If
    End Sub


    Private Sub ReaderDiagGridView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles ReaderDiagGridView.Loaded
        RefreshTimer.Start()
        SendPackageTimer.Start()
    End Sub

    Private Sub ReaderDiagGridView_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles ReaderDiagGridView.Unloaded
        RefreshTimer.Stop()
        SendPackageTimer.Stop()
        If DataContext.selectedPanel IsNot Nothing Then
            Try
                DataContext.selectedPanel.DeleteReaderDiagnostics()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stopping and restarting resets both countdowns, so the next tick comes a full five seconds
    ''' after the clear; a failed delete is swallowed and the timers still restart.
    ''' </summary>
    Private Sub Clear_Click(sender As Object, e As RoutedEventArgs) Handles Clear.Click
        If DataContext.selectedPanel IsNot Nothing Then
            RefreshTimer.Stop()
            SendPackageTimer.Stop()
            Try
                DataContext.selectedPanel.DeleteReaderDiagnostics()
                ReaderDiagGridView.ItemsSource = DataContext.SelectedPanel.ReaderDiagnostics
            Catch ex As Exception
            End Try
            RefreshTimer.Start()
            SendPackageTimer.Start()
        End If
    End Sub

    Private Sub ReaderDiagContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

        Dim myVM As ReaderDiagViewModel = TryCast(Me.DataContext, ReaderDiagViewModel)
        If myVM IsNot Nothing Then
            myVM.Dispose()
        End If

    End Sub

End Class
