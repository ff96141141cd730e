''' <summary>
''' The E-Plex access levels of a site: the time zone of each group at each E-Plex door. A new
''' door gets a level for every group; a deleted door loses them.
''' </summary>
Public Class EPlexGroupAccessLevelList
    Inherits GroupAccessLevelList(Of EPlexGroupAccessLevel)

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    Friend Overrides ReadOnly Property Data As DAL.GroupAccessLevelTable
        Get
            Return DAL.EPlexGroupAccessLevel.Data
        End Get
    End Property

    Protected Overrides Function CreateItem(ByVal row As DataRow) As EPlexGroupAccessLevel
        Return New EPlexGroupAccessLevel(row, _site)
    End Function

#Region "A Door's Levels"

    Private Shared Function DoorIDs(ByVal doorGroup As DoorGroup) As List(Of Guid)
        Return (From d As EPlexDoor In doorGroup.AssignedDoors Select d.ID).ToList()
    End Function

    ''' <summary>
    ''' A level for every group of the site at a new door.
    ''' </summary>
    Friend Sub CreateGroupAccessLevels(ByVal door As EPlexDoor)
        For Each group As Group In _site.Groups
            If Not HasLevel(group.ID, door.ID) Then Add(New EPlexGroupAccessLevel(door, group, _site))
        Next
    End Sub

    ''' <summary>
    ''' Marks the door's levels deleted; the rows are returned for the door to accept once it is
    ''' saved.
    ''' </summary>
    Friend Overloads Function Delete(ByVal door As EPlexDoor) As List(Of DataRow)
        Return DeleteLevelsAt({door.ID})
    End Function

    Friend Overloads Sub RejectChanges(ByVal door As EPlexDoor)
        RejectLevels(LevelsAt({door.ID}))
    End Sub

    ''' <summary>
    ''' Accepts the levels of the door group's doors saved with it.
    ''' </summary>
    Friend Overloads Sub AcceptChanges(ByVal doorGroup As DoorGroup)
        AcceptLevels(LevelsAt(DoorIDs(doorGroup)))
    End Sub

    Friend Overloads Sub Refresh(ByVal doorGroup As DoorGroup, ByVal keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
    End Sub

#End Region

End Class
