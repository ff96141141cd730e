Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The IOCB rules of an ACU, one for each IOCB input.
''' </summary>
Public Class IOCBRuleList
    Inherits ChildList(Of IOCBRule)

    Protected Friend Sub New(ByVal parent As ACU)
        MyBase.New(parent, DAL.IOCBRule.GetIOCBRules(parent).ToList)
    End Sub

    Private Sub New(ByVal parent As ACU, ByVal items As IEnumerable(Of IOCBRule))
        MyBase.New(parent, items)
    End Sub

    ''' <summary>
    ''' The rules of a new panel: each IOCB input gets an unused rule pointing at the IOCB output
    ''' of the same number.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ACU, ByVal inputs As IOCBList, ByVal outputs As IOCBList) As IOCBRuleList
        Dim list As New IOCBRuleList(parent, Enumerable.Empty(Of IOCBRule))
        For Each primaryInput As IOCB In inputs
            Dim output As IOCB = outputs.FirstOrDefault(Function(o) o.Number = primaryInput.Number)
            If output IsNot Nothing Then list.Add(New IOCBRule(primaryInput, output))
        Next
        Return list
    End Function

    Protected Overrides Sub SaveItem(ByVal item As IOCBRule, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.IOCBRule.Populate(CType(_parent, ACU).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return CachedRows("IOCBRule", "Panel_ID", CType(_parent, ACU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As IOCBRule
        Return New IOCBRule(row, CType(_parent, ACU))
    End Function

End Class
