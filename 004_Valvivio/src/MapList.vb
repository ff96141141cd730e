Imports System.Threading
Imports System.Security
Imports Valvivio.HelperClasses

''' <summary>
''' The maps of a site (Site.Maps). A created map is written by its own Save; a deleted one at
''' once. The list follows the site's rows of the Template table when refreshed.
''' </summary>
Public Class MapList
    Inherits MTObservableCollection(Of Map)

    Private _site As Site

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.Template.GetMaps(site).ToList)
        _site = site
        AddHandler DAL.Template.TemplateDeleted, AddressOf TemplateRemoved
    End Sub

    ''' <summary>
    ''' A new map of the site, listed at once and written by its Save. Needs Add-Maps.
    ''' </summary>
    Public Function Create() As Map
        If Not Thread.CurrentPrincipal.IsInRole("Add-Maps") Then Throw New SecurityException
        Dim map As New Map(_site)
        MyBase.InsertItem(Items.Count, map)
        Return map
    End Function

    ''' <summary>
    ''' Needs Delete-Maps. A map never saved is only dropped; a saved one is deleted from the
    ''' database at once.
    ''' </summary>
    Public Function Delete(ByVal map As Map) As Boolean
        If Not Thread.CurrentPrincipal.IsInRole("Delete-Maps") Then Throw New SecurityException
        If Not Items.Contains(map) Then Return False
        ' The map leaves the list first: once saved, its deleted row holds no ID to find it by.
        MyBase.Remove(map)
        If map.IsNew Then
            map.RejectChanges()
        Else
            map.Delete()
            Try
                map.Save()
            Catch
                map.RejectChanges()
                MyBase.InsertItem(Items.Count, map)
                Throw
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reloads the site's maps: maps gone from the database leave the list and new ones join it.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        Dim maxRowVersion As Long = DAL.Template.GetMaxRowVersion(_site.ID)
        Dim current As List(Of Map) = DAL.Template.GetMaps(_site).ToList
        For Each row As Map In current
            If Not Items.Any(Function(m) m.ID = row.ID) Then MyBase.InsertItem(Items.Count, row)
        Next
        For Each map As Map In Items.ToArray
            If map.IsNew OrElse current.Any(Function(m) m.ID = map.ID) Then
                If Not keepChanges Then map.RejectChanges()
                map.RefreshImages()
                map.CheckForChanges(maxRowVersion)
            Else
                MyBase.RemoveItem(Items.IndexOf(map))
            End If
        Next
    End Sub

    Private _deletedItems As New List(Of Map)

    ''' <summary>
    ''' Marks every map of the site deleted, with the site; they leave the database with the
    ''' site's row, and AcceptChanges or RejectChanges settle them.
    ''' </summary>
    Friend Sub Delete()
        For Each map As Map In Items.ToArray
            If map.IsNew Then
                map.RejectChanges()
            Else
                map.Delete()
                _deletedItems.Add(map)
            End If
        Next
        MyBase.ClearItems()
    End Sub

    Friend Sub AcceptChanges()
        For Each map As Map In _deletedItems
            map.AcceptChanges()
        Next
        _deletedItems.Clear()
    End Sub

    ''' <summary>
    ''' Drops every pending change: maps deleted with the site come back, unsaved maps leave and
    ''' edits are undone.
    ''' </summary>
    Public Sub RejectChanges()
        For Each map As Map In _deletedItems
            map.RejectChanges()
            MyBase.InsertItem(Items.Count, map)
        Next
        _deletedItems.Clear()
        For Each map As Map In Items.ToArray
            Dim wasNew As Boolean = map.IsNew
            map.RejectChanges()
            If wasNew Then MyBase.RemoveItem(Items.IndexOf(map))
        Next
    End Sub

    Private Sub TemplateRemoved(ByVal templateID As Guid, ByVal templateType As Type)
        If templateType IsNot GetType(Map) Then Return
        Dim map As Map = Items.FirstOrDefault(Function(m) m.ID = templateID)
        If map IsNot Nothing Then MyBase.RemoveItem(Items.IndexOf(map))
    End Sub

End Class
