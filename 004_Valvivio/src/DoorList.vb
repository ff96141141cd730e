Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The doors of an ACU, by number. A door is saved with its dual custody settings and the links
''' of the readers assigned to it.
''' </summary>
Public Class DoorList
    Inherits ChildList(Of Door)

    ''' <summary>
    ''' Set by Save(transaction, True): only the doors and their reader links are written.
    ''' </summary>
    Private _devicesOnly As Boolean

    Protected Friend Sub New(ByVal parent As ACU)
        MyBase.New(parent, DAL.Door.GetDoors(parent).ToList)
    End Sub

    Private Sub New(ByVal parent As ACU, ByVal items As IEnumerable(Of Door))
        MyBase.New(parent, items)
    End Sub

    ''' <summary>
    ''' The doors of a new panel, numbered 1 to count and named after their number.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ACU, ByVal count As Integer) As DoorList
        Dim list As New DoorList(parent, Enumerable.Empty(Of Door))
        For number As Integer = 1 To count
            list.Add(New Door(parent, String.Format("{0} # {1}", Utils.GetResource("Door"), number), number))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Writes the doors; with devicesOnly their dual custody settings are left out.
    ''' </summary>
    Friend Overloads Sub Save(ByVal transaction As DbTransaction, ByVal devicesOnly As Boolean)
        _devicesOnly = devicesOnly
        Try
            Save(transaction)
        Finally
            _devicesOnly = False
        End Try
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As Door, ByVal transaction As DbTransaction)
        item.Save(transaction)
        If Not _devicesOnly Then item.SaveDualCustody(transaction)
        If item._row.RowState <> DataRowState.Deleted Then item.AssignedReaders.Save(transaction)
    End Sub

    ''' <summary>
    ''' Puts back the unsaved reader links of the doors after the panel's rows were reloaded.
    ''' </summary>
    Friend Sub AddModifiedReaderListsToDatabase()
        For Each item As Door In Items
            If item.WasModified Then item.AssignedReaders.AddModifiedLinksToDatabase()
        Next
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.Door.Populate(CType(_parent, ACU).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return CachedRows("Door", "Panel_ID", CType(_parent, ACU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As Door
        Return New Door(row, CType(_parent, ACU))
    End Function

End Class
