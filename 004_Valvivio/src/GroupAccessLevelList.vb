Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' What the door, elevator and E-Plex access level lists of a site share: every access level of
''' the site loaded from its table, edits tracked until Save writes them in the caller's
''' transaction, and the work on the levels of some devices only (a panel's readers, a bank's
''' floors, a door group's doors). Removed levels are kept until the save deletes them.
''' </summary>
Public MustInherit Class GroupAccessLevelList(Of T As GroupAccessLevel)
    Inherits MTObservableCollection(Of T)

#Region "Fields"

    Protected ReadOnly _site As Site
    Protected _deletedItems As New List(Of T)
    Protected _savedItems As New List(Of T)

    ''' <summary>
    ''' Rows edited here while deleted in the database, added anew by a refresh.
    ''' </summary>
    Protected _readdedRows As New List(Of DataRow)

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal site As Site)
        _site = site
        Data.Populate(site.ID, False)
        For Each row As DataRow In Data.SiteRows(site.ID).ToArray()
            If row.RowState <> DataRowState.Deleted Then Items.Add(CreateItem(row))
        Next
    End Sub

#End Region

#Region "What Each List Gives"

    Friend MustOverride ReadOnly Property Data As DAL.GroupAccessLevelTable

    ''' <summary>
    ''' The access level of a cached row.
    ''' </summary>
    Protected MustOverride Function CreateItem(ByVal row As DataRow) As T

#End Region

#Region "Properties"

    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _deletedItems.Count > 0 OrElse Items.Any(Function(i) i.WasModified)
        End Get
    End Property

#End Region

#Region "Collection Changes"

    ''' <summary>
    ''' A level never saved just leaves; a saved one is deleted on the next save.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As T = Items(index)
        If item._row.RowState = DataRowState.Added OrElse item._row.RowState = DataRowState.Detached Then
            DAL.Common.RejectChanges(item._row)
        ElseIf item._row.RowState <> DataRowState.Deleted Then
            item.Delete()
            _deletedItems.Add(item)
        End If
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' True when the list holds a level of the group at the device.
    ''' </summary>
    Protected Function HasLevel(ByVal groupID As Guid, ByVal deviceID As Guid) As Boolean
        Return Items.Any(Function(i) Object.Equals(i._row("Group_ID"), groupID) AndAlso Data.DeviceID(i._row) = deviceID)
    End Function

    ''' <summary>
    ''' The levels, listed or removed, at the devices.
    ''' </summary>
    Protected Function LevelsAt(ByVal deviceIDs As IEnumerable(Of Guid)) As List(Of T)
        Dim ids As New HashSet(Of Guid)(deviceIDs)
        Return (From i As T In Items.Concat(_deletedItems) Where ids.Contains(Data.DeviceID(i._row))).ToList()
    End Function

    ''' <summary>
    ''' Marks the levels at the devices deleted and takes them out of the list untracked; the
    ''' deleted rows are returned for the caller to accept or reject.
    ''' </summary>
    Protected Function DeleteLevelsAt(ByVal deviceIDs As IEnumerable(Of Guid)) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        For Each item As T In LevelsAt(deviceIDs)
            If item._row.RowState <> DataRowState.Deleted Then item.Delete()
            If item._row.RowState <> DataRowState.Detached Then rows.Add(item._row)
            _deletedItems.Remove(item)
            If Items.Contains(item) Then MyBase.RemoveItem(Items.IndexOf(item))
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Drops the levels at the devices from the list and the cache, for levels already removed
    ''' in the database.
    ''' </summary>
    Protected Sub ForgetLevelsAt(ByVal deviceIDs As IEnumerable(Of Guid))
        For Each item As T In LevelsAt(deviceIDs)
            Data.RemoveFromCache(item._row)
            _deletedItems.Remove(item)
            If Items.Contains(item) Then MyBase.RemoveItem(Items.IndexOf(item))
        Next
    End Sub

#End Region

#Region "Saving"

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        For Each item As T In Items
            If item.WasModified Then item.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Puts the new levels into the cache before the save.
    ''' </summary>
    Friend Sub PreSave()
        For Each item As T In Items
            If item._row.RowState = DataRowState.Detached Then Data.Add(item._row)
        Next
    End Sub

    ''' <summary>
    ''' Writes the removed, new and changed levels inside the transaction; the changes stay
    ''' pending until AcceptChanges.
    ''' </summary>
    Friend Overridable Sub Save(ByVal transaction As DbTransaction)
        SaveLevels((From i As T In _deletedItems.Concat(Items) Where i.WasModified).ToList(), transaction)
    End Sub

    Protected Sub SaveLevels(ByVal levels As List(Of T), ByVal transaction As DbTransaction)
        If levels.Count = 0 Then Return
        Data.Save((From i As T In levels Select i._row).ToArray(), transaction)
        For Each item As T In levels
            If Not _savedItems.Contains(item) Then _savedItems.Add(item)
        Next
    End Sub

    Friend Overridable Sub AcceptChanges()
        AcceptLevels(_savedItems.Concat(_deletedItems).Distinct().ToList())
        _readdedRows.Clear()
    End Sub

    ''' <summary>
    ''' Accepts rows deleted by the caller, such as those of a removed device.
    ''' </summary>
    Friend Sub AcceptChanges(ByVal rows As List(Of DataRow))
        If rows Is Nothing Then Return
        Data.AcceptChanges(rows)
        _deletedItems.RemoveAll(Function(i) rows.Contains(i._row))
    End Sub

    Protected Sub AcceptLevels(ByVal levels As List(Of T))
        For Each item As T In levels
            item.AcceptChanges()
            _savedItems.Remove(item)
            _deletedItems.Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Drops every pending change: new levels leave, removed ones come back, edits are undone.
    ''' </summary>
    Public Sub RejectChanges()
        RejectLevels(Items.Concat(_deletedItems).ToList())
    End Sub

    Protected Sub RejectLevels(ByVal levels As List(Of T))
        For Each item As T In levels
            If Not item.WasModified Then Continue For
            Dim wasDeleted As Boolean = _deletedItems.Contains(item)
            _deletedItems.Remove(item)
            _savedItems.Remove(item)
            If Not Items.Contains(item) AndAlso item._row.RowState = DataRowState.Detached Then Continue For
            If item._row.RowState = DataRowState.Added OrElse item._row.RowState = DataRowState.Detached Then
                DAL.Common.RejectChanges(item._row)
                If Items.Contains(item) Then MyBase.RemoveItem(Items.IndexOf(item))
            Else
                item.RejectChanges()
                If wasDeleted AndAlso Not Items.Contains(item) Then MyBase.InsertItem(Items.Count, item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The site is being deleted: every level is marked deleted and leaves the list; the rows
    ''' are returned for the site to accept once saved.
    ''' </summary>
    Friend Function Delete() As List(Of DataRow)
        Return DeleteLevelsAt((From i As T In Items Select Data.DeviceID(i._row)).Distinct().ToList())
    End Function

#End Region

#Region "Refresh"

    ''' <summary>
    ''' Reloads the site's levels. Without keepChanges the pending changes are dropped first;
    ''' with it, levels edited here but deleted in the database come back as new.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        Dim maxRowVersion As Long = Data.GetMaxRowVersion(_site.ID)
        If Not keepChanges Then RejectChanges()

        _readdedRows.AddRange(Data.Populate(_site.ID, keepChanges))

        For Each item As T In Items.ToArray()
            If item._row.RowState = DataRowState.Detached Then MyBase.RemoveItem(Items.IndexOf(item))
        Next
        _deletedItems.RemoveAll(Function(i) i._row.RowState = DataRowState.Detached)

        Dim known As New HashSet(Of DataRow)(Items.Concat(_deletedItems).Select(Function(i) i._row))
        For Each row As DataRow In Data.SiteRows(_site.ID).ToArray()
            If row.RowState <> DataRowState.Deleted AndAlso Not known.Contains(row) Then MyBase.InsertItem(Items.Count, CreateItem(row))
        Next

        For Each item As T In Items
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

#End Region

End Class
