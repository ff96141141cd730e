Imports System.Data.Common

''' <summary>
''' The elevator access levels of a site: the time zone of each group at each floor. A bank's
''' floors get levels as they are added and lose them as they are removed.
''' </summary>
Public Class ElevatorGroupAccessLevelList
    Inherits GroupAccessLevelList(Of ElevatorGroupAccessLevel)

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    Friend Overrides ReadOnly Property Data As DAL.GroupAccessLevelTable
        Get
            Return DAL.ElevatorGroupAccessLevel.Data
        End Get
    End Property

    Protected Overrides Function CreateItem(ByVal row As DataRow) As ElevatorGroupAccessLevel
        Return New ElevatorGroupAccessLevel(row, _site)
    End Function

    Public Overloads Sub Refresh()
        Refresh(True)
    End Sub

#Region "A Bank's Levels"

    Private Shared Function FloorIDs(ByVal bank As Bank) As List(Of Guid)
        Return (From f As Floor In bank.Floors Select f.ID).ToList()
    End Function

    ''' <summary>
    ''' A level for every group of the site at each floor of a new bank.
    ''' </summary>
    Friend Sub CreateGroupAccessLevels(ByVal bank As Bank)
        AdditionalFloors(bank.Floors.ToList())
    End Sub

    ''' <summary>
    ''' Floors still in their bank get a level for every group that has none; floors taken out
    ''' of their bank lose theirs.
    ''' </summary>
    Friend Sub AdditionalFloors(ByVal floors As List(Of Floor))
        For Each floor As Floor In floors
            If floor.Parent IsNot Nothing AndAlso floor.Parent.Floors.Contains(floor) Then
                For Each group As Group In _site.Groups
                    If Not HasLevel(group.ID, floor.ID) Then Add(New ElevatorGroupAccessLevel(floor, group, _site))
                Next
            Else
                For Each item As ElevatorGroupAccessLevel In LevelsAt({floor.ID})
                    If Items.Contains(item) Then Remove(item)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the new levels of the bank's floors inside the transaction.
    ''' </summary>
    Friend Sub AddFloors(ByVal bank As Bank, ByVal transaction As DbTransaction)
        Dim levels As List(Of ElevatorGroupAccessLevel) = (From i In LevelsAt(FloorIDs(bank))
                                                          Where i._row.RowState = DataRowState.Detached OrElse i._row.RowState = DataRowState.Added).ToList()
        For Each item As ElevatorGroupAccessLevel In levels
            If item._row.RowState = DataRowState.Detached Then Data.Add(item._row)
        Next
        SaveLevels(levels, transaction)
    End Sub

    ''' <summary>
    ''' Removes the floors' levels in the database, inside the transaction, and from the list.
    ''' </summary>
    Friend Sub RemoveFloors(ByVal transaction As DbTransaction, ByVal floors As List(Of Floor))
        Dim ids As List(Of Guid) = (From f As Floor In floors Select f.ID).ToList()
        For Each id As Guid In ids
            Data.DeleteDeviceFromDatabase(id, transaction)
        Next
        ForgetLevelsAt(ids)
    End Sub

    Friend Overloads Sub AcceptChanges(ByVal bank As Bank)
        AcceptLevels((From i In LevelsAt(FloorIDs(bank)) Where _savedItems.Contains(i) OrElse _deletedItems.Contains(i)).ToList())
    End Sub

    Friend Overloads Sub RejectChanges(ByVal bank As Bank)
        RejectLevels(LevelsAt(FloorIDs(bank)))
    End Sub

#End Region

End Class
