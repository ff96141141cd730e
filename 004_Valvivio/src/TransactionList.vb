' Keeps an observable collection of Transaction objects for one owner: a Person, a Site, a Site's
' anti-passback alarms, or a ValvivioPrincipal, seeded in the constructor from the matching DAL
' query. After that the list follows shared DAL events. Added rows are wrapped and appended, and
' removed rows are located and dropped, each filtered by comparing the row's owner ID with the
' parent's. Status changes are forwarded. Refresh asks the DAL to repopulate, driven either by a
' DAL-owned timer (site and principal lists) or by this class's own 500 ms timer. Dispose detaches
' the handlers from the shared DAL events, which otherwise keep the list alive and receiving.
Imports System.Data.DataTableExtensions
Imports System.Diagnostics.Contracts
Imports System.Security
Imports System.Timers


Public Class TransactionList : Inherits HelperClasses.MTObservableCollection(Of Valvivio.Transaction)
    Implements IDisposable
    ''' <summary>
    ''' Holds a Person, Site or ValvivioPrincipal. Its runtime type selects the branch in every
    ''' Select Case below, and its ID is reached late-bound where the field is used untyped.
    ''' </summary>
    Private _parent As Object
    ''' <summary>
    ''' Backing field for RefreshTimer. It stays Nothing until first use, so Dispose only disposes a
    ''' timer that was actually created.
    ''' </summary>
    Private _refreshTimer As Timer
    ''' <summary>
    ''' True only for the anti-passback constructor. It separates that list from a plain site list,
    ''' since both have a Site parent.
    ''' </summary>
    Private AntiPassbackAlarm As Boolean = False
    Private _lastRefresh As DateTime = DateTime.Now
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    Public Event StatusChanged(Trans As Valvivio.Transaction)
    Private listSyncObject As New Object
    ''' <summary>
    ''' Set by AutoRefresh so that timer ticks arriving while a refresh is still running are skipped
    ''' rather than overlapping.
    ''' </summary>
    Private stillRefreshing As Boolean = False
    ''' <summary>
    ''' When True, added and removed rows are accepted whatever owner they carry, and a person list
    ''' also loads card-not-found transactions on Refresh.
    ''' </summary>
    Private _includeNotFoundTransactions As Boolean
    Private disposedValue As Boolean

    ''' <summary>
    ''' Person list: it tracks only add and delete events and has no DAL timer, so automatic refresh
    ''' comes only from RefreshTimer via OnlineTransactions or ResumeRefresh.
    ''' </summary>
    Sub New(person As Valvivio.Person)
        MyBase.New(DAL.PersonTransactions.GetPersonTransactions(person.ID))
        _parent = person
        AddHandler DAL.PersonTransactions.TransactionDeleted, AddressOf TransactionRemoved
        AddHandler DAL.PersonTransactions.TransactionAdded, AddressOf TransactionAdded
    End Sub
    Sub New(site As Valvivio.Site)
        MyBase.New(DAL.SiteTransactions.GetSiteTransactions(site))
        _parent = site
        ' SiteTimers is indexed by site ID, and its RefreshedEvent only stamps LastRefresh through
        ' AutoRefreshed.
        AddHandler DAL.SiteTransactions.SiteTimers(site.ID).RefreshedEvent, AddressOf AutoRefreshed
        AddHandler DAL.SiteTransactions.TransactionDeleted, AddressOf TransactionRemoved
        AddHandler DAL.SiteTransactions.TransactionAdded, AddressOf TransactionAdded
        AddHandler DAL.SiteTransactions.TransactionStatusChanged, AddressOf TransactionStatusChanged
    End Sub
    Sub New(site As Valvivio.Site, AntiPassback As Boolean)
        MyBase.New(DAL.AntiPassbackAlarms.GetAntiPassbackAlarms(site))
        _parent = site
        AntiPassbackAlarm = True
        ' Anti-passback lists get no DAL timer or status-change event, so they poll through their
        ' own 500 ms timer from construction.
        RefreshTimer.Start()
        AddHandler DAL.AntiPassbackAlarms.TransactionDeleted, AddressOf TransactionRemoved
        AddHandler DAL.AntiPassbackAlarms.TransactionAdded, AddressOf TransactionAdded
    End Sub
    Sub New(principal As Valvivio.ValvivioPrincipal)
        MyBase.New(DAL.PrincipalTransactions.GetTransactions(principal))
        _parent = principal
        AddHandler DAL.PrincipalTransactions.PrincipalTimers(principal).RefreshedEvent, AddressOf AutoRefreshed
        AddHandler DAL.PrincipalTransactions.TransactionRemoved, AddressOf TransactionRemoved
        AddHandler DAL.PrincipalTransactions.TransactionAdded, AddressOf TransactionAdded
        AddHandler DAL.PrincipalTransactions.TransactionStatusChanged, AddressOf TransactionStatusChanged
    End Sub

    ''' <summary>
    ''' Created lazily on first access with a 500 ms interval and AutoRefresh wired to Elapsed.
    ''' Elapsed fires on a thread-pool thread, so AutoRefresh and everything it raises run off the
    ''' UI thread.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timer(500)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property
    Public Property LastRefresh As DateTime
        Get
            Return _lastRefresh
        End Get
        Private Set(value As DateTime)
            _lastRefresh = value
            ' Raised on the setter's thread, which is a timer thread when reached through
            ' AutoRefresh.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LastRefresh"))
        End Set
    End Property

    Private Sub TransactionAdded(row As DataRow)
        ' Example: a person list for ID G receives a row whose Person_ID is DBNull. That row gets
        ' Guid.Empty here, which does not match a non-empty G, so it is added only when
        ' IncludeNotFoundTransactions is True.
        Dim rowParent As Guid = Guid.Empty
        Select Case _parent.GetType
            Case GetType(Site)
                rowParent = DirectCast(row.Item("Site_ID"), Guid)
            Case GetType(Person)
                rowParent = DirectCast(If(IsDBNull(row.Item("Person_ID")), Guid.Empty, row.Item("Person_ID")), Guid)
            Case GetType(ValvivioPrincipal)
                ' For a principal list this is the signed-in principal's ID, not a value from the
                ' row. Every added row then matches when that principal is the parent. The cast
                ' throws if the thread principal is not a ValvivioPrincipal.
                rowParent = DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
        End Select
        ' Object.Equals compares the boxed Guids by value. The lock serialises this Add with the
        ' removal search in TransactionRemoved.
        If IncludeNotFoundTransactions OrElse Object.Equals(DirectCast(_parent, Base).ID, rowParent) Then
            SyncLock listSyncObject
                MyBase.Add(New Valvivio.Transaction(row))
            End SyncLock
        End If
    End Sub
    Private Sub TransactionStatusChanged(row As DataRow)
        ' Person and anti-passback lists never subscribe to status changes, so this check only
        ' passes for the two parent types that do.
        If _parent.GetType = GetType(ValvivioPrincipal) OrElse _parent.GetType = GetType(Site) Then
            ' FindIndex returns -1 when no item has the row's ID, and the range test below rejects
            ' that. The search runs over a ToList copy, outside listSyncObject.
            Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) x.ID = row.Item("ID"))
            If index >= 0 And index < Me.Items.Count Then
                Dim trans As Valvivio.Transaction = Me.Items(index)
                ' The existing item is updated in place and then announced through StatusChanged.
                ' The collection itself does not change.
                trans.StatusChanged()
                RaiseEvent StatusChanged(trans)
            End If
        End If
    End Sub

    Private Sub TransactionRemoved(row As DataRow)
        ' A deleted DataRow only has an Original version, so owner columns are read from
        ' DataRowVersion.Original. Rows without one are ignored.
        If row.HasVersion(DataRowVersion.Original) Then
            Dim rowParent As Guid = Guid.Empty
            Select Case _parent.GetType
                Case GetType(Site)
                    rowParent = DirectCast(row.Item("Site_ID", DataRowVersion.Original), Guid)
                Case GetType(Person)
                    rowParent = DirectCast(If(IsDBNull(row.Item("Person_ID", DataRowVersion.Original)), Guid.Empty, row.Item("Person_ID", DataRowVersion.Original)), Guid)
                Case GetType(ValvivioPrincipal)
                    rowParent = DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            End Select
            ' _parent.ID is resolved late-bound here because _parent is typed Object.
            If IncludeNotFoundTransactions Or _parent.ID.Equals(rowParent) Then
                SyncLock listSyncObject
                    Dim item2remove As Integer = -1
                    ' Searches all indexes in parallel for the item equal to the row. Stop ends
                    ' the loop early once a match is found, and the caught
                    ' ArgumentOutOfRangeException covers an index that is no longer valid when
                    ' read.
                    Parallel.For(0, Me.Items.Count, Sub(index As Integer, [loop] As ParallelLoopState)
                                                        Try
                                                            If Me.Item(index).Equals(row) Then
                                                                [loop].Stop()
                                                                item2remove = index
                                                            End If
                                                        Catch ex As ArgumentOutOfRangeException
                                                        End Try

                                                    End Sub)

                    ' A value of -1 means no match was found, so nothing is removed.
                    If Not item2remove = -1 Then MyBase.RemoveItem(item2remove)
                End SyncLock
            End If
        End If
    End Sub

    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        ' The lock makes the check-and-set of stillRefreshing atomic between overlapping Elapsed
        ' calls. The refresh itself runs outside the lock.
        SyncLock Me
            If stillRefreshing Then Exit Sub
            stillRefreshing = True
        End SyncLock
        Try
            Refresh(True)
        Finally
            ' Cleared in Finally so that one failing refresh does not block all later ticks.
            stillRefreshing = False
        End Try
    End Sub
    Private Sub AutoRefreshed()
        LastRefresh = DateTime.Now
    End Sub
    ''' <summary>
    ''' Does nothing when the database cannot be reached, leaving LastRefresh unchanged. Otherwise
    ''' it asks the DAL to repopulate for the parent's kind, and the collection is not modified here
    ''' directly. keepChanges is passed to the person, site and principal populate calls but not to
    ''' the anti-passback one.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Select Case _parent.GetType
                Case GetType(Person)
                    DAL.PersonTransactions.PersonTransPopulate(_parent.ID, keepChanges)
                    If IncludeNotFoundTransactions Then
                        DAL.PersonTransactions.PopulateCardNotFound()
                    End If
                Case GetType(Site)
                    If AntiPassbackAlarm Then
                        DAL.AntiPassbackAlarms.AntiPassbackPopulate(_parent.ID)
                    Else
                        DAL.SiteTransactions.SiteTransPopulate(_parent.ID, keepChanges)
                    End If
                Case GetType(ValvivioPrincipal)
                    DAL.PrincipalTransactions.Populate(_parent, keepChanges)
            End Select
            LastRefresh = DateTime.Now
        End If
    End Sub

    ''' <summary>
    ''' Only the local timer is started or stopped here, whatever the parent type.
    ''' </summary>
    Public Sub OnlineTransactions(GoOnline As Boolean)
        If GoOnline Then
            RefreshTimer.Start()
        Else
            RefreshTimer.Stop()
        End If
    End Sub

    Public Property IncludeNotFoundTransactions As Boolean
        Get
            Return _includeNotFoundTransactions
        End Get
        Set(value As Boolean)
            _includeNotFoundTransactions = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IncludeNotFoundTransactions"))
        End Set
    End Property
    ''' <summary>
    ''' Role-gated query, allowed for report runners, online-transaction viewers, or web-enabled
    ''' users who may view door or floor status. Anyone else gets a SecurityException.
    ''' </summary>
    Public Shared Function RetrieveSiteTransactions(sID As Guid, startDateTime As DateTime, endDateTime As DateTime) As List(Of Transaction)
        If Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports") OrElse
            Threading.Thread.CurrentPrincipal.IsInRole("View-OnlineTransactions") OrElse
            (Threading.Thread.CurrentPrincipal.IsInRole("IsWebEnabled") AndAlso
            (Threading.Thread.CurrentPrincipal.IsInRole("View-DoorStatus") OrElse Threading.Thread.CurrentPrincipal.IsInRole("View-FloorStatus"))) Then
            Return DAL.SiteTransactions.RetrieveSiteTransactions(sID, startDateTime, endDateTime)
        Else
            Throw New SecurityException
        End If
    End Function

    ''' <summary>
    ''' Same gate as RetrieveSiteTransactions, except that the CanRunReports role alone is not
    ''' enough.
    ''' </summary>
    Public Shared Function RetrieveNewestSiteTransactionTime(sID As Guid) As DateTime
        If Threading.Thread.CurrentPrincipal.IsInRole("View-OnlineTransactions") OrElse
            (Threading.Thread.CurrentPrincipal.IsInRole("IsWebEnabled") AndAlso
            (Threading.Thread.CurrentPrincipal.IsInRole("View-DoorStatus") OrElse Threading.Thread.CurrentPrincipal.IsInRole("View-FloorStatus"))) Then
            Dim newestTime As DateTime = DAL.SiteTransactions.RetrieveNewestSiteTransactionDate(sID)
            Return newestTime
        Else
            Throw New SecurityException
        End If
    End Function

    ''' <summary>
    ''' Plain site lists and principal lists pause their DAL-owned timer. Person and anti-passback
    ''' lists stop the local timer, creating it first if it was never used.
    ''' </summary>
    Public Sub PauseRefresh()
        If TypeOf _parent Is Site AndAlso Not AntiPassbackAlarm Then
            DAL.SiteTransactions.PauseRefresh(DirectCast(_parent, Site).ID)
        ElseIf TypeOf _parent Is ValvivioPrincipal Then
            DAL.PrincipalTransactions.PauseRefresh(DirectCast(_parent, ValvivioPrincipal))
        Else
            RefreshTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors PauseRefresh. For a person list this starts automatic polling even if
    ''' OnlineTransactions was never called.
    ''' </summary>
    Public Sub ResumeRefresh()
        If TypeOf _parent Is Site AndAlso Not AntiPassbackAlarm Then
            DAL.SiteTransactions.ResumeRefresh(DirectCast(_parent, Site).ID)
        ElseIf TypeOf _parent Is ValvivioPrincipal Then
            DAL.PrincipalTransactions.ResumeRefresh(DirectCast(_parent, ValvivioPrincipal))
        Else
            RefreshTimer.Start()
        End If
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Each branch removes exactly the handlers its constructor added. Otherwise the
                ' shared events would keep a reference to this instance and keep calling it.
                Select Case _parent.GetType
                    Case GetType(Person)
                        RemoveHandler DAL.PersonTransactions.TransactionDeleted, AddressOf TransactionRemoved
                        RemoveHandler DAL.PersonTransactions.TransactionAdded, AddressOf TransactionAdded
                    Case GetType(Site)
                        If AntiPassbackAlarm Then
                            RemoveHandler DAL.AntiPassbackAlarms.TransactionDeleted, AddressOf TransactionRemoved
                            RemoveHandler DAL.AntiPassbackAlarms.TransactionAdded, AddressOf TransactionAdded
                        Else
                            RemoveHandler DAL.SiteTransactions.SiteTimers(DirectCast(_parent, Site).ID).RefreshedEvent, AddressOf AutoRefreshed
                            RemoveHandler DAL.SiteTransactions.TransactionDeleted, AddressOf TransactionRemoved
                            RemoveHandler DAL.SiteTransactions.TransactionAdded, AddressOf TransactionAdded
                            RemoveHandler DAL.SiteTransactions.TransactionStatusChanged, AddressOf TransactionStatusChanged
                        End If
                    Case GetType(ValvivioPrincipal)
                        RemoveHandler DAL.PrincipalTransactions.PrincipalTimers(DirectCast(_parent, ValvivioPrincipal)).RefreshedEvent, AddressOf AutoRefreshed
                        RemoveHandler DAL.PrincipalTransactions.TransactionRemoved, AddressOf TransactionRemoved
                        RemoveHandler DAL.PrincipalTransactions.TransactionAdded, AddressOf TransactionAdded
                        RemoveHandler DAL.PrincipalTransactions.TransactionStatusChanged, AddressOf TransactionStatusChanged
                End Select
            End If

            If _refreshTimer IsNot Nothing Then
                ' Disposed whenever it was created, whether or not disposing is True.
                _refreshTimer.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
