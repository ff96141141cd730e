Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The floor masks of a KONE elevator panel, one for each floor of its bank.
''' ChildPropertyChanged tells the panel that a mask was edited.
''' </summary>
Public Class KONEMaskList
    Inherits ChildList(Of KONEMask)

    Public Event ChildPropertyChanged(ByVal sender As Object)

    Protected Friend Sub New(ByVal parent As ECU)
        MyBase.New(parent, MasksOf(parent))
        AddHandler ItemChanged, AddressOf MaskChanged
    End Sub

    Private Shared Function MasksOf(ByVal parent As ECU) As IEnumerable(Of KONEMask)
        If parent.IsNew Then Return Enumerable.Empty(Of KONEMask)
        DAL.KONEMask.Populate(parent.ID)
        Return DAL.KONEMask.GetRows(parent.ID).Select(Function(row) New KONEMask(row, parent)).OrderBy(Function(m) m.FloorNumber).ToList
    End Function

    ''' <summary>
    ''' True when a mask was added, removed or edited since the last save.
    ''' </summary>
    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _addedItems.Count > 0 OrElse _deletedItems.Count > 0 OrElse Items.Any(Function(m) m.WasModified)
        End Get
    End Property

    Private Sub MaskChanged(ByVal sender As Object)
        RaiseEvent ChildPropertyChanged(sender)
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As KONEMask, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.KONEMask.Populate(CType(_parent, ECU).ID, keepChanges)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return DAL.KONEMask.GetRows(CType(_parent, ECU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As KONEMask
        Return New KONEMask(row, CType(_parent, ECU))
    End Function

End Class
