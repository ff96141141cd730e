Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The zones of an intrusion panel, by number.
''' </summary>
Public Class IntrusionZoneList
    Inherits ChildList(Of IntrusionZone)

    Protected Friend Sub New(ByVal parent As ICU)
        ' A new panel starts empty without a query. Otherwise its zones come from the DAL and are
        ' materialised once with ToList.
        MyBase.New(parent, If(parent.IsNew, Enumerable.Empty(Of IntrusionZone), DAL.IntrusionZone.GetIntrusionZones(parent).ToList))
    End Sub

    ''' <summary>
    ''' Lets Create start from an empty list and add numbered zones itself.
    ''' </summary>
    Private Sub New(ByVal parent As ICU, ByVal items As IEnumerable(Of IntrusionZone))
        MyBase.New(parent, items)
    End Sub

    ''' <summary>
    ''' The items of a new panel, numbered 1 to count.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ICU, ByVal count As Integer) As IntrusionZoneList
        Dim list As New IntrusionZoneList(parent, Enumerable.Empty(Of IntrusionZone))
        ' A count of 0 or less leaves the list empty; a count of 4 gives zones 1 to 4, with only
        ' zone 1 active.
        For number As Integer = 1 To count
            list.Add(New IntrusionZone(parent, number))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Marks every item deleted with its deleted panel.
    ''' </summary>
    Friend Sub Delete()
        DeleteAllItems()
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As IntrusionZone, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        ' Reloads this panel's zone rows, passing keepChanges and the IDs of modified zones on to
        ' the DAL.
        DAL.IntrusionZone.Populate(CType(_parent, ICU).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        ' The current items are the cached IntrusionZone rows whose Panel_ID matches this panel's
        ' ID.
        Return CachedRows("IntrusionZone", "Panel_ID", CType(_parent, ICU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As IntrusionZone
        Return New IntrusionZone(row, CType(_parent, ICU))
    End Function

End Class
