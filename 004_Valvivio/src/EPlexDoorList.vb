Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The E-Plex doors (locks) of a door group, by number. IsWirelessChanged tells when a door is
''' switched between wireless and offline.
''' </summary>
Public Class EPlexDoorList
    Inherits ChildList(Of EPlexDoor)

    Public Event IsWirelessChanged(ByVal sender As Object)

    Protected Friend Sub New(ByVal parent As DoorGroup)
        ' A new door group has no stored rows, so it starts empty without querying the data layer.
        MyBase.New(parent, If(parent.IsNew, Enumerable.Empty(Of EPlexDoor), DAL.EPlexDoor.GetEPlexDoors(parent).ToList))
    End Sub

    ''' <summary>
    ''' Adds a new lock of the given model to the door group.
    ''' </summary>
    Public Function Create(ByVal lockType As Enums.EPlexLocks) As EPlexDoor
        Dim door As New EPlexDoor(CType(_parent, DoorGroup), lockType)
        Add(door)
        Return door
    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As EPlexDoor)
        MyBase.InsertItem(index, item)
        ' Each inserted door is watched, so a switch of its IsWireless property reaches the list's
        ' listeners.
        AddHandler item.PropertyChanged, AddressOf DoorPropertyChanged
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' The handler is detached before the base removal, while Items(index) still holds the
        ' door, so a removed door stops raising IsWirelessChanged.
        RemoveHandler Items(index).PropertyChanged, AddressOf DoorPropertyChanged
        MyBase.RemoveItem(index)
    End Sub

    Private Sub DoorPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Only IsWireless changes are passed on, and the sender is the door, not the list.
        If e.PropertyName = "IsWireless" Then RaiseEvent IsWirelessChanged(sender)
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As EPlexDoor, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        ' Reloads only this door group's rows; keepChanges and modifiedIDs go to the data layer
        ' unchanged.
        DAL.EPlexDoor.Populate(CType(_parent, DoorGroup).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        ' The cached EPlexDoor rows whose DoorGroup_ID matches this group's ID.
        Return CachedRows("EPlexDoor", "DoorGroup_ID", CType(_parent, DoorGroup).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As EPlexDoor
        Return New EPlexDoor(row, CType(_parent, DoorGroup))
    End Function

End Class
