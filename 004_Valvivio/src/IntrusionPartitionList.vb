Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The partitions of an intrusion panel, by number.
''' </summary>
Public Class IntrusionPartitionList
    Inherits ChildList(Of IntrusionPartition)

    Protected Friend Sub New(ByVal parent As ICU)
        MyBase.New(parent, If(parent.IsNew, Enumerable.Empty(Of IntrusionPartition), DAL.IntrusionPartition.GetIntrusionPartitions(parent).ToList))
    End Sub

    Private Sub New(ByVal parent As ICU, ByVal items As IEnumerable(Of IntrusionPartition))
        MyBase.New(parent, items)
    End Sub

    ''' <summary>
    ''' The items of a new panel, numbered 1 to count.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ICU, ByVal count As Integer) As IntrusionPartitionList
        Dim list As New IntrusionPartitionList(parent, Enumerable.Empty(Of IntrusionPartition))
        For number As Integer = 1 To count
            list.Add(New IntrusionPartition(parent, number))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Marks every item deleted with its deleted panel.
    ''' </summary>
    Friend Sub Delete()
        DeleteAllItems()
    End Sub

    ''' <summary>
    ''' True when the database holds no armed partition of the panel.
    ''' </summary>
    Public ReadOnly Property AllPartitionsDisarmed() As Boolean
        Get
            Return DAL.IntrusionPartition.AllDisarmed(CType(_parent, ICU).ID)
        End Get
    End Property

    ''' <summary>
    ''' Reloads the panel's items, keeping the changes of modifiedIDs and of the item given by
    ''' keptID (Guid.Empty for none) when keepChanges is set.
    ''' </summary>
    Public Overloads Sub Refresh(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid), ByVal keptID As Guid)
        Dim ids As New List(Of Guid)
        If modifiedIDs IsNot Nothing Then ids.AddRange(modifiedIDs)
        If keptID <> Guid.Empty Then ids.Add(keptID)
        Refresh(keepChanges, ids)
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As IntrusionPartition, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.IntrusionPartition.Populate(CType(_parent, ICU).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return CachedRows("IntrusionPartition", "Panel_ID", CType(_parent, ICU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As IntrusionPartition
        Return New IntrusionPartition(row, CType(_parent, ICU))
    End Function

End Class
