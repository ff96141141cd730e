Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The holidays of one site: its own holidays and the master holidays it takes up, each through
''' a SiteHoliday link. Kept in step with the database through the events of
''' DAL.JoinSiteHolidays; added and removed links are tracked until Save.
''' </summary>
Public Class SiteHolidayList
    Inherits MTObservableCollection(Of SiteHoliday)

#Region "Fields"

    Private _site As Site
    Private _addedItems As New List(Of SiteHoliday)
    Private _deletedItems As New List(Of SiteHoliday)
    Private _savedItems As New List(Of SiteHoliday)
    Private _packageRows As New List(Of DataRow)

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.JoinSiteHolidays.GetSiteHolidays(site))
        _site = site
        For Each item As SiteHoliday In Items
            AttachItem(item)
        Next
        AddHandler DAL.JoinSiteHolidays.HolidayAdded, AddressOf HolidayAdded
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _addedItems.Count > 0 OrElse _deletedItems.Count > 0 OrElse Items.Any(Function(h) h.WasModified)
        End Get
    End Property

#End Region

#Region "Collection Changes"

    ''' <summary>
    ''' Adds a new holiday of the site's own, with a default name, and returns its link.
    ''' </summary>
    Public Function Create() As SiteHoliday
        Dim item As New SiteHoliday(_site, New Holiday(False))
        Add(item)
        Return item
    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SiteHoliday)
        If _deletedItems.Contains(item) Then
            _deletedItems.Remove(item)
            item.RejectChanges()
        ElseIf Not _addedItems.Contains(item) Then
            _addedItems.Add(item)
        End If
        AttachItem(item)
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' A link never saved just leaves the list; a saved one is deleted on the next save, with the
    ''' holiday itself when it is the site's own.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As SiteHoliday = Items(index)
        If _addedItems.Contains(item) Then
            _addedItems.Remove(item)
        Else
            item.Delete()
            _deletedItems.Add(item)
        End If
        DetachItem(item)
        MyBase.RemoveItem(index)
    End Sub

#End Region

#Region "Queries"

    ''' <summary>
    ''' True when another holiday of the list falls on date d: a single or yearly holiday with that
    ''' date (a yearly one by day and month), or a patterned holiday whose next date is d.
    ''' </summary>
    Public Function DateExistsInList(ByVal holidayID As Guid, ByVal d As Date) As Boolean
        Return Items.Any(Function(sh) sh.Holiday IsNot Nothing AndAlso Not Object.Equals(sh.Holiday.ID, holidayID) AndAlso HolidayFallsOn(sh.Holiday, d))
    End Function

    ''' <summary>
    ''' True when another patterned holiday of the list has the same week, day and month.
    ''' </summary>
    Public Function PatternExistsInList(ByVal holidayID As Guid, ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean
        Return Items.Any(Function(sh) sh.Holiday IsNot Nothing AndAlso Not Object.Equals(sh.Holiday.ID, holidayID) AndAlso
                                      sh.Holiday.RecurrenceMode = Enums.HolidayRecurrenceMode.AnnuallyBasedOnPattern AndAlso
                                      sh.Holiday.RecurrenceWeek = week AndAlso CInt(sh.Holiday.RecurrenceDay) = day AndAlso sh.Holiday.RecurrenceMonth = month)
    End Function

    Private Shared Function HolidayFallsOn(ByVal holiday As Holiday, ByVal d As Date) As Boolean
        Select Case holiday.RecurrenceMode
            Case Enums.HolidayRecurrenceMode.Once
                Return holiday.HolidayDate.HasValue AndAlso holiday.HolidayDate.Value.Date = d.Date
            Case Enums.HolidayRecurrenceMode.Annually
                Return holiday.HolidayDate.HasValue AndAlso holiday.HolidayDate.Value.Month = d.Month AndAlso holiday.HolidayDate.Value.Day = d.Day
            Case Else
                Return holiday.CalculatedDate().Date = d.Date
        End Select
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the site's holiday changes in a transaction of their own. Throws
    ''' ValvivioDatabaseConnectionLostException when the database cannot be reached and
    ''' ValvivioConcurrencyException when a holiday was changed elsewhere meanwhile.
    ''' </summary>
    Public Sub Save()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Throw New ValvivioDatabaseConnectionLostException

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        AcceptChanges()
    End Sub

    ''' <summary>
    ''' Writes the removed, added and changed links, and the holiday package of the site's panels,
    ''' inside the transaction; the changes stay pending until AcceptChanges. Needs the Delete-,
    ''' Add- and Edit-Holidays roles for each kind.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _deletedItems.Count > 0 AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Delete-Holidays") Then Throw New Security.SecurityException
        If _addedItems.Count > 0 AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Add-Holidays") Then Throw New Security.SecurityException

        _savedItems.Clear()
        ' Package rows of an earlier save that was rolled back leave the cache.
        For Each row As DataRow In _packageRows
            DAL.ServerPackage.RejectChanges(row)
        Next
        _packageRows.Clear()
        For Each item As SiteHoliday In _deletedItems
            item.Save(transaction)
            _savedItems.Add(item)
        Next
        For Each item As SiteHoliday In Items
            If _addedItems.Contains(item) OrElse item.WasModified Then
                If Not _addedItems.Contains(item) AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Holidays") Then Throw New Security.SecurityException
                item.Save(transaction)
                _savedItems.Add(item)
            End If
        Next

        ' Whenever a link was written, the site's panels are sent the whole holiday table again.
        If _savedItems.Count > 0 Then
            For Each row As DataRow In Comms.CreateHolidayPackageRows(_site)
                DAL.ServerPackage.Add(row)
                DAL.ServerPackage.Save(row, transaction)
                _packageRows.Add(row)
            Next
        End If
    End Sub

    Friend Sub AcceptChanges()
        For Each item As SiteHoliday In _savedItems
            item.AcceptChanges()
        Next
        For Each row As DataRow In _packageRows
            DAL.ServerPackage.AcceptChanges(row)
        Next
        _packageRows.Clear()
        _savedItems.Clear()
        _addedItems.Clear()
        _deletedItems.Clear()
    End Sub

    ''' <summary>
    ''' Drops every pending change: added links leave, removed ones come back, edits are undone.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item As SiteHoliday In _addedItems.ToArray()
            DetachItem(item)
            Items.Remove(item)
            item.RejectChanges()
        Next
        For Each item As SiteHoliday In _deletedItems
            item.RejectChanges()
            AttachItem(item)
            Items.Add(item)
        Next
        For Each row As DataRow In _packageRows
            DAL.ServerPackage.RejectChanges(row)
        Next
        _packageRows.Clear()
        _addedItems.Clear()
        _deletedItems.Clear()
        _savedItems.Clear()
        For Each item As SiteHoliday In Items
            If item.WasModified Then item.RejectChanges()
        Next
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

    ''' <summary>
    ''' The site is being deleted: all its links go with it.
    ''' </summary>
    Friend Sub Delete()
        For Each item As SiteHoliday In Items
            If Not _addedItems.Contains(item) Then
                item.Delete()
                _deletedItems.Add(item)
            End If
        Next
        _addedItems.Clear()
        Items.Clear()
    End Sub

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim valid As Boolean = True
        For Each item As SiteHoliday In Items
            If _addedItems.Contains(item) OrElse item.WasModified Then valid = item.Validate(validationErrors) And valid
        Next
        Return valid
    End Function

#End Region

#Region "Refresh"

    ''' <summary>
    ''' Reloads the site's links; links gone from the database leave the list through the
    ''' SiteHolidayDeleted events, new ones join it through HolidayAdded. Without keepChanges the
    ''' pending changes are dropped first.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If Not keepChanges Then RejectChanges()

        Dim maxRowVersion As Long = DAL.JoinSiteHolidays.GetMaxRowVersion(_site.ID)
        Dim holidayMaxRowVersion As Long = DAL.Holiday.GetMaxRowVersion(_site.ID)
        DAL.Holiday.Populate(_site, keepChanges, (From sh As SiteHoliday In Items Where sh.WasModified Select sh.Holiday.ID).ToList())
        DAL.JoinSiteHolidays.Populate(_site, keepChanges, (From sh As SiteHoliday In Items Where sh.WasModified Select sh.Holiday.ID).ToList())

        For Each item As SiteHoliday In Items.ToArray()
            item.CheckForChanges(maxRowVersion)
            item.CheckForHolidayChanges(holidayMaxRowVersion)
        Next
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub AttachItem(ByVal item As SiteHoliday)
        RemoveHandler item.SiteHolidayRejected, AddressOf ItemLeft
        RemoveHandler item.SiteHolidayDeleted, AddressOf ItemLeft
        AddHandler item.SiteHolidayRejected, AddressOf ItemLeft
        AddHandler item.SiteHolidayDeleted, AddressOf ItemLeft
    End Sub

    Private Sub DetachItem(ByVal item As SiteHoliday)
        RemoveHandler item.SiteHolidayRejected, AddressOf ItemLeft
        RemoveHandler item.SiteHolidayDeleted, AddressOf ItemLeft
    End Sub

    ''' <summary>
    ''' A link rejected after being added, or deleted in the database, leaves the list untracked.
    ''' </summary>
    Private Sub ItemLeft(ByVal item As SiteHoliday)
        _addedItems.Remove(item)
        Dim index As Integer = Items.IndexOf(item)
        If index >= 0 Then
            DetachItem(item)
            MyBase.RemoveItem(index)
        End If
    End Sub

    ''' <summary>
    ''' A link of this site found new in the database joins the list.
    ''' </summary>
    Private Sub HolidayAdded(ByVal holidayRow As DataRow, ByVal joinRow As DataRow, ByVal siteID As Guid)
        If Not Object.Equals(siteID, _site.ID) Then Return
        Dim holidayID As Guid = CType(holidayRow("ID"), Guid)
        If Items.Any(Function(sh) Object.Equals(sh.Holiday.ID, holidayID)) Then Return

        Dim holiday As Holiday
        If CBool(holidayRow("IsMaster")) Then
            holiday = ApplicationSettings.MasterHolidays.FirstOrDefault(Function(h) Object.Equals(h.ID, holidayID))
            If holiday Is Nothing Then Return
        Else
            holiday = New Holiday(holidayRow)
        End If

        Dim localJoinRow As DataRow = DAL.JoinSiteHolidays.Find(_site.ID, holidayID)
        Dim item As New SiteHoliday(If(localJoinRow, joinRow), _site, holiday)
        AttachItem(item)
        MyBase.InsertItem(Items.Count, item)
    End Sub

#End Region

End Class
