Imports System.ComponentModel
Imports System.Data.Common

''' <summary>
''' The common part of the lists of an event setting's parts (actions, escalations, view filters):
''' an item removed from the list is marked deleted and written with the next Save, an unsaved one
''' simply leaves; Refresh brings the list in line with the rows the data layer holds.
''' </summary>
Public MustInherit Class EventSettingsList(Of T As UniqueBase)
    Inherits RemovableItemList(Of T)

    ''' <summary>
    ''' Raised when an item of the list is edited.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

    Protected ReadOnly _parent As TransactionSettings

    Protected Sub New(ByVal parentTransactionSettings As TransactionSettings, ByVal items As IEnumerable(Of T))
        MyBase.New(items)
        _parent = parentTransactionSettings
        For Each item As T In Me.Items
            Watch(item)
        Next
    End Sub

    ''' <summary>
    ''' The setting's items as the data layer holds them now, as new objects.
    ''' </summary>
    Protected MustOverride Function LoadItems() As IEnumerable(Of T)

    ''' <summary>
    ''' Writes one item, deleted or not, in the transaction.
    ''' </summary>
    Protected MustOverride Sub SaveItem(ByVal item As T, ByVal transaction As DbTransaction)

    ''' <summary>
    ''' Hooks the item's change events; a list with more than property changes to follow adds its
    ''' own.
    ''' </summary>
    Protected Overridable Sub Watch(ByVal item As T)
        AddHandler item.PropertyChanged, AddressOf ItemPropertyChanged
    End Sub

    Protected Overridable Sub Unwatch(ByVal item As T)
        RemoveHandler item.PropertyChanged, AddressOf ItemPropertyChanged
    End Sub

    Protected Sub OnItemChanged(ByVal sender As Object)
        If Not _refreshing Then RaiseEvent ItemChanged(sender)
    End Sub

    Private Sub ItemPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "LastRefreshed" OrElse e.PropertyName = "IsNew" OrElse e.PropertyName = "WasModified" Then Return
        OnItemChanged(sender)
    End Sub

#Region "List changes"

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        _deletedItems.Remove(item)
        MyBase.InsertItem(index, item)
        Watch(item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Unwatch(Me.Items(index))
        MyBase.RemoveItem(index)
    End Sub

#End Region

#Region "CRUD"

    ''' <summary>
    ''' The deleted items first, then the others.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each item As T In _deletedItems
            SaveItem(item, transaction)
        Next
        For Each item As T In Me.Items
            SaveItem(item, transaction)
        Next
    End Sub

    ''' <summary>
    ''' Reloads the setting's items: those gone from the database leave the list (with keepChanges,
    ''' not those of modifiedIDs nor unsaved ones), new ones join it, and the others announce the
    ''' changes loaded for them.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        Dim versions As Dictionary(Of Guid, Long) = Me.Items.ToDictionary(Function(x) x.ID, Function(x) x.OriginalRowVersion)
        Dim loaded As List(Of T) = LoadItems().ToList()

        _refreshing = True
        Try
            For Each item As T In Me.Items.ToList()
                ' A row the reload took out of its table is gone from the database.
                If item._row.RowState = DataRowState.Detached Then
                    Remove(item)
                    Continue For
                End If
                If item.IsNew Then Continue For
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Contains(item.ID) Then Continue For
                If Not loaded.Any(Function(x) x.ID.Equals(item.ID)) Then Remove(item)
            Next

            For Each item As T In loaded
                Dim current As T = Me.Items.FirstOrDefault(Function(x) x.ID.Equals(item.ID))
                If current Is Nothing Then
                    Add(item)
                ElseIf versions.ContainsKey(current.ID) Then
                    current.CheckForChanges(versions(current.ID))
                End If
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

#End Region

End Class
