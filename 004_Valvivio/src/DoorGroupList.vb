Imports Valvivio.HelperClasses

''' <summary>
''' The E-Plex door groups of a site. Each door group saves itself; the list follows the
''' database through DAL.DoorGroup's events and drops new groups that were rejected.
''' </summary>
Public Class DoorGroupList
    Inherits MTObservableCollection(Of DoorGroup)

    Private ReadOnly _site As Site

#Region "Constructors"

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.DoorGroup.GetDoorGroups(site))
        _site = site
        For Each item As DoorGroup In Items
            AddHandler item.RejectNewDoorGroup, AddressOf RejectNewDoorGroup
        Next
        AddHandler DAL.DoorGroup.DoorGroupAdded, AddressOf DoorGroupAdded
        AddHandler DAL.DoorGroup.DoorGroupDeleted, AddressOf DoorGroupDeleted
    End Sub

#End Region

#Region "Collection Changes"

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DoorGroup)
        If Items.Contains(item) Then Return
        AddHandler item.RejectNewDoorGroup, AddressOf RejectNewDoorGroup
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        RemoveHandler Items(index).RejectNewDoorGroup, AddressOf RejectNewDoorGroup
        MyBase.RemoveItem(index)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reloads the site's door groups and, through each group, their doors and schedules. The
    ''' IDs in modifiedIDs, or with keepChanges every modified group, keep their local edits.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        If Not keepChanges Then RejectChanges()
        DAL.DoorGroup.Populate(_site.ID, keepChanges)
        For Each item As DoorGroup In Items.ToArray()
            item.Refresh(keepChanges AndAlso (modifiedIDs Is Nothing OrElse modifiedIDs.Contains(item.ID) OrElse item.WasModified))
        Next
    End Sub

    ''' <summary>
    ''' The site is being deleted: its door groups, doors and schedules go with it.
    ''' </summary>
    Friend Sub Delete()
        For Each item As DoorGroup In Items
            item.DeleteDoorGroup()
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item As DoorGroup In Items.ToArray()
            item.AcceptChanges()
        Next
    End Sub

    Friend Sub RejectChanges()
        For Each item As DoorGroup In Items.ToArray()
            item.RejectChanges()
        Next
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' A new group that was never saved leaves the list when its changes are rejected.
    ''' </summary>
    Private Sub RejectNewDoorGroup(ByVal sender As DoorGroup)
        Dim index As Integer = Items.IndexOf(sender)
        If index >= 0 Then RemoveItem(index)
    End Sub

    Private Sub DoorGroupAdded(ByVal row As DataRow, ByVal siteID As Guid)
        If Not Object.Equals(siteID, _site.ID) OrElse row Is Nothing Then Return
        If Items.Any(Function(dg) Object.Equals(dg.ID, row("ID"))) Then Return
        InsertItem(Items.Count, New DoorGroup(row, _site))
    End Sub

    Private Sub DoorGroupDeleted(ByVal id As Guid, ByVal siteID As Guid)
        If Not Object.Equals(siteID, _site.ID) Then Return
        Dim item As DoorGroup = Items.FirstOrDefault(Function(dg) Object.Equals(dg.ID, id))
        If item IsNot Nothing Then RemoveItem(Items.IndexOf(item))
    End Sub

#End Region

End Class
