Imports System.ComponentModel
Imports System.Data.Common

Namespace HelperClasses
''' <summary>
''' The list of the child objects of one parent (the doors of a panel, the cameras of a video
''' device...), each kept in a row of its data layer's table. Items removed from the list are
''' marked deleted and written with the next Save; items added unsaved leave again on
''' RejectChanges. Refresh reloads the rows of the parent and brings the list in line with them.
''' ItemChanged tells the parent that one of its children was edited.
''' </summary>
Public MustInherit Class ChildList(Of T As UniqueBase)
    Inherits MTObservableCollection(Of T)

    Friend Event ItemChanged(ByVal sender As Object)

    Protected _parent As Object
    Protected ReadOnly _addedItems As New List(Of T)
    Protected ReadOnly _deletedItems As New List(Of T)
    ''' <summary>
    ''' Set while the list follows the data layer rather than the user: adds and removes are then
    ''' not recorded as changes.
    ''' </summary>
    Protected _isRefreshing As Boolean

    Protected Sub New(ByVal parent As Object)
        MyBase.New()
        _parent = parent
    End Sub

    Protected Sub New(ByVal parent As Object, ByVal items As IEnumerable(Of T))
        MyBase.New(items)
        _parent = parent
        For Each item As T In Me.Items
            AddHandler item.PropertyChanged, AddressOf ItemHasChanged
            WatchReader(item, True)
        Next
    End Sub

#Region "Data layer"

    ''' <summary>
    ''' Writes one item, deleted or not, in the transaction.
    ''' </summary>
    Protected MustOverride Sub SaveItem(ByVal item As T, ByVal transaction As DbTransaction)

    ''' <summary>
    ''' Reloads the parent's rows into the data layer's table.
    ''' </summary>
    Protected MustOverride Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))

    ''' <summary>
    ''' The parent's rows as they stand in the data layer's table.
    ''' </summary>
    Protected MustOverride Function CurrentRows() As IEnumerable(Of DataRow)

    ''' <summary>
    ''' A new item over a row the data layer loaded.
    ''' </summary>
    Protected MustOverride Function NewItem(ByVal row As DataRow) As T

    ''' <summary>
    ''' The rows of a data layer's table whose key column holds the parent's ID.
    ''' </summary>
    Protected Shared Function CachedRows(ByVal tableName As String, ByVal keyColumn As String, ByVal key As Guid) As IEnumerable(Of DataRow)
        Return DAL.Common.ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r(keyColumn), key))
    End Function

#End Region

#Region "List changes"

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        If Not _isRefreshing AndAlso Not _deletedItems.Remove(item) Then _addedItems.Add(item)
        MyBase.InsertItem(index, item)
        AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        WatchReader(item, True)
    End Sub

    ''' <summary>
    ''' An item added since the last save simply leaves; a stored one is marked deleted for the
    ''' next Save.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As T = Items(index)
        RemoveHandler item.PropertyChanged, AddressOf ItemHasChanged
        WatchReader(item, False)
        MyBase.RemoveItem(index)
        If _isRefreshing Then Return
        If _addedItems.Remove(item) Then
            item.RejectChanges()
        Else
            item.Delete()
            _deletedItems.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Marks every item deleted and empties the list; the deletes are written with Save.
    ''' </summary>
    Friend Overridable Sub DeleteAllItems()
        For Each item As T In Items.ToList
            RemoveHandler item.PropertyChanged, AddressOf ItemHasChanged
            WatchReader(item, False)
            item.Delete()
            If Not _addedItems.Remove(item) Then _deletedItems.Add(item)
        Next
        _isRefreshing = True
        ClearItems()
        _isRefreshing = False
    End Sub

    ''' <summary>
    ''' Adds or removes an item without recording it as a change, for rows the database already
    ''' holds or has already dropped.
    ''' </summary>
    Protected Sub AddWithoutTracking(ByVal item As T)
        _isRefreshing = True
        Add(item)
        _isRefreshing = False
    End Sub

    Protected Sub RemoveWithoutTracking(ByVal item As T)
        _isRefreshing = True
        Remove(item)
        _isRefreshing = False
    End Sub

#End Region

#Region "Saving"

    ''' <summary>
    ''' The deleted items first, then the others.
    ''' </summary>
    Friend Overridable Sub Save(ByVal transaction As DbTransaction)
        For Each item As T In _deletedItems
            SaveItem(item, transaction)
        Next
        For Each item As T In Items
            SaveItem(item, transaction)
        Next
    End Sub

    Friend Overridable Sub AcceptChanges()
        For Each item As T In _deletedItems
            item.AcceptChanges()
        Next
        _deletedItems.Clear()
        _addedItems.Clear()
        For Each item As T In Items
            item.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' Brings back the deleted items and drops those never saved.
    ''' </summary>
    Public Overridable Sub RejectChanges()
        _isRefreshing = True
        For Each item As T In _deletedItems
            item.RejectChanges()
            If Not Contains(item) Then Add(item)
        Next
        _deletedItems.Clear()
        For Each item As T In _addedItems
            Remove(item)
        Next
        _addedItems.Clear()
        For Each item As T In Items
            item.RejectChanges()
        Next
        _isRefreshing = False
    End Sub

    Public Overridable Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim result As Boolean = True
        For Each item As T In Items
            result = item.Validate(validationErrors) And result
        Next
        Return result
    End Function

#End Region

#Region "Refreshing"

    ''' <summary>
    ''' Reloads the parent's rows (keeping the local changes of modifiedIDs when keepChanges is
    ''' set), drops the items whose rows are gone and adds items for new rows.
    ''' </summary>
    Public Overridable Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        _isRefreshing = True
        Try
            PopulateItems(keepChanges, modifiedIDs)
            Dim rows As List(Of DataRow) = CurrentRows().ToList
            Dim ids As New HashSet(Of Guid)(rows.Select(Function(r) CType(r("ID"), Guid)))
            For Each item As T In Items.ToList
                If Not _addedItems.Contains(item) AndAlso (item._row.RowState = DataRowState.Detached OrElse Not ids.Contains(item.ID)) Then Remove(item)
            Next
            For Each row As DataRow In rows
                Dim id As Guid = CType(row("ID"), Guid)
                If Not Items.Any(Function(x) x.ID.Equals(id)) Then Add(NewItem(row))
            Next
        Finally
            _isRefreshing = False
        End Try
    End Sub

    Friend Overridable Sub CheckForChanges(Optional ByVal maxRowVersion As Long = -1)
        For Each item As T In Items
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

    ''' <summary>
    ''' Edits of an item, not its status or reloads, are passed on as ItemChanged.
    ''' </summary>
    Private Sub ItemHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If _isRefreshing OrElse DirectCast(sender, Base).IsRefreshing Then Return
        If e.PropertyName Is Nothing OrElse e.PropertyName.Contains("Status") OrElse e.PropertyName = "LastRefreshed" OrElse
           e.PropertyName.Contains("CardCount") OrElse e.PropertyName = "SignalStrength" OrElse e.PropertyName = "TimedUnlockUntil" Then Return
        RaiseEvent ItemChanged(sender)
    End Sub

    ''' <summary>
    ''' A reader tells of edits of its Present3 settings through its own ItemChanged only; that is
    ''' passed on too.
    ''' </summary>
    Private Sub WatchReader(ByVal item As T, ByVal watch As Boolean)
        Dim reader As Reader = TryCast(item, Reader)
        If reader Is Nothing Then Return
        If watch Then
            AddHandler reader.ItemChanged, AddressOf ReaderItemChanged
        Else
            RemoveHandler reader.ItemChanged, AddressOf ReaderItemChanged
        End If
    End Sub

    Private Sub ReaderItemChanged(ByVal sender As Object)
        If _isRefreshing OrElse DirectCast(sender, Base).IsRefreshing Then Return
        RaiseEvent ItemChanged(sender)
    End Sub

#End Region

End Class
End Namespace
