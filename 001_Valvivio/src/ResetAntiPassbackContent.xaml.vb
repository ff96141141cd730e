' Lists anti-passback alarms for the site chosen in the view model. The user can reset all of the
' site's credentials after a confirmation, or reset just the alarms selected in the grid. The grid
' is filled from a TransactionList that is rebuilt when the data context changes or when the view
' model raises PropertyChanged for SelectedSite, and the view model is disposed when the control
' unloads.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Valvivio.ResourceTools

Partial Public Class ResetAntiPassbackContent
    Inherits UserControl

    Private _AntiPassbackAlarms As TransactionList

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub AntiPassbackAlarmGridView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles AntiPassbackAlarmGridView.DataContextChanged
        ' The site is mostly chosen after the view model is set, so the list is built again each
        ' time the view model's site changes.
        If TypeOf e.OldValue Is ResetAntiPassbackViewModel Then RemoveHandler DirectCast(e.OldValue, ResetAntiPassbackViewModel).PropertyChanged, AddressOf ViewModel_PropertyChanged
        ' Moving the handler from the old view model to the new one means only site changes on the
        ' current view model refill the grid.
        If TypeOf e.NewValue Is ResetAntiPassbackViewModel Then AddHandler DirectCast(e.NewValue, ResetAntiPassbackViewModel).PropertyChanged, AddressOf ViewModel_PropertyChanged
        FillAlarms()
    End Sub

    Private Sub ViewModel_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "SelectedSite" Then FillAlarms()
    End Sub

    Private Sub FillAlarms()
        ' A null or non-Site value leaves the previous list and the grid contents in place.
        Dim mySite = TryCast(DataContext.SelectedSite, Site)

        If mySite IsNot Nothing Then
            ' A new list is built for every site rather than reused; the one it replaces stops
            ' refreshing.
            If _AntiPassbackAlarms IsNot Nothing Then _AntiPassbackAlarms.Dispose()
            _AntiPassbackAlarms = New TransactionList(mySite, True)
            AntiPassbackAlarmGridView.ItemsSource = _AntiPassbackAlarms
        End If
    End Sub

    Private Sub ResetAll_Click(sender As Object, e As RoutedEventArgs) Handles ResetAll.Click
        Dim msgTitle As String = LocalizationExtension.GetResource("ResetAntiPassback", Nothing)
        ' The format repeats the newline argument, giving a blank line between the warning and the
        ' question.
        Dim msgText As String = String.Format("{0}{1}{1}{2}", LocalizationExtension.GetResource("YouAreAboutToResetAllCredentials", Nothing), Environment.NewLine, LocalizationExtension.GetResource("WouldYouLikeToContinue", Nothing))

        If MessageBox.Show(msgText, msgTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
            Dim mySite As Site = DataContext.SelectedSite
            If mySite IsNot Nothing Then
                mySite.ResetAntipassback()
            End If
        End If
    End Sub

    Private Sub ResetSelected_Click(sender As Object, e As RoutedEventArgs) Handles ResetSelected.Click
        Dim mySite As Site = DataContext.SelectedSite
        If mySite IsNot Nothing Then
            Dim resetList As New List(Of Transaction)
            ' Each selected item is cast to Transaction; with nothing selected, ResetAntipassback
            ' still runs with an empty list.
            For Each trans As Transaction In AntiPassbackAlarmGridView.SelectedItems
                resetList.Add(trans)
            Next
            mySite.ResetAntipassback(resetList)

        End If

    End Sub

    Private Sub ResetAntiPassbackContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Dim myVM As ResetAntiPassbackViewModel = TryCast(Me.DataContext, ResetAntiPassbackViewModel)
        If myVM IsNot Nothing Then
            myVM.Dispose()
        End If

    End Sub


End Class
