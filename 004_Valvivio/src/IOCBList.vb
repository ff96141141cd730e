Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The IOCB inputs or the IOCB outputs of an ACU, by number: 16 on each of its four IOCB cards.
''' </summary>
Public Class IOCBList
    Inherits ChildList(Of IOCB)

    Private Const IOCBsPerPanel As Integer = 64

    Private ReadOnly _type As Enums.IOCBType

    Protected Friend Sub New(ByVal parent As ACU, ByVal type As Enums.IOCBType)
        MyBase.New(parent, DAL.IOCB.GetIOCBs(parent, type).ToList)
        _type = type
    End Sub

    Private Sub New(ByVal parent As ACU, ByVal type As Enums.IOCBType, ByVal items As IEnumerable(Of IOCB))
        MyBase.New(parent, items)
        _type = type
    End Sub

    ''' <summary>
    ''' The IOCB inputs or outputs of a new panel, numbered 1 to 64.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ACU, ByVal type As Enums.IOCBType) As IOCBList
        Dim list As New IOCBList(parent, type, Enumerable.Empty(Of IOCB))
        For number As Integer = 1 To IOCBsPerPanel
            list.Add(New IOCB(parent, type, number))
        Next
        Return list
    End Function

    Protected Overrides Sub SaveItem(ByVal item As IOCB, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.IOCB.Populate(CType(_parent, ACU).ID, _type, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return CachedRows("IOCB", "Panel_ID", CType(_parent, ACU).ID).Where(Function(r) CInt(r("Type")) = _type)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As IOCB
        Return New IOCB(row, CType(_parent, ACU))
    End Function

End Class
