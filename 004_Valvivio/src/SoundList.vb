Imports System.Data.Common

''' <summary>
''' The sounds of a site. Items removed from the list are deleted with the next Save; items added
''' unsaved leave again on RejectChanges.
''' </summary>
Public Class SoundList
    Inherits SiteItemList(Of Sound)

    Protected Friend Sub New(ByVal parentSite As Site)
        MyBase.New(parentSite, "Edit-Sounds")
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.Sound.Populate(_parent.ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function SiteRows() As IEnumerable(Of DataRow)
        Return DAL.Sound.SiteRows(_parent.ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As Sound
        Return New Sound(row, _parent)
    End Function

    Protected Overrides Function NewItem() As Sound
        Return New Sound(_parent)
    End Function

    Protected Overrides Sub SaveItem(ByVal item As Sound, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

End Class
