' View models behind the status views: partition and area status of intrusion panels, the visit
' list, wireless EPlex door status, transactions that name a person, and the EPlex operation log
' per gateway. The partition, area and EPlex door models share one pattern. Setting the site
' clears the dependent selection and raises change notices so bound selectors reload. Visit, door
' and operation lists are shown through collection views that are sorted and filtered by handlers
' here, and refreshed when a filter input changes. Events that may arrive off the UI thread are
' passed to the application dispatcher before a view is touched, and the operation model owns its
' operation list, replacing and disposing it on each gateway change and on Dispose.
Imports System.Collections.ObjectModel
Imports System.Threading.Thread
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

#Region "Partitions"

Friend Class PartitionStatusViewModel
    Inherits StatusViewModel

#Region "Fields"

    Private _selectedSite As Site
    Private _selectedPanel As Panel

    ''' <summary>
    ''' Declared without an As clause, so the property is typed Object.
    ''' </summary>
    Public Property Title

    Public Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' reset the selected panel when the site changes
            _selectedPanel = Nothing
            ' The notices go out after both fields are updated, so bindings read a matching site
            ' and panel. SelectedPanel is notified because it was cleared directly, bypassing its
            ' setter, so no panel refresh runs here.
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("Panels")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property

    ''' <summary>
    ''' The selected site's intrusion panels, the only ones the panel selector offers.
    ''' </summary>
    Public ReadOnly Property Panels As List(Of Panel)
        Get
            ' Returns Nothing, not an empty list, when there is no site or the site has no panel
            ' list, so a bound selector must accept Nothing.
            If _selectedSite Is Nothing OrElse _selectedSite.Panels Is Nothing Then Return Nothing
            ' A new list is built on every read. Panels that are not ICU are left out.
            Return _selectedSite.Panels.Where(Function(p) TypeOf p Is ICU).ToList
        End Get
    End Property

    Public Property SelectedPanel As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            ' Assigning Nothing keeps the previous panel but still raises the notice, so a
            ' selector that clears itself does not clear the selection.
            If value IsNot Nothing Then
                _selectedPanel = value
                ' The selector offers ICUs only (Panels), so the cast holds. The children refresh
                ' on every assignment, including re-selecting the same panel.
                DirectCast(value, ICU).RefreshChildren(True)
            End If
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property

    Private _textMode As Boolean

    Public Property TextMode As Boolean
        Get
            Return _textMode
        End Get
        Set(value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property

#End Region

    Public Sub New()

    End Sub

End Class

#End Region

#Region "Areas"

''' <summary>
''' Same site and panel cascade as the partition model; only SelectedPanel differs, because it also
''' asks the panel for area status.
''' </summary>
Friend Class AreaStatusViewModel
    Inherits StatusViewModel

#Region "Fields"

    Private _selectedSite As Site
    Private _selectedPanel As Panel

    Public Property Title

    Public Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' reset the selected panel when the site changes
            _selectedPanel = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("Panels")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property

    ''' <summary>
    ''' The selected site's intrusion panels, the only ones the panel selector offers.
    ''' </summary>
    Public ReadOnly Property Panels As List(Of Panel)
        Get
            If _selectedSite Is Nothing OrElse _selectedSite.Panels Is Nothing Then Return Nothing
            Return _selectedSite.Panels.Where(Function(p) TypeOf p Is ICU).ToList
        End Get
    End Property

    Public Property SelectedPanel As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            If value IsNot Nothing Then
                _selectedPanel = value
                ' Children are refreshed first, then area status, on every assignment, including
                ' re-selecting the same panel.
                DirectCast(value, ICU).RefreshChildren(True)
                TryCast(value, ICU).RefreshAreaStatus()
            End If
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property

    Private _textMode As Boolean

    Public Property TextMode As Boolean
        Get
            Return _textMode
        End Get
        Set(value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property

#End Region

    Public Sub New()

    End Sub

End Class

#End Region

#Region "Credential Transactions"

''' <summary>
''' Shows only transactions that name a person, within whatever the base filter already allows.
''' </summary>
Friend Class CredentialTransactionPhotosViewModel
    Inherits OnlineTransactionsViewModel

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Checks run in order: type, then person, then the base filter. A Transaction whose Person is
    ''' blank or whitespace is rejected without consulting the base filter. One that names a person
    ''' passes exactly when the base filter passes, and any non-Transaction item is rejected.
    ''' </summary>
    Protected Overrides Function TransactionFilter(obj As Object) As Boolean
        Dim trans = TryCast(obj, Transaction)
        If trans Is Nothing Then
            Return False
        End If

        Dim BoolHasPerson As Boolean = Not String.IsNullOrWhiteSpace(trans.Person)

        If BoolHasPerson Then
            If Not MyBase.TransactionFilter(obj) Then
                Return False
            End If
        Else
            Return False
        End If

        Return True
    End Function

#End Region

End Class

#End Region

#Region "Visits"

''' <summary>
''' Raises its own change notices instead of inheriting StatusViewModel. Its two flags narrow the
''' visit list of the current principal.
''' </summary>
Friend Class VisitStatusViewModel
    Implements INotifyPropertyChanged

#Region "Fields"

    Private _visitsCVS As CollectionViewSource
    Private _todaysVisitsOnly As Boolean
    Private _pendingVisitsOnly As Boolean

    Public Property Title

#End Region

#Region "Properties"

    Public Property TodaysVisitsOnly() As Boolean
        Get
            Return _todaysVisitsOnly
        End Get
        Set(value As Boolean)
            _todaysVisitsOnly = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TodaysVisitsOnly"))
            ' Before VisitsCVS is first read there is no view, so the flag is only stored and
            ' takes effect on the first filter pass.
            If _visitsCVS IsNot Nothing Then
                _visitsCVS.View.Refresh()
            End If
        End Set
    End Property

    Public Property PendingVisitsOnly() As Boolean
        Get
            Return _pendingVisitsOnly
        End Get
        Set(value As Boolean)
            _pendingVisitsOnly = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PendingVisitsOnly"))
            If _visitsCVS IsNot Nothing Then
                _visitsCVS.View.Refresh()
            End If
        End Set
    End Property

    Public ReadOnly Property VisitsCVS() As ICollectionView
        Get
            If _visitsCVS Is Nothing Then
                ' Built once, on first read, from the current thread's principal, which must
                ' be a ValvivioPrincipal or the cast throws. Later principal changes do not
                ' reach this view.
                _visitsCVS = New CollectionViewSource() With {.Source = DirectCast(CurrentPrincipal, ValvivioPrincipal).Visits}
                ' Newest arrival first. The property is named by string, so renaming Arrival on
                ' Visit breaks the sort without a compile error.
                _visitsCVS.SortDescriptions.Add(New SortDescription("Arrival", ListSortDirection.Descending))
                _visitsCVS.View.MoveCurrentToFirst()
                AddHandler _visitsCVS.Filter, AddressOf FilterVisits
            End If

            Return _visitsCVS.View
        End Get
    End Property

#End Region

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Methods"

    ''' <summary>
    ''' An item that is not a Visit keeps its default Accepted value. The flags combine with And:
    ''' with both set, a visit that arrived today with status CheckedOut is hidden, and so is a
    ''' visit from yesterday in any status.
    ''' </summary>
    Private Sub FilterVisits(sender As Object, e As FilterEventArgs)
        Dim theVisit = TryCast(e.Item, Visit)
        If theVisit IsNot Nothing Then
            Dim keep As Boolean = True
            If TodaysVisitsOnly Then
                ' Only the date parts are compared, against today on the local clock.
                keep = keep And DateTime.Equals(theVisit.Arrival.Date, Date.Now.Date)
            End If

            If PendingVisitsOnly Then
                ' Pending means any status other than CheckedOut or Preregistered.
                keep = keep And Not (theVisit.Status = VisitStatus.CheckedOut Or theVisit.Status = VisitStatus.Preregistered)
            End If

            e.Accepted = keep
        End If
    End Sub

#End Region

End Class

#End Region

#Region "EPlex Doors"

''' <summary>
''' Lists the wireless doors of the selected door group. The group's IsWirelessChanged event
''' triggers a view refresh when a door's wireless flag changes.
''' </summary>
Friend Class EPlexDoorStatusViewModel
    Inherits StatusViewModel

#Region "Fields"

    Private _textMode As Boolean
    Private _selectedSite As Site
    Private _selectedDoorGroup As DoorGroup
    Private _ePlexWirelessDoorsCVS As CollectionViewSource

#End Region

#Region "Properties"

    Public Property Title

    Public Property TextMode As Boolean
        Get
            Return _textMode
        End Get
        Set(value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property

    Public Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' reset the selected door group
            If _selectedDoorGroup IsNot Nothing Then RemoveHandler _selectedDoorGroup.AssignedDoors.IsWirelessChanged, AddressOf RefreshEPlexWirelessDoorsCollection
            _selectedDoorGroup = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("SelectedDoorGroup")
        End Set
    End Property

    Public Property SelectedDoorGroup As DoorGroup
        Get
            Return _selectedDoorGroup
        End Get
        Set(value As DoorGroup)
            ' Detaching from the outgoing group first keeps at most one group wired to this model.
            If _selectedDoorGroup IsNot Nothing Then RemoveHandler _selectedDoorGroup.AssignedDoors.IsWirelessChanged, AddressOf RefreshEPlexWirelessDoorsCollection
            _selectedDoorGroup = value
            If value IsNot Nothing Then
                ' A failed status refresh does not stop the selection: the group is still wired
                ' and shown. Only the inner exception's message is logged.
                Try
                    _selectedDoorGroup.RefreshAssignedDoorsStatus()
                Catch ex As Exception
                    If ex.InnerException IsNot Nothing Then
                        ErrorManagement.LogError(ex.InnerException.Message)
                    End If
                End Try
                AddHandler _selectedDoorGroup.AssignedDoors.IsWirelessChanged, AddressOf RefreshEPlexWirelessDoorsCollection

                ' An existing view gets a new Source instead of being rebuilt, so its sort and
                ' filter carry over. If there is no view yet, EPlexWirelessDoors builds one from
                ' this group on its next read.
                If _ePlexWirelessDoorsCVS IsNot Nothing Then _ePlexWirelessDoorsCVS.Source = value.AssignedDoors
            ElseIf _ePlexWirelessDoorsCVS IsNot Nothing Then
                _ePlexWirelessDoorsCVS.Source = Nothing
            End If

            OnPropertyChanged("SelectedDoorGroup")
            OnPropertyChanged("EPlexWirelessDoors")
        End Set
    End Property

    Public ReadOnly Property EPlexWirelessDoors As ICollectionView
        Get
            ' Returns Nothing until a group is selected. The view is created once, from the group
            ' selected at that first read.
            If SelectedDoorGroup Is Nothing Then Return Nothing
            If _ePlexWirelessDoorsCVS Is Nothing Then
                _ePlexWirelessDoorsCVS = New CollectionViewSource() With {.Source = SelectedDoorGroup.AssignedDoors}
                _ePlexWirelessDoorsCVS.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
                AddHandler _ePlexWirelessDoorsCVS.Filter, AddressOf EPlexWirelessDoorsFilter
            End If
            Return _ePlexWirelessDoorsCVS.View()
        End Get
    End Property

#End Region

#Region "Methods"

    Private Sub EPlexWirelessDoorsFilter(sender As Object, e As FilterEventArgs)
        Dim DoorNeededForColumn = TryCast(e.Item, EPlexDoor)
        If DoorNeededForColumn IsNot Nothing Then
            ' A door shows only while IsWireless is true. Items of other types keep their default
            ' acceptance.
            e.Accepted = DoorNeededForColumn.IsWireless
        End If
    End Sub

    Private Delegate Sub RefreshTransCollectionDelegate(ByVal epd As EPlexDoor)

    ''' <summary>
    ''' The sender must be an EPlexDoor, or the call is ignored. Off the UI thread, the method calls
    ''' itself again through the dispatcher with the same door, and Invoke waits until that run
    ''' finishes, so Refresh always runs on the UI thread.
    ''' </summary>
    Private Sub RefreshEPlexWirelessDoorsCollection(sender As Object)
        Dim epd = TryCast(sender, EPlexDoor)
        If epd Is Nothing Then
            Return
        End If

        If System.Windows.Application.Current.Dispatcher.CheckAccess() Then
            'can now safely update GUI from this thread.
            If _ePlexWirelessDoorsCVS.View IsNot Nothing Then
                _ePlexWirelessDoorsCVS.View.Refresh()
            End If
        Else
            System.Windows.Application.Current.Dispatcher.Invoke(New RefreshTransCollectionDelegate(AddressOf RefreshEPlexWirelessDoorsCollection), Windows.Threading.DispatcherPriority.Normal, epd)
        End If
    End Sub

#End Region

End Class

#End Region

#Region "Gateway"

''' <summary>
''' Holds only a title.
''' </summary>
Friend Class GatewayStatusViewModel

#Region "Properties"

    Public Property Title

#End Region

End Class

#End Region

#Region "EPlex Operation"

''' <summary>
''' Shows the EPlex operations of one gateway, or of all gateways, optionally narrowed to one door.
''' It owns an EPlexOperationList that is rebuilt and disposed on each gateway change.
''' </summary>
Friend Class EPlexOperationViewModel
    Implements INotifyPropertyChanged, IDisposable

#Region "Fields"

    Private _selectedGateway As Object
    Private _selectedEPlexDoor As Object
    Private _operations As EPlexOperationList
    Private _operationsCVS As ICollectionView

#End Region

#Region "Properties"

    Public Property Title

    Public Property SelectedGateway As Object
        Get
            Return _selectedGateway
        End Get
        Set(value As Object)
            ' The old list is unhooked, its filter removed and the list disposed, so it stops
            ' pushing status changes into this model.
            If _operations IsNot Nothing Then
                RemoveHandler _operations.StatusChanged, AddressOf RefreshOperationCollection
                Operations.Filter = Nothing
                _operations.Dispose()
                _operations = Nothing
            End If
            ' A Gateway gets a list for that gateway. Any other value, such as the all-gateways
            ' combo item, gets a list built without a gateway.
            If TypeOf value Is Gateway Then
                _operations = New EPlexOperationList(DirectCast(value, Gateway))
            Else
                _operations = New EPlexOperationList
            End If
            _selectedGateway = value
            ' The door selection is reset to the shared all-doors item by setting the field
            ' directly, so no door filter is applied to the new list's view.
            _selectedEPlexDoor = Application.Current.FindResource("AllEPlexDoorsComboBoxItem")
            AddHandler _operations.StatusChanged, AddressOf RefreshOperationCollection

            OnPropertyChanged(Me, New PropertyChangedEventArgs("SelectedGateway"))
            OnPropertyChanged(Me, New PropertyChangedEventArgs("AvailableEPlexDoors"))
            OnPropertyChanged(Me, New PropertyChangedEventArgs("SelectedEPlexDoor"))
            OnPropertyChanged(Me, New PropertyChangedEventArgs("Operations"))
        End Set
    End Property

    Public Property SelectedEPlexDoor As Object
        Get
            Return _selectedEPlexDoor
        End Get
        Set(value As Object)
            _selectedEPlexDoor = value
            ' Any value that is not a door, including the all-doors item, removes the filter.
            ' Refresh reapplies the choice to the items already loaded.
            If Operations IsNot Nothing Then
                If TypeOf value Is EPlexDoor Then
                    Operations.Filter = AddressOf OperationFilter
                Else
                    Operations.Filter = Nothing
                End If
                Operations.Refresh()
            End If
            OnPropertyChanged(Me, New PropertyChangedEventArgs("SelectedEPlexDoor"))
        End Set
    End Property

    Public ReadOnly Property Operations As ICollectionView
        Get
            If _operations IsNot Nothing Then
                ' GetDefaultView returns the list's shared default view, so the filter set here
                ' applies wherever that list is bound. Before any gateway is set, this returns
                ' Nothing.
                _operationsCVS = CollectionViewSource.GetDefaultView(_operations)
            End If
            Return _operationsCVS
        End Get
    End Property

    Protected Overridable Function OperationFilter(obj As Object) As Boolean
        Dim Operation = TryCast(obj, EPlexOperation)
        If Operation Is Nothing Then
            Return False
        End If

        ' Uses Object.Equals on the door, so the match is whatever equality EPlexDoor defines, or
        ' reference identity if it defines none.
        Return Object.Equals(Operation.Door, DirectCast(SelectedEPlexDoor, EPlexDoor))
    End Function

    Public ReadOnly Property AvailableGateways As CompositeCollection
        Get
            ' A new collection on each read: the all-gateways item first, then the gateway list
            ' from settings.
            Dim comboItems As New CompositeCollection()

            comboItems.Add(Application.Current.FindResource("AllGatewaysComboBoxItem"))
            comboItems.Add(New CollectionContainer() With {.Collection = ApplicationSettings.Gateways})

            Return comboItems
        End Get
    End Property

    Public ReadOnly Property AvailableEPlexDoors As CompositeCollection
        Get
            Dim comboItems As New CompositeCollection()

            comboItems.Add(Application.Current.FindResource("AllEPlexDoorsComboBoxItem"))
            ' Doors are offered only when an actual Gateway is selected. Otherwise the list holds
            ' just the all-doors item.
            If TypeOf SelectedGateway Is Gateway Then
                comboItems.Add(New CollectionContainer() With {.Collection = DirectCast(SelectedGateway, Gateway).AssignedDoors})
            End If

            Return comboItems
        End Get
    End Property

#End Region

#Region "Constructor"

#End Region

#Region "Methods"

    Public Sub RefreshOperations()
        If _operations IsNot Nothing Then
            _operations.Refresh()
        End If
    End Sub

    Public Sub DeleteOperations()
        If _operations IsNot Nothing Then
            _operations.Delete()
        End If
    End Sub

#End Region

#Region "INotifyPropertyChanged Implementation"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(sender, e)
    End Sub

#End Region

#Region "IDisposable Implementation"

    Private Delegate Sub RefreshOperationCollectionDelegate(ByVal Operation As EPlexOperation)

    ''' <summary>
    ''' Handler for StatusChanged. Removing and re-adding an operation that is in the list
    ''' re-inserts it with its new status, and an operation not in the list is ignored. Off the UI
    ''' thread, the method calls itself again through the dispatcher and waits for it.
    ''' </summary>
    Private Sub RefreshOperationCollection(Operation As EPlexOperation)

        If System.Windows.Application.Current.Dispatcher.CheckAccess() = True Then
            'can now safely update GUI from this thread.
            If _operationsCVS IsNot Nothing Then
                If ((Operation IsNot Nothing) AndAlso _operations.Contains(Operation)) Then
                    _operations.Remove(Operation)
                    _operations.Add(Operation)
                End If
            End If
        Else
            System.Windows.Application.Current.Dispatcher.Invoke(New RefreshOperationCollectionDelegate(AddressOf RefreshOperationCollection), Windows.Threading.DispatcherPriority.Normal, Operation)
        End If

    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' Only the owned operation list is released. disposedValue is set even when disposing is
    ''' False, so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _operations IsNot Nothing Then
                    RemoveHandler _operations.StatusChanged, AddressOf RefreshOperationCollection
                    _operations.Dispose()
                    _operations = Nothing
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

#End Region
