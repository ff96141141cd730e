''' <summary>
''' Keeps a live, observable collection of software connections in step with the data layer in two
''' ways. Row add and delete notifications from DAL.SoftwareConnections insert or remove items. A
''' 500 ms timer repopulates the data and asks every item to raise its property-change events. Both
''' mechanisms start in the constructors and are released by Dispose.
''' </summary>
Public Class SoftwareConnectionsList : Inherits Valvivio.HelperClasses.MTObservableCollection(Of SoftwareConnection) : Implements IDisposable
    Private _refreshTimer As Timers.Timer
    ''' <summary>
    ''' Set while a refresh is running, so timer ticks that arrive in the meantime are dropped
    ''' instead of overlapping.
    ''' </summary>
    Private _stillRefreshing As Boolean = False

    Private ReadOnly Property RefreshTimer() As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(500)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If

            Return _refreshTimer
        End Get
    End Property

    Public Sub New()
        ' Loads every current login from the DAL and passes it to the list constructor.
        Me.New(DAL.SoftwareConnections.GetAllLogIns())
    End Sub

    Public Sub New(ByVal list As List(Of SoftwareConnection))
        MyBase.New(list)

        AddHandler DAL.SoftwareConnections.SoftwareConnectionChanged, AddressOf OnSoftwareConnectionChanged

        RefreshTimer.Start()
    End Sub

    Public Sub New(ByVal collection As IEnumerable(Of SoftwareConnection))
        MyBase.New(collection)

        AddHandler DAL.SoftwareConnections.SoftwareConnectionChanged, AddressOf OnSoftwareConnectionChanged

        RefreshTimer.Start()
    End Sub

    Public Sub Refresh()
        ' Populate runs before the loop, so the notifications raised by CheckForChanges follow the
        ' reload.
        DAL.SoftwareConnections.Populate()

        For Each l As SoftwareConnection In Items
            l.CheckForChanges()
        Next
    End Sub

    Private Sub AutoRefresh(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' Only the test-and-set is locked; a tick that finds a refresh in progress returns, so
        ' with the 500 ms interval a 1.2 s refresh causes the ticks at 0.5 s and 1.0 s to be
        ' skipped.
        SyncLock Me
            If _stillRefreshing Then Exit Sub
            _stillRefreshing = True
        End SyncLock
        Try
            Refresh()
        Finally
            _stillRefreshing = False
        End Try
    End Sub

    Private Sub OnSoftwareConnectionChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' Looks up an existing item for the changed row, so an Add does not duplicate it and a
        ' Delete removes only an item that is present; other row actions are ignored.
        Dim connection As SoftwareConnection = Me.FirstOrDefault(Function(x) x.Equals(e.Row))

        Select Case e.Action
            Case DataRowAction.Add
                If connection Is Nothing Then
                    Add(New SoftwareConnection(e.Row))
                End If

            Case DataRowAction.Delete
                If connection IsNot Nothing Then
                    Remove(connection)
                End If

        End Select
    End Sub

#Region "IDisposable"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing as Boolean)
        If Not Me.disposedValue Then
            If _refreshTimer IsNot Nothing Then _refreshTimer.Dispose()
            ' Detaching from the DAL event stops further add and delete notifications from
            ' reaching this list.
            RemoveHandler DAL.SoftwareConnections.SoftwareConnectionChanged, AddressOf OnSoftwareConnectionChanged
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
