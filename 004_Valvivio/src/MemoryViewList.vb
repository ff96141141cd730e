Imports Valvivio.HelperClasses

''' <summary>
''' The memory lines read for a user. The panel answers a memory view request through the
''' communication server, so the list looks for new lines every second until disposed.
''' </summary>
Public Class MemoryViewList
    Inherits MTObservableCollection(Of MemoryView)
    Implements IDisposable

    Private ReadOnly _principal As ValvivioPrincipal
    Private ReadOnly _timer As Threading.Timer

    Public Sub New(ByVal principal As ValvivioPrincipal)
        MyBase.New(DAL.MemoryView.GetMemoryView(principal.ID).ToList)
        _principal = principal
        AddHandler DAL.MemoryView.RowAdded, AddressOf RowAdded
        _timer = New Threading.Timer(Sub(state) DAL.MemoryView.MemoryViewerPopulate(_principal.ID), Nothing, 1000, 1000)
    End Sub

    ''' <summary>
    ''' Clears the user's lines, before a new request.
    ''' </summary>
    Public Sub RemoveAll()
        DAL.MemoryView.RemoveAll(_principal.ID)
        Clear()
    End Sub

    Private Sub RowAdded(ByVal row As DataRow)
        If Object.Equals(row("Principal_ID"), _principal.ID) Then Add(New MemoryView(row))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
        RemoveHandler DAL.MemoryView.RowAdded, AddressOf RowAdded
    End Sub

End Class
