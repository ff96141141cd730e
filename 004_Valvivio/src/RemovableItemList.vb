''' <summary>
''' What the event settings' part lists, a site's priority and sound lists and the custom event
''' names share: an item removed from the list is marked deleted and kept for the next save, an
''' unsaved one simply leaves; RejectChanges brings back the removed items and drops those never
''' saved. Adds and removes made while _refreshing is set follow the data layer and are not
''' recorded.
''' </summary>
Public MustInherit Class RemovableItemList(Of T As Base)
    Inherits HelperClasses.MTObservableCollection(Of T)

    Protected ReadOnly _deletedItems As New List(Of T)
    Protected _refreshing As Boolean

    Protected Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal items As IEnumerable(Of T))
        MyBase.New(items)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As T = Me.Items(index)
        MyBase.RemoveItem(index)
        If _refreshing Then Return
        If item.IsNew Then
            item.RejectChanges()
        Else
            item.Delete()
            _deletedItems.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Marks every item deleted and empties the list; the deletes are written with the next save.
    ''' </summary>
    Friend Sub Delete()
        For Each item As T In Me.Items.ToList()
            Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Called once the items' changes are committed.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item As T In _deletedItems.Concat(Me.Items)
            item.AcceptChanges()
        Next
        _deletedItems.Clear()
    End Sub

    ''' <summary>
    ''' Brings back the deleted items and drops those never saved.
    ''' </summary>
    Public Sub RejectChanges()
        _refreshing = True
        Try
            For Each item As T In _deletedItems.ToList()
                item.RejectChanges()
                If Not Contains(item) Then Add(item)
            Next
            _deletedItems.Clear()
            For Each item As T In Me.Items.ToList()
                ' A new item leaves the list before its row leaves the table, while it still has
                ' the ID the list compares by.
                If item.IsNew Then Remove(item)
                item.RejectChanges()
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim result As Boolean = True
        For Each item As T In Me.Items
            result = item.Validate(validationErrors) And result
        Next
        Return result
    End Function

End Class
