' Hosts a dockable status window in which the user picks status widgets from a list and docks them
' into a Telerik RadDocking area. The constructor first builds the selectable list from the
' current principal's roles. It then restores the saved window bounds, the hidden widget types and
' the docking layout from XML in the principal's preferences. SerializeLayout writes that same XML
' back, so both sides depend on the StatusWindow shape. WidgetDescriptor records what to show and
' creates the Widget panes by reflection. Disposing the dock disposes every docked pane, which in
' turn disposes its content.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports Valvivio.DAL
Imports Valvivio.Interop
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Valvivio.LayoutSerializer
Imports Telerik.Windows.Controls.Docking
' Threading.Thread below is System.Threading's; the System.Windows import would otherwise give System.Windows.Threading.
Imports Threading = System.Threading

Public Class StatusDock
    Implements IDisposable

    ''' <summary>
    ''' The one collection bound to SelectableWidgets; PopulateWidgetList refills it in place.
    ''' </summary>
    Private _list As New WidgetDescriptorCollection

    ''' <summary>
    ''' The parent window is stored before any layout is restored, because restoring writes its
    ''' bounds. It is also hooked for StateChanged to correct maximizing across monitors.
    ''' </summary>
    Public Sub New(ByVal parent As Window)
        InitializeComponent()
        Me.ParentWindow = parent
        AddHandler parent.StateChanged, AddressOf ParentWindow_StateChanged

        ' The widget list must be filled before the blacklist loop below, which walks
        ' SelectableWidgets.Items to collapse saved hidden entries.
        PopulateWidgetList()

        Dim myPrincipal As ValvivioPrincipal = Threading.Thread.CurrentPrincipal
        ' Without a saved layout the window keeps its default bounds and docking, and every
        ' permitted widget stays visible.
        If (myPrincipal.Preferences IsNot Nothing) AndAlso (myPrincipal.Preferences.SerializedStatusLayout IsNot Nothing) Then
            ' Any failure while deserializing, parsing bounds or rebuilding the docking lands in
            ' the Catch and shows an informational message. Steps already applied, such as the
            ' bounds, are kept.
            Try
                Dim status As LayoutSerializer.StatusWindow
                Dim x As New XmlSerializer(GetType(StatusWindow))
                Using temp_ms As New MemoryStream(myPrincipal.Preferences.SerializedStatusLayout)
                    status = TryCast(x.Deserialize(temp_ms), LayoutSerializer.StatusWindow)
                End Using

                ' RestoreBounds is stored as a Rect string and parsed back here; Rect.Parse throws
                ' on a malformed string.
                Dim dimensions As Windows.Rect = Windows.Rect.Parse(status.RestoreBounds)
                Me.ParentWindow.Left = dimensions.Left
                Me.ParentWindow.Top = dimensions.Top
                Me.ParentWindow.Width = dimensions.Width
                Me.ParentWindow.Height = dimensions.Height

                If status.WidgetBlacklist IsNot Nothing Then
                    Me.BlacklistedWidgets.AddRange(status.WidgetBlacklist)

                    For i As Integer = 0 To Me.SelectableWidgets.Items.Count - 1
                        Dim wd As WidgetDescriptor = Me.SelectableWidgets.Items(i)

                        ' Entries are matched by the full type name from Type.ToString, the same
                        ' form BlacklistWidget_Click stores.
                        If Me.BlacklistedWidgets.Contains(wd.WidgetType.ToString()) Then
                            wd.Visibility = Visibility.Collapsed
                        End If
                    Next
                End If
                status.Docking.PopulateRadDocking(Me.WidgetArea)
            Catch ex As Exception
                MessageBox.Show(CType(GetResource("InvalidStatusLayoutMessage", Nothing), String), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End Try
        End If

        ' The window is closed first and the error is reported afterwards. A dock without a
        ' database connection is never left open.
        If Not DatabaseState.CanConnect Then
            parent.Close()

            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Each role adds a fixed group of widgets in a fixed order, so list order follows this code,
    ''' not the saved layout. A user with no matching roles gets an empty list, and a principal that
    ''' is not a ValvivioPrincipal leaves the list untouched.
    ''' </summary>
    Private Sub PopulateWidgetList()
        Dim usr = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If usr Is Nothing Then Exit Sub

        ' Clearing first stops a repeat call from adding each widget twice.
        If _list.Count > 0 Then _list.Clear()

        If usr.IsInRole("View-DoorStatus") Then
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("DoorStatus", Nothing)), .WidgetType = GetType(DoorStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusDoor.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("ReaderStatus", Nothing)), .WidgetType = GetType(ReaderStatusWidget), .IconPath = "/Aurora;component/Resources/Images/ReaderImage.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("EPlexDoorStatus", Nothing)), .WidgetType = GetType(EPlexDoorStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusEPlexDoor.png"})
        End If
        If usr.IsInRole("View-InputStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("InputStatus", Nothing)), .WidgetType = GetType(InputStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusInput.png"})
        If usr.IsInRole("View-OutputStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("AuxiliaryOutputStatus", Nothing)), .WidgetType = GetType(AuxiliaryOutputStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusAuxiliaryOutput.png"})

        If usr.IsInRole("View-IOCBInputStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("IOCBInputStatus", Nothing)), .WidgetType = GetType(IOCBInputStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusIOCBInput.png"})
        If usr.IsInRole("View-IOCBOutputStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("IOCBOutputStatus", Nothing)), .WidgetType = GetType(IOCBOutputStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusIOCBOutput.png"})

        If usr.IsInRole("View-OnlineTransactions") Then
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("OnlineTransactions", Nothing)), .WidgetType = GetType(OnlineTransactionWidget), .IconPath = "/Aurora;component/Resources/Images/StatusReader.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("CredentialTransactionPhotos", Nothing)), .WidgetType = GetType(CredentialTransactionPhotosWidget), .IconPath = "/Aurora;component/Resources/Images/StatusTransPhoto.png"})
        End If

        If usr.IsInRole("View-FloorStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("FloorStatus", Nothing)), .WidgetType = GetType(FloorStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusFloor.png"})

        If usr.IsInRole("View-PanelStatus") Then
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("PanelCardCount", Nothing)), .WidgetType = GetType(PanelCardCountWidget), .IconPath = "/Aurora;component/Resources/Images/StatusCardCount.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("PanelStatus", Nothing)), .WidgetType = GetType(PanelStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusPanel2.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("ResetAntiPassback", Nothing)), .WidgetType = GetType(ResetAntiPassbackWidget), .IconPath = "/Aurora;component/Resources/Images/StatusResetAntiPassback.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("ReaderDiagnostics", Nothing)), .WidgetType = GetType(ReaderDiagWidget), .IconPath = "/Aurora;component/Resources/Images/StatusReaderDiagnostics2.png"})
        End If

        If usr.IsInRole("View-ScheduleStatus") Then
            _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("TimeZoneStatus", Nothing)), .WidgetType = GetType(TimeZoneStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusSchedule.png"})
        End If

        If usr.IsInRole("View-IntrusionPartitionStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("IntrusionPartitionStatus", Nothing)), .WidgetType = GetType(PartitionStatusWidget), .IconPath = "/Aurora;component/Resources/Images/PartitionImage.png"})
        If usr.IsInRole("View-IntrusionZoneStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("IntrusionZoneStatus", Nothing)), .WidgetType = GetType(ZoneStatusWidget), .IconPath = "/Aurora;component/Resources/Images/ZoneImage.png"})
        If usr.IsInRole("View-IntrusionAreaStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("IntrusionAreaStatus", Nothing)), .WidgetType = GetType(AreaStatusWidget), .IconPath = "/Aurora;component/Resources/Images/AreaImage.png"})

        If usr.IsInRole("View-SoftwareConnectionsStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("SoftwareConnectionsWidget", Nothing)), .WidgetType = GetType(SoftwareConnectionsWidget), .IconPath = "/Aurora;component/Resources/Images/StatusSoftwareConnections.png"})
        If usr.IsInRole("View-Visits") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("VisitStatus", Nothing)), .WidgetType = GetType(VisitStatusWidget), .IconPath = "/Aurora;component/Resources/Images/VisitsImage.png"})
        If usr.IsInRole("View-People") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("PeopleLastSeenStatus", Nothing)), .WidgetType = GetType(PeopleLastSeenStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusPersonLastSeen.png"})
        If usr.IsInRole("View-GatewayStatus") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("GatewayStatus", Nothing)), .WidgetType = GetType(GatewayStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusReader.png"})

        If usr.IsInRole("View-EPlexOperation") Then _list.Add(New WidgetDescriptor() With {.Description = CStr(GetResource("EPlexOperations", Nothing)), .WidgetType = GetType(EPlexOperationWidget), .IconPath = "/Aurora;component/Resources/Images/TransactionsImage.png"})

        SelectableWidgets.ItemsSource = _list
    End Sub

    ''' <summary>
    ''' Hiding the centre indicator in the widget area means a dragged pane can dock only beside
    ''' others, not into an existing pane group.
    ''' </summary>
    Private Sub WidgetArea_PreviewShowCompass(sender As Object, e As PreviewShowCompassEventArgs)
        e.Compass.IsCenterIndicatorVisible = False
    End Sub

    ''' <summary>
    ''' With all five indicators hidden, nothing can be docked into the widget selection panel.
    ''' </summary>
    Private Sub WidgetSelection_PreviewShowCompass(sender As Object, e As PreviewShowCompassEventArgs)
        e.Compass.IsLeftIndicatorVisible = False
        e.Compass.IsTopIndicatorVisible = False
        e.Compass.IsCenterIndicatorVisible = False
        e.Compass.IsRightIndicatorVisible = False
        e.Compass.IsBottomIndicatorVisible = False
    End Sub

    ''' <summary>
    ''' Only a double-click adds a widget. Each one adds a new pane group, so the same widget type
    ''' can be docked more than once.
    ''' </summary>
    Private Sub TextBlock_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            Dim StatusPaneContainer As RadSplitContainer = Nothing

            ' The first top-level item tagged "WidgetContainer" receives new widgets. If no item
            ' carries that tag, the double-click does nothing.
            For Each splitItem In WidgetArea.Items
                If String.Equals(RadDocking.GetSerializationTag(splitItem), "WidgetContainer") Then
                    StatusPaneContainer = DirectCast(splitItem, RadSplitContainer)
                    Exit For
                End If
            Next

            If StatusPaneContainer IsNot Nothing Then
                Dim paneGroup As New RadPaneGroup
                ' The clicked element's DataContext is expected to be a WidgetDescriptor.
                ' GetWidget builds a fresh pane titled with its description.
                Dim newWidget = TryCast(e.OriginalSource.DataContext, WidgetDescriptor).GetWidget()

                paneGroup.AddItem(newWidget, DockPosition.Center)
                StatusPaneContainer.Items.Add(paneGroup)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Captures the current window through StatusWindow.CreateFromWindow and stores the XML bytes
    ''' on the principal's preferences. The constructor reads the same bytes on the next start.
    ''' </summary>
    Friend Sub SerializeLayout()
        Dim statusSerializer As New XmlSerializer(GetType(StatusWindow))
        Dim serializationDoc = StatusWindow.CreateFromWindow(Me)
        Dim myPrincipal As ValvivioPrincipal = Threading.Thread.CurrentPrincipal

        Using ms As New MemoryStream()
            statusSerializer.Serialize(ms, serializationDoc)
            ' The bytes must be assigned before SaveStatusLayout runs, so the save picks up this
            ' layout.
            myPrincipal.Preferences.SerializedStatusLayout = ms.ToArray()
        End Using

        myPrincipal.Preferences.SaveStatusLayout()
    End Sub

#Region "Win32 Hax to fix maximizing on multiple monitor screens"
    Property ParentWindow As Window
    Private Sub ParentWindow_StateChanged(sender As Object, e As EventArgs)
        ' Only the Maximized state is handled. Setting WindowState to Normal at the end raises
        ' StateChanged again, and that second call falls through.
        If DirectCast(sender, Window).WindowState = WindowState.Maximized Then
            Dim interopHelper As New WindowInteropHelper(Me.ParentWindow)
            Dim windowHandle = interopHelper.Handle
            Dim monitor = IntPtr.Zero

            ' When GetSystemMetrics reports zero monitors, MonitorFromWindow is skipped and a
            ' fixed handle is passed to GetMonitorInfo. Otherwise the monitor nearest the window
            ' is used.
            If Win32.GetSystemMetrics(Interop.SM_CMONITORS) = 0 Then
                monitor = New IntPtr(-1163005939)
            Else
                monitor = Win32.MonitorFromWindow(New HandleRef(Nothing, windowHandle), MONITOR_FLAGS.MONITOR_DEFAULTTONEAREST)
            End If

            Dim monInfo As New MONITORINFO()
            ' GetMonitorInfo requires cbSize to hold the structure's size before the call.
            monInfo.cbSize = Marshal.SizeOf(monInfo)
            Dim success As Boolean = Win32.GetMonitorInfo(New HandleRef(Nothing, monitor), monInfo)

            If 0 <> Convert.ToInt32(success) Then
                Dim source = HwndSource.FromHwnd(windowHandle)
                ' rcWork is in device pixels; TransformFromDevice converts it to the
                ' device-independent units used by Left, Top, Width and Height.
                Dim transform = source.CompositionTarget.TransformFromDevice
                Dim workingAreatopLeft = New Point(monInfo.rcWork.left, monInfo.rcWork.top)
                Dim workingAreaTopLeftTransformed = transform.Transform(workingAreatopLeft)
                ' This point holds the work area's width and height, not its corner. For example,
                ' at 150% scaling a work area from (1920,0) to (3840,1040) gives Left 1280, Top 0,
                ' Width 1280 and Height about 693.3.
                Dim workingAreaBottomRight = New Point(Math.Abs(monInfo.rcWork.right - monInfo.rcWork.left), Math.Abs(monInfo.rcWork.bottom - monInfo.rcWork.top))
                Dim workingAreaBottomRightTransformed = transform.Transform(workingAreaBottomRight)

                Me.ParentWindow.Left = workingAreaTopLeftTransformed.X
                Me.ParentWindow.Top = workingAreaTopLeftTransformed.Y
                Me.ParentWindow.Width = workingAreaBottomRightTransformed.X
                Me.ParentWindow.Height = workingAreaBottomRightTransformed.Y
                ' The window is returned to Normal state but sized to the monitor's work area. It
                ' fills the screen without covering the taskbar.
                Me.ParentWindow.WindowState = WindowState.Normal
            End If

        End If

    End Sub

#End Region

#Region "Widget Blacklisting for when monitors dont exist for some widgets"
    ''' <summary>
    ''' Holds full type names of widgets the user has hidden from the list. It is filled from the
    ''' saved layout and by the context menu.
    ''' </summary>
    Friend Property BlacklistedWidgets As New List(Of String)
    Private Sub BlacklistWidget_Click(sender As Object, e As RoutedEventArgs)
        ' The menu item's DataContext is the descriptor of the list entry it was opened on.
        Dim descriptor = DirectCast(DirectCast(e.Source, MenuItem).DataContext, WidgetDescriptor)
        ' Collapsing the descriptor raises PropertyChanged, so anything bound to its Visibility
        ' updates at once.
        descriptor.Visibility = Visibility.Collapsed
        Me.BlacklistedWidgets.Add(descriptor.WidgetType.ToString())
    End Sub

    ''' <summary>
    ''' Restores every collapsed entry and empties the blacklist, so the next saved layout hides
    ''' nothing.
    ''' </summary>
    Private Sub ShowAllWidgets_Click(sender As Object, e As RoutedEventArgs)
        For Each descriptor As WidgetDescriptor In Me.SelectableWidgets.Items
            If descriptor.Visibility = Visibility.Collapsed Then
                descriptor.Visibility = Visibility.Visible
            End If
        Next
        Me.BlacklistedWidgets.Clear()
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' ToList takes a snapshot first, because RemoveFromParent changes the panes
                ' collection while the loop runs. Every pane is cast to Widget.
                For Each wgt As Widget In Me.WidgetArea.Panes.ToList()
                    wgt.RemoveFromParent()
                    wgt.Dispose()
                Next
            End If
        End If
        ' The flag is set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' A named subclass of ObservableCollection(Of WidgetDescriptor), so additions and clears reach the
''' bound list.
''' </summary>
Public Class WidgetDescriptorCollection : Inherits ObservableCollection(Of WidgetDescriptor)
End Class

''' <summary>
''' Describes one selectable widget: its label, icon and pane type. Visibility change notification
''' lets the list hide blacklisted entries.
''' </summary>
Public Class WidgetDescriptor : Implements INotifyPropertyChanged

    Public Property Description As String = "Status Widget"

    Public Property IconPath As String

    ''' <summary>
    ''' Defaults to the base Widget type, so a descriptor with no type set still yields a plain
    ''' pane.
    ''' </summary>
    Public Property WidgetType As Type = GetType(Widget)

    Private _visibility As Visibility = Windows.Visibility.Visible
    Public Property Visibility As Visibility
        Get
            Return _visibility
        End Get
        Set(value As Visibility)
            _visibility = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Visibility"))
        End Set
    End Property

    Public Function GetWidget() As Widget
        ' Activator calls the constructor that takes one argument, passing Description. Each
        ' widget type therefore needs a constructor like Widget's title overload.
        Return Activator.CreateInstance(Me.WidgetType, Me.Description)
    End Function

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

End Class

''' <summary>
''' A RadPane that cannot be pinned and has no context menu. Hiding it removes and disposes it
''' instead of keeping it hidden.
''' </summary>
Public Class Widget : Inherits RadPane : Implements IDisposable
    Public Sub New()
        SetValue(RadPane.CanUserPinProperty, False)
        SetValue(ContextMenuTemplateProperty, Nothing)
    End Sub
    Public Sub New(title As Object)
        ' The parameterless constructor runs first, so titled widgets get the same pin and menu
        ' settings.
        Me.New()
        Me.Title = title
    End Sub

    Protected Sub SetTitle(usercontrol As Type)
        ' The given type is created by its parameterless constructor and must be a UserControl, or
        ' the cast throws.
        Title = DirectCast(Activator.CreateInstance(usercontrol), UserControl)
    End Sub

    Protected Sub SetContent(usercontrol As Type)
        Content = DirectCast(Activator.CreateInstance(usercontrol), UserControl)
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' Any change to IsHidden, such as closing the pane, removes it from its parent and
        ' disposes it. A closed widget is gone, and reopening it means creating a new one from the
        ' list.
        If e.Property Is IsHiddenProperty Then
            RemoveFromParent()
            Dispose()
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only content that implements IDisposable is disposed. Other content is just left
                ' with the pane.
                Dim disposableContent As IDisposable = TryCast(Me.Content, IDisposable)
                If disposableContent IsNot Nothing Then
                    disposableContent.Dispose()
                End If

            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
