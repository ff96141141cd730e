Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The global IO rules of an ACU. The panel holds 16 at most: each takes 5 of the 80 bytes of its
''' rule table.
''' </summary>
Public Class IORuleList
    Inherits ChildList(Of IORule)

    Friend Const MaxIORules As Integer = 16

    Protected Friend Sub New(ByVal parent As ACU)
        MyBase.New(parent, If(parent.IsNew, Enumerable.Empty(Of IORule), DAL.IORule.GetIORules(parent)))
    End Sub

    ''' <summary>
    ''' Adds a new rule to the panel; with 16 rules already there it throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Function Create() As IORule
        If Count >= MaxIORules Then Throw New ArgumentOutOfRangeException(Nothing, GetDataValidationResource("ReachedMaxIORules"))
        Dim rule As New IORule(CType(_parent, ACU))
        Add(rule)
        Return rule
    End Function

    Protected Overrides Sub SaveItem(ByVal item As IORule, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.IORule.Populate(CType(_parent, ACU).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return CachedRows("IORule", "Panel_ID", CType(_parent, ACU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As IORule
        Return New IORule(row, CType(_parent, ACU))
    End Function

End Class
