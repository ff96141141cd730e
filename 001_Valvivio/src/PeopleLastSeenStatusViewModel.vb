' Shows who was last seen at the signed-in user's sites. The widget binds PeopleLastSeenContent to
' a view model and starts or stops that model's five-second refresh as the control loads and
' unloads. The view model rebuilds a DataTable report when the timer ticks, when the look-back day
' count changes and when a filter criterion changes. Each rebuild raises a change for Source, so
' bindings reread the view.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading


Friend Class PeopleLastSeenStatusWidget
    Inherits Widget
    Private _vm As PeopleLastSeenStatusViewModel

    Public Sub New()
        Me.TitleTemplate = TryCast(Me.FindResource("PeopleLastSeenStatusWidgetTitleTemplate"), DataTemplate)

        _vm = New PeopleLastSeenStatusViewModel With {.Title = Title}
        Title = _vm

        Me.SetContent(GetType(PeopleLastSeenContent))

        DirectCast(Content, UserControl).DataContext = _vm
        AddHandler Loaded, Sub(s, e) _vm.StartRefresh()
        AddHandler Unloaded, Sub(s, e) _vm.StopRefresh()

    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)
        Me.Header = Me.Title
        Me.TitleTemplate = TryCast(Me.FindResource("PeopleLastSeenStatusWidgetTitleTemplate"), DataTemplate)

        _vm = New PeopleLastSeenStatusViewModel With {.Title = Title}
        Title = _vm


        Me.SetContent(GetType(PeopleLastSeenContent))

        DirectCast(Content, UserControl).DataContext = _vm
        AddHandler Loaded, Sub(s, e) _vm.StartRefresh()
        AddHandler Unloaded, Sub(s, e) _vm.StopRefresh()

    End Sub


End Class

Friend Class PeopleLastSeenStatusViewModel
    Implements INotifyPropertyChanged

    Public Property Title As Object

    ''' <summary>
    ''' The timer is created on first read and started at once, so the constructor's read begins
    ''' polling immediately. Each tick runs RefreshPeopleLastSeen on the dispatcher thread every
    ''' five seconds.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf Me.RefreshPeopleLastSeen
                _refreshTimer.Interval = New TimeSpan(0, 0, 5)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property
    Private _refreshTimer As DispatcherTimer

    Friend Sub StartRefresh()
        RefreshTimer.Start()
    End Sub

    Friend Sub StopRefresh()
        ' Does nothing if the timer was never created.
        If _refreshTimer IsNot Nothing Then _refreshTimer.Stop()
    End Sub

    Public ReadOnly Property FilterCriteria As New PersonSearchCriteria
    Private _lookBackDays As Integer
    Public Property SelectedLookBackDays As Integer
        Get
            Return _lookBackDays
        End Get
        Set(value As Integer)
            ' The report is rebuilt before the change notification, so listeners of
            ' SelectedLookBackDays already see the new Source.
            _lookBackDays = value
            RefreshPeopleLastSeen()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedLookBackDays"))
        End Set
    End Property

    Public ReadOnly Property LookBackDayOptions As New List(Of Integer) From {1, 2, 3, 4, 5, 6, 7}

    Private _source As DataTable
    Public ReadOnly Property Source As DataView
        Get
            ' Source is Nothing until the first successful refresh; after that, each read returns
            ' the default view of the latest table.
            If _source Is Nothing Then Return Nothing
            Return _source.DefaultView
        End Get
    End Property

    Public Sub New()
        MyBase.New
        RefreshTimer.Start()
        AddHandler FilterCriteria.PropertyChanged, AddressOf FilterPropertyChanged
    End Sub

    Private Sub RefreshPeopleLastSeen()
        ' Without a ValvivioPrincipal on the current thread, or with no sites, the refresh returns
        ' early and Source keeps its previous table.
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal Is Nothing Then Return

        Dim siteIDs = New List(Of Guid)
        For Each siteItem As Site In principal.Sites
            siteIDs.Add(siteItem.ID)
        Next

        If siteIDs.Count = 0 Then Return

        Dim newTable As DataTable = Nothing
        ' The cut-off is midnight today minus the look-back days. With 3 days on the 10th it is
        ' the 7th at 00:00; with the default of 0 it is today's midnight.
        newTable = DAL.CreateReport.PeopleInOutStatus(siteIDs, Now.Date.AddDays(-SelectedLookBackDays), FilterCriteria)
        _source = newTable
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Source"))

    End Sub

    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RefreshPeopleLastSeen()
    End Sub
    Public Sub Refresh()
        RefreshPeopleLastSeen()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
