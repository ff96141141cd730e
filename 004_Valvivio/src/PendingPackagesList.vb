' Holds the pending packages of one panel as an observable list. The list is seeded from
' DAL.ServerPackage.GetPanelPackages and then kept in step by the PackageAdded and PackageDeleted
' events, filtered to this panel's ID. Refresh repopulates through PanelPackagesPopulate and asks
' every item to check for a status change. A lazily built timer calls Refresh on each tick, and
' Dispose detaches the event handlers.
Imports System.ComponentModel
Imports System.Timers

Public Class PendingPackagesList
    Inherits HelperClasses.MTObservableCollection(Of PendingPackage)
    Implements IDisposable
    ''' <summary>
    ''' Kept as Object: the event handlers cast it to Base, while Refresh reads ID late-bound.
    ''' </summary>
    Private _parent As Object
    Private _refreshTimer As Timer
    Private _lastRefresh As Date = DateTime.Now

    Public Shadows Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    Protected Shared ReadOnly TotalPendingEventArgs As New PropertyChangedEventArgs("TotalPending")
    ':::create default constructor and pass it total pending packages as calculated
    Public Sub New(Panel As Panel)
        ' The base list is filled before _parent is assigned, so nothing here may rely on _parent
        ' yet.
        MyBase.New(DAL.ServerPackage.GetPanelPackages(Panel.ID))

        _parent = Panel

        ' These handlers stay attached until Dispose removes them.
        AddHandler DAL.ServerPackage.PackageDeleted, AddressOf PackageRemoved
        AddHandler DAL.ServerPackage.PackageAdded, AddressOf PackageAdded

    End Sub

    Private ReadOnly Property RefreshTimer As Timer
        Get
            If _refreshTimer Is Nothing Then
                ' The timer interval is 1000 ms. System.Timers.Timer raises Elapsed on a
                ' thread-pool thread, so AutoRefresh runs off the caller's thread.
                _refreshTimer = New Timer(1000)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If

            Return _refreshTimer
        End Get
    End Property

    Public Property LastRefresh As Date
        Get
            Return _lastRefresh
        End Get
        Private Set(value As Date)
            _lastRefresh = value
            ' Listeners of the shadowing event and of the base class notification both hear about
            ' the change.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LastRefresh"))
            Me.OnPropertyChanged(New PropertyChangedEventArgs("LastRefresh"))
        End Set
    End Property

    Private Sub PackageAdded(row As DataRow)
        Dim panelID As Guid = CType(row("Panel_ID"), Guid)
        If Object.Equals(DirectCast(_parent, Base).ID, panelID) Then
            ' New packages go to the front, at index 0.
            Me.InsertItem(0, New PendingPackage(row))
        End If
    End Sub

    Private Sub PackageRemoved(row As DataRow)
        ' The current values of a deleted DataRow cannot be read, so the Original version supplies
        ' both the panel ID and the package ID.
        Dim panelID As Guid = CType(row("Panel_ID", DataRowVersion.Original), Guid)
        If Object.Equals(DirectCast(_parent, Base).ID, panelID) Then
            ' FindIndex gives -1 when no item matches, and then nothing is removed.
            Dim index As Integer = Me.Items.ToList().FindIndex(Function(x) Object.Equals(x.ID, row("ID", DataRowVersion.Original)))
            If index >= 0 And index < Me.Items.Count Then
                If index >= 0 Then
                    Me.Remove(Me.Items(index))
                End If

            End If
        End If
    End Sub

    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)

        Me.Refresh(True)
        ' This runs even when Refresh reports no repopulation.
        LastRefresh = DateTime.Now

    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)

        ' Items are checked and LastRefresh is updated only when the populate call returns True.
        If DAL.ServerPackage.PanelPackagesPopulate(_parent.ID, keepChanges) Then
            For Each item As PendingPackage In Me.Items
                item.CheckStatusChange()
            Next
            LastRefresh = DateTime.Now
        End If

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                RemoveHandler DAL.ServerPackage.PackageDeleted, AddressOf PackageRemoved
                RemoveHandler DAL.ServerPackage.PackageAdded, AddressOf PackageAdded
            End If
            ' The timer is disposed whatever the disposing flag is.
            If _refreshTimer IsNot Nothing Then _refreshTimer.Dispose()
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
