Imports System.Data.Common

''' <summary>
''' The door access levels of a site: the time zone of each group at each reader. A panel's
''' levels are made in the database when the panel is saved new (NewDGALSave), and go with it.
''' </summary>
Public Class DoorGroupAccessLevelList
    Inherits GroupAccessLevelList(Of DoorGroupAccessLevel)

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    Friend Overrides ReadOnly Property Data As DAL.GroupAccessLevelTable
        Get
            Return DAL.DoorGroupAccessLevel.Data
        End Get
    End Property

    Protected Overrides Function CreateItem(ByVal row As DataRow) As DoorGroupAccessLevel
        Return New DoorGroupAccessLevel(row, _site)
    End Function

#Region "Saving"

    ''' <summary>
    ''' Writes the changed levels and their system log entries inside the transaction.
    ''' </summary>
    Friend Overrides Sub Save(ByVal transaction As DbTransaction)
        Dim levels As List(Of DoorGroupAccessLevel) = (From i In _deletedItems.Concat(Items) Where i.WasModified).ToList()
        For Each item As DoorGroupAccessLevel In levels
            item.SystemLogging(transaction)
        Next
        SaveLevels(levels, transaction)
    End Sub

    Friend Overrides Sub AcceptChanges()
        For Each item As DoorGroupAccessLevel In _savedItems
            item.SystemLoggingAccept()
        Next
        MyBase.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Gives every group of the site access at each reader of a panel saved new, in the site's
    ''' default time zone, inside the transaction.
    ''' </summary>
    Friend Shared Sub NewDGALSave(ByVal acu As ACU, ByVal transaction As DbTransaction)
        Dim site As Site = DirectCast(acu.Parent, Site)
        DAL.DoorGroupAccessLevel.InsertPanelAccessLevels(site.ID, acu.ID, site.DefaultTimeZone.ID, transaction)
    End Sub

#End Region

#Region "A Panel's Levels"

    Private Shared Function ReaderIDs(ByVal panel As ACU) As List(Of Guid)
        Return (From r As Reader In panel.Readers Select r.ID).ToList()
    End Function

    ''' <summary>
    ''' Marks the panel's levels deleted; the rows are returned for the panel to accept once it
    ''' is saved.
    ''' </summary>
    Friend Overloads Function Delete(ByVal panel As ACU) As List(Of DataRow)
        Return DeleteLevelsAt(ReaderIDs(panel))
    End Function

    ''' <summary>
    ''' Removes the panel's levels in the database, inside the transaction, and from the list.
    ''' </summary>
    Friend Overloads Sub Delete(ByVal panel As ACU, ByVal transaction As DbTransaction)
        Dim ids As List(Of Guid) = ReaderIDs(panel)
        For Each id As Guid In ids
            Data.DeleteDeviceFromDatabase(id, transaction)
        Next
        ForgetLevelsAt(ids)
    End Sub

    Friend Overloads Sub AcceptChanges(ByVal panel As ACU)
        AcceptLevels(LevelsAt(ReaderIDs(panel)))
    End Sub

    Friend Overloads Sub RejectChanges(ByVal panel As ACU)
        For Each item As DoorGroupAccessLevel In LevelsAt(ReaderIDs(panel))
            item.SystemLoggingReject()
        Next
        RejectLevels(LevelsAt(ReaderIDs(panel)))
    End Sub

    Friend Overloads Sub Refresh(ByVal panel As ACU, ByVal keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
    End Sub

    ''' <summary>
    ''' After the panel was refreshed, its levels that a refresh had added anew (edited here,
    ''' deleted in the database) are dropped.
    ''' </summary>
    Friend Sub ResetModifiedRowsThatWereDeleted(ByVal panel As ACU)
        Dim ids As New HashSet(Of Guid)(ReaderIDs(panel))
        For Each row As DataRow In _readdedRows.ToArray()
            If row.RowState = DataRowState.Detached OrElse ids.Contains(Data.DeviceID(row)) Then
                Dim item As DoorGroupAccessLevel = Items.FirstOrDefault(Function(i) i._row Is row)
                DAL.Common.RejectChanges(row)
                If item IsNot Nothing Then MyBase.RemoveItem(Items.IndexOf(item))
                _readdedRows.Remove(row)
            End If
        Next
    End Sub

#End Region

End Class
