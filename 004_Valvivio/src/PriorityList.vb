Imports System.Data.Common

''' <summary>
''' The priorities of a site. Items removed from the list are deleted with the next Save; items added
''' unsaved leave again on RejectChanges.
''' </summary>
Public Class PriorityList
    Inherits SiteItemList(Of Priority)

    Protected Friend Sub New(ByVal parentSite As Site)
        MyBase.New(parentSite, "Edit-Priorities")
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.Priority.Populate(_parent.ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function SiteRows() As IEnumerable(Of DataRow)
        Return DAL.Priority.SiteRows(_parent.ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As Priority
        Return New Priority(row, _parent)
    End Function

    Protected Overrides Function NewItem() As Priority
        Return New Priority(_parent)
    End Function

    Protected Overrides Sub SaveItem(ByVal item As Priority, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

End Class
