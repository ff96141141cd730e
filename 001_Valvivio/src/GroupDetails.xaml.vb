Imports System.Data
Imports Telerik.Windows.Controls

''' <summary>
''' Interaction logic for GroupDetails.xaml
''' </summary>
Partial Public Class GroupDetails
    Inherits UserControl

    ''' <summary>
    ''' The default is False. WPF calls the change callback only when the value actually changes, so
    ''' callers must toggle the value rather than set True again.
    ''' </summary>
    Public Shared ReadOnly GroupAccessLevelsLoadedProperty As DependencyProperty = DependencyProperty.Register("GroupAccessLevelsLoaded", GetType(Boolean), GetType(GroupDetails), New UIPropertyMetadata(False, AddressOf GroupAccessLevelsLoadedPropertyChanged))

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Property GroupAccessLevelsLoaded() As Boolean
        Get
            Return CBool(GetValue(GroupDetails.GroupAccessLevelsLoadedProperty))
        End Get
        Set(value As Boolean)
            Me.SetValue(GroupDetails.GroupAccessLevelsLoadedProperty, value)
        End Set
    End Property

    Private Shared Sub GroupAccessLevelsLoadedPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim gd As GroupDetails = CType(sender, GroupDetails)
        If gd Is Nothing Then
            Exit Sub
        End If

        ' Assumes the parent is a FrameworkElement whose DataContext is a GroupViewModel.
        ' Otherwise the casts throw.
        Dim g As Group = CType(CType(gd.Parent, FrameworkElement).DataContext, GroupViewModel).Group
        If g Is Nothing Then
            Exit Sub
        End If

        ' The DataSet must contain tables named DoorGAL, ElevatorGAL and EplexGAL, because each
        ' one is looked up by name below.
        Dim GAL As DataSet = g.GetGroupAccessLevels()

        gd.DoorGroupAccess.ItemsSource = GAL.Tables("DoorGAL").DefaultView
        gd.ElevatorGroupAccess.ItemsSource = GAL.Tables("ElevatorGAL").DefaultView
        gd.EPlexGroupAccess.ItemsSource = GAL.Tables("EplexGAL").DefaultView

        ' The grids stay bound even to empty views. For example, zero elevator rows collapses the
        ' elevator tab, while a door table with rows keeps its tab visible.
        If GAL.Tables("DoorGAL").Rows.Count > 0 Then
            gd.DoorGroupAccessTab.Visibility = System.Windows.Visibility.Visible
        Else
            gd.DoorGroupAccessTab.Visibility = System.Windows.Visibility.Collapsed
        End If

        If GAL.Tables("ElevatorGAL").Rows.Count > 0 Then
            gd.ElevatorGroupAccessTab.Visibility = System.Windows.Visibility.Visible
        Else
            gd.ElevatorGroupAccessTab.Visibility = System.Windows.Visibility.Collapsed
        End If

        If GAL.Tables("EplexGAL").Rows.Count > 0 Then
            gd.EPlexGroupAccessTab.Visibility = System.Windows.Visibility.Visible
        Else
            gd.EPlexGroupAccessTab.Visibility = System.Windows.Visibility.Collapsed
        End If

    End Sub
End Class
