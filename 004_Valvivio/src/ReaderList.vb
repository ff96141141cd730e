Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' A list of readers. The readers of an ACU or ECU belong to it: adding, removing and saving
''' writes the readers themselves. The other lists link readers of the site's panels to their
''' owner through a link row each: the readers assigned to a door, the alarm watch readers and the
''' total-people-by-hour readers of a site, the first-person-in readers of a site's schedule.
''' Adding or removing such a reader adds or deletes its link, written with Save.
''' </summary>
Public Class ReaderList
    Inherits ChildList(Of Reader)

    Private Enum ListKind
        Panel
        Door
        AlarmWatch
        FirstPersonIn
        TotalPeopleByHour
    End Enum

    Private ReadOnly _kind As ListKind
    Private ReadOnly _site As Site
    Private _name As String

    ''' <summary>
    ''' The changes of a first-person-in list are recorded in its schedule's change list.
    ''' </summary>
    Friend _propertyHistory As New PropertyHistoryList

#Region "Constructors"

    ''' <summary>
    ''' The readers of an ACU or an ECU.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Panel)
        MyBase.New(parent, PanelReaders(parent))
        _kind = ListKind.Panel
    End Sub

    ''' <summary>
    ''' The readers assigned to a door.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Door)
        MyBase.New(parent, DAL.JoinDoorReaders.GetDoorReaders(parent).ToList)
        _kind = ListKind.Door
    End Sub

    ''' <summary>
    ''' The readers of the site's alarm watch.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Site)
        Me.New(parent, Enums.ReadersParentType.AlarmWatchReport)
    End Sub

    ''' <summary>
    ''' The readers of the site's alarm watch or of its total-people-by-hour report.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Site, ByVal parentType As Enums.ReadersParentType)
        MyBase.New(parent, If(parentType = Enums.ReadersParentType.TotalPeopleByHourReport,
                              DAL.JoinTotalPeopleByHourReportReaders.GetReaders(parent).ToList,
                              DAL.JoinAlarmWatchReaders.GetAlarmWatchReaders(parent).ToList))
        _site = parent
        _kind = If(parentType = Enums.ReadersParentType.TotalPeopleByHourReport, ListKind.TotalPeopleByHour, ListKind.AlarmWatch)
    End Sub

    ''' <summary>
    ''' The first-person-in readers of a site's schedule.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As TimeZoneSettingsBySite, ByVal site As Site)
        MyBase.New(parent, DAL.JoinFirstPersonIn.GetFirstPersonInReaders(parent.TimeZone.ID, site).ToList)
        _site = site
        _kind = ListKind.FirstPersonIn
    End Sub

    Private Sub New(ByVal parent As Panel, ByVal items As IEnumerable(Of Reader))
        MyBase.New(parent, items)
        _kind = ListKind.Panel
    End Sub

    Private Shared Function PanelReaders(ByVal parent As Panel) As IEnumerable(Of Reader)
        DAL.Reader.Populate(parent.ID)
        Return DAL.Reader.GetReaderRows(parent.ID).Select(Function(row) New Reader(row, parent)).ToList
    End Function

    ''' <summary>
    ''' The readers of a new ACU, one for each of its doors, assigned to it.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ACU, ByVal doors As DoorList) As ReaderList
        Dim list As New ReaderList(parent, Enumerable.Empty(Of Reader))
        Dim number As Integer = 1
        For Each door As Door In doors
            Dim reader As New Reader(parent, door, number)
            list.Add(reader)
            DAL.JoinDoorReaders.Create(door.ID, reader.ID)
            number += 1
        Next
        Return list
    End Function

    ''' <summary>
    ''' The readers of a new ECU, numbered 1 to count.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ECU, ByVal count As Integer) As ReaderList
        Dim list As New ReaderList(parent, Enumerable.Empty(Of Reader))
        For number As Integer = 1 To count
            list.Add(New Reader(parent, number))
        Next
        Return list
    End Function

#End Region

    ''' <summary>
    ''' A name for the list in the change log, such as "First Person In".
    ''' </summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

#Region "Links"

    Private ReadOnly Property OwnerID() As Guid
        Get
            Select Case _kind
                Case ListKind.FirstPersonIn : Return CType(_parent, TimeZoneSettingsBySite).TimeZone.ID
                Case ListKind.AlarmWatch, ListKind.TotalPeopleByHour : Return _site.ID
                Case Else : Return CType(_parent, UniqueBase).ID
            End Select
        End Get
    End Property

    Private Function FindLink(ByVal readerID As Guid) As DataRow
        Select Case _kind
            Case ListKind.Door : Return DAL.JoinDoorReaders.Find(OwnerID, readerID)
            Case ListKind.AlarmWatch : Return DAL.JoinAlarmWatchReaders.Find(OwnerID, readerID)
            Case ListKind.FirstPersonIn : Return DAL.JoinFirstPersonIn.Find(OwnerID, readerID)
            Case Else : Return DAL.JoinTotalPeopleByHourReportReaders.Find(OwnerID, readerID)
        End Select
    End Function

    Private Sub CreateLink(ByVal readerID As Guid)
        Select Case _kind
            Case ListKind.Door : DAL.JoinDoorReaders.Create(OwnerID, readerID)
            Case ListKind.AlarmWatch : DAL.JoinAlarmWatchReaders.Create(OwnerID, readerID)
            Case ListKind.FirstPersonIn
                Dim row As DataRow = DAL.JoinFirstPersonIn.Find(OwnerID, readerID)
                If row Is Nothing Then DAL.JoinFirstPersonIn.Add(DAL.JoinFirstPersonIn.Create(OwnerID, readerID))
            Case Else : DAL.JoinTotalPeopleByHourReportReaders.Create(OwnerID, readerID)
        End Select
    End Sub

    ''' <summary>
    ''' The owner's link rows with changes not yet saved, deleted ones included.
    ''' </summary>
    Private Function ChangedLinks() As DataRow()
        Dim tableName As String, ownerColumn As String
        Select Case _kind
            Case ListKind.Door : tableName = "DoorReaders" : ownerColumn = "Door_ID"
            Case ListKind.AlarmWatch : tableName = "AlarmWatchReaders" : ownerColumn = "Site_ID"
            Case ListKind.FirstPersonIn : tableName = "FirstPersonIn" : ownerColumn = "TimeZone_ID"
            Case Else : tableName = "TotalPeopleByHourReportReaders" : ownerColumn = "Site_ID"
        End Select
        Dim owner As Guid = OwnerID
        Return DAL.Common.ds.Tables(tableName).AsEnumerable().Where(
            Function(r) r.RowState <> DataRowState.Unchanged AndAlso
                        Object.Equals(r(ownerColumn, If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), owner)).ToArray
    End Function

    Private Sub SaveLinks(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Select Case _kind
            Case ListKind.Door : DAL.JoinDoorReaders.Save(rows, transaction)
            Case ListKind.AlarmWatch : DAL.JoinAlarmWatchReaders.Save(rows, transaction)
            Case ListKind.FirstPersonIn : DAL.JoinFirstPersonIn.Save(rows, transaction)
            Case Else : DAL.JoinTotalPeopleByHourReportReaders.Save(rows, transaction)
        End Select
    End Sub

    ''' <summary>
    ''' Moves a reader of this door to another door of the panel.
    ''' </summary>
    Friend Sub ReassignReader(ByVal reader As Reader, ByVal newDoor As Door)
        Remove(reader)
        If newDoor IsNot Nothing Then
            newDoor.AssignedReaders.Add(reader)
            reader.ParentDoor = newDoor
        End If
    End Sub

    ''' <summary>
    ''' Puts back into the table the unsaved links of this door that a reload of the panel took
    ''' out of it.
    ''' </summary>
    Friend Sub AddModifiedLinksToDatabase()
        If _kind <> ListKind.Door Then Return
        For Each reader As Reader In Items
            If FindLink(reader.ID) Is Nothing Then CreateLink(reader.ID)
        Next
    End Sub

#End Region

#Region "List changes"

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Reader)
        MyBase.InsertItem(index, item)
        If _kind = ListKind.Panel OrElse _isRefreshing Then Return
        Dim link As DataRow = FindLink(item.ID)
        If link Is Nothing Then
            CreateLink(item.ID)
        ElseIf link.RowState = DataRowState.Deleted Then
            link.RejectChanges()
        End If
        If _kind = ListKind.FirstPersonIn Then _propertyHistory.Add(Name, item.Name, Me, False, "", True, Nothing)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        If _kind = ListKind.Panel OrElse _isRefreshing Then
            MyBase.RemoveItem(index)
            Return
        End If
        Dim item As Reader = Items(index)
        _isRefreshing = True
        MyBase.RemoveItem(index)
        _isRefreshing = False
        _addedItems.Remove(item)
        If _kind = ListKind.FirstPersonIn Then _propertyHistory.Add(Name, item.Name, Me, False, "", True, Nothing)
        Dim link As DataRow = FindLink(item.ID)
        If link IsNot Nothing Then DAL.Common.DeleteRow(link)
    End Sub

    ''' <summary>
    ''' A panel's readers are deleted; the links of the other lists are.
    ''' </summary>
    Friend Overrides Sub DeleteAllItems()
        If _kind = ListKind.Panel Then
            MyBase.DeleteAllItems()
            Return
        End If
        For Each item As Reader In Items.ToList
            Remove(item)
        Next
    End Sub

#End Region

#Region "Saving"

    Friend Overrides Sub Save(ByVal transaction As DbTransaction)
        If _kind = ListKind.Panel Then
            MyBase.Save(transaction)
        Else
            Dim rows() As DataRow = ChangedLinks()
            If rows.Length > 0 Then SaveLinks(rows, transaction)
        End If
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As Reader, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Friend Overrides Sub AcceptChanges()
        If _kind = ListKind.Panel Then
            MyBase.AcceptChanges()
        Else
            DAL.Common.AcceptChanges(ChangedLinks())
            _addedItems.Clear()
            _deletedItems.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Drops the unsaved links and reloads the list from those left.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If _kind = ListKind.Panel Then
            MyBase.RejectChanges()
            Return
        End If
        For Each row As DataRow In ChangedLinks()
            DAL.Common.RejectChanges(row)
        Next
        _addedItems.Clear()
        _deletedItems.Clear()
        LoadLinkedReaders()
    End Sub

#End Region

#Region "Refreshing"

    Public Overrides Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If _kind = ListKind.Panel Then
            MyBase.Refresh(keepChanges, modifiedIDs)
            Return
        End If
        Dim wasModified As Boolean = modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0
        Select Case _kind
            Case ListKind.Door : DAL.JoinDoorReaders.Populate(CType(_parent, Door), keepChanges, wasModified)
            Case ListKind.AlarmWatch : DAL.JoinAlarmWatchReaders.Populate(OwnerID, keepChanges, wasModified)
            Case ListKind.FirstPersonIn : DAL.JoinFirstPersonIn.Populate(OwnerID, keepChanges, wasModified)
            Case Else : DAL.JoinTotalPeopleByHourReportReaders.Populate(OwnerID, keepChanges, wasModified)
        End Select
        LoadLinkedReaders()
    End Sub

    ''' <summary>
    ''' Makes the list hold the linked readers as the link rows now stand.
    ''' </summary>
    Private Sub LoadLinkedReaders()
        Dim linked As List(Of Reader)
        Select Case _kind
            Case ListKind.Door : linked = DAL.JoinDoorReaders.GetDoorReaders(CType(_parent, Door)).ToList
            Case ListKind.AlarmWatch : linked = DAL.JoinAlarmWatchReaders.GetAlarmWatchReaders(_site).ToList
            Case ListKind.FirstPersonIn : linked = DAL.JoinFirstPersonIn.GetFirstPersonInReaders(OwnerID, _site).ToList
            Case Else : linked = DAL.JoinTotalPeopleByHourReportReaders.GetReaders(_site).ToList
        End Select
        For Each item As Reader In Items.ToList
            If Not linked.Contains(item) Then RemoveWithoutTracking(item)
        Next
        For Each item As Reader In linked
            If Not Contains(item) Then AddWithoutTracking(item)
        Next
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.Reader.Populate(CType(_parent, Panel).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return DAL.Reader.GetReaderRows(CType(_parent, Panel).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As Reader
        Return New Reader(row, CType(_parent, Panel))
    End Function

#End Region

End Class
