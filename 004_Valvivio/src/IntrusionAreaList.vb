Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The areas of a DMP intrusion panel, by number.
''' </summary>
Public Class IntrusionAreaList
    Inherits ChildList(Of IntrusionArea)

    Protected Friend Sub New(ByVal parent As ICU)
        MyBase.New(parent, If(parent.IsNew, Enumerable.Empty(Of IntrusionArea), DAL.IntrusionArea.GetIntrusionAreas(parent).ToList))
    End Sub

    Private Sub New(ByVal parent As ICU, ByVal items As IEnumerable(Of IntrusionArea))
        MyBase.New(parent, items)
    End Sub

    ''' <summary>
    ''' The items of a new panel, numbered 1 to count.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ICU, ByVal count As Integer) As IntrusionAreaList
        Dim list As New IntrusionAreaList(parent, Enumerable.Empty(Of IntrusionArea))
        For number As Integer = 1 To count
            list.Add(New IntrusionArea(parent, number))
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
    ''' Reloads the panel's items, keeping the changes of modifiedIDs and of the item given by
    ''' keptID (Guid.Empty for none) when keepChanges is set.
    ''' </summary>
    Public Overloads Sub Refresh(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid), ByVal keptID As Guid)
        Dim ids As New List(Of Guid)
        If modifiedIDs IsNot Nothing Then ids.AddRange(modifiedIDs)
        If keptID <> Guid.Empty Then ids.Add(keptID)
        Refresh(keepChanges, ids)
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As IntrusionArea, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.IntrusionArea.Populate(CType(_parent, ICU).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return CachedRows("IntrusionArea", "Panel_ID", CType(_parent, ICU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As IntrusionArea
        Return New IntrusionArea(row, CType(_parent, ICU))
    End Function

End Class
