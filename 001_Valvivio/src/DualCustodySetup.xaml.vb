' Code-behind for a dual custody settings view whose DataContext is expected to be a DualCustody
' object. The host sets two dependency properties, TimeZones and Groups, which carry the site's
' lists. The checkbox handlers turn the enabled state into the custody's time zone value: checked
' gives AllDay and unchecked gives NotApplicable. Loaded refreshes a permission binding, a button
' clears the GroupRange it is bound to, and a collection view filter keeps only groups numbered up
' to 255.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class DualCustodySetup
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Public dependencyProperty definitions"
    ''' <summary>
    ''' Time zones from the parent site.
    ''' </summary>
    Public Shared ReadOnly TimeZonesProperty As DependencyProperty = DependencyProperty.Register("TimeZones", GetType(TimeZoneSettingsBySiteList), GetType(DualCustodySetup))
    Public Property TimeZones() As TimeZoneSettingsBySiteList
        Get
            ' GetValue returns Object, and the registration gives no default, so this is Nothing
            ' until a value is set.
            Return Me.GetValue(TimeZonesProperty)
        End Get
        Set(ByVal value As TimeZoneSettingsBySiteList)
            Me.SetValue(TimeZonesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Groups from the parent site.
    ''' </summary>
    Public Shared ReadOnly GroupsProperty As DependencyProperty = DependencyProperty.Register("Groups", GetType(GroupList), GetType(DualCustodySetup))
    Public Property Groups() As GroupList
        Get
            Return Me.GetValue(GroupsProperty)
        End Get
        Set(ByVal value As GroupList)
            Me.SetValue(GroupsProperty, value)
        End Set
    End Property
#End Region

    Private Sub DualCustodySetup_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Announces a TimeZones change whenever the DataContext changes, so listeners using
        ' INotifyPropertyChanged read it again; Groups gets no such notification.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TimeZones"))
    End Sub

    Private Sub DualCustodySetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' The IsEnabled binding looks up the HardwareSetup ancestor, which exists
    ''' only once the control is in the tree, so it is refreshed on Loaded.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        DualCustodyGroupBox.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub ClearGroupRangeButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' DirectCast of a Nothing DataContext yields Nothing, which the check below skips; a
        ' DataContext of any other type throws InvalidCastException.
        Dim range = DirectCast(DirectCast(sender, Button).DataContext, GroupRange)
        If range IsNot Nothing Then
            range.Clear()
        End If
    End Sub

    Private Sub DualCustodyEnabled_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DualCustodyEnabled.Checked
        Dim custody = TryCast(DataContext, DualCustody)
        If custody IsNot Nothing Then
            ' Writes only when the value differs, so a custody already at AllDay is left untouched
            ' when the box is checked.
            If Not custody.DualCustodyTimeZone = TimeZone.AllDay Then
                custody.DualCustodyTimeZone = TimeZone.AllDay
            End If
        End If
    End Sub

    Private Sub DualCustodyEnabled_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DualCustodyEnabled.Unchecked
        Dim custody = TryCast(DataContext, DualCustody)
        If custody IsNot Nothing Then
            If Not custody.DualCustodyTimeZone = TimeZone.NotApplicable Then
                custody.DualCustodyTimeZone = TimeZone.NotApplicable
            End If
        End If
    End Sub

    Private Sub Group255MaxCollectionViewSource_Filter(ByVal sender As System.Object, ByVal e As System.Windows.Data.FilterEventArgs)
        Dim currentGroup = DirectCast(e.Item, Group)
        ' The bound is inclusive: group 255 is shown and group 256 is hidden.
        If currentGroup.Number <= 255 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub
End Class
