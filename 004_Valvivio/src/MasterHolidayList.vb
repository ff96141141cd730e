Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The master holiday library (ApplicationSettings.MasterHolidays). Added and removed holidays
''' are tracked until Save writes them, with the holidays' own edits, in one transaction.
''' </summary>
Public Class MasterHolidayList
    Inherits MTObservableCollection(Of MasterHoliday)

#Region "Fields"

    Private _addedItems As New List(Of MasterHoliday)
    Private _deletedItems As New List(Of MasterHoliday)
    Private _savedItems As New List(Of MasterHoliday)

#End Region

#Region "Constructors"

    Protected Friend Sub New()
        MyBase.New(DAL.Holiday.GetMasterHolidays())
        For Each item As MasterHoliday In Items
            AddHandler item.HolidayRejected, AddressOf HolidayRejected
        Next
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
    ''' Needs the Add-Holidays role. A holiday removed since the last save comes back as it was.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As MasterHoliday)
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Add-Holidays") Then Throw New Security.SecurityException
        If _deletedItems.Contains(item) Then
            _deletedItems.Remove(item)
            item.RejectChanges()
        Else
            _addedItems.Add(item)
        End If
        AddHandler item.HolidayRejected, AddressOf HolidayRejected
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' Needs the Delete-Holidays role. A holiday never saved just leaves the list; a saved one is
    ''' deleted on the next save, and its sites lose it with it.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Delete-Holidays") Then Throw New Security.SecurityException
        Dim item As MasterHoliday = Items(index)
        If _addedItems.Contains(item) Then
            _addedItems.Remove(item)
        Else
            item.Delete()
            _deletedItems.Add(item)
        End If
        MyBase.RemoveItem(index)
    End Sub

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the library's changes in a transaction of its own and marks the E-Plex doors of the
    ''' sites that use a changed holiday for upload. Throws
    ''' ValvivioDatabaseConnectionLostException when the database cannot be reached and
    ''' ValvivioConcurrencyException when a holiday was changed elsewhere meanwhile.
    ''' </summary>
    Public Sub Save()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Throw New ValvivioDatabaseConnectionLostException
        If (_addedItems.Count > 0 OrElse Items.Any(Function(h) h.WasModified)) AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Holidays") AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Add-Holidays") Then
            Throw New Security.SecurityException
        End If

        _savedItems.Clear()

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    For Each item As MasterHoliday In _deletedItems
                        item.Save(transaction)
                        _savedItems.Add(item)
                    Next
                    For Each item As MasterHoliday In Items
                        If item.WasModified Then
                            item.PreSave()
                            item.Save(transaction)
                            _savedItems.Add(item)
                        End If
                    Next
                    DAL.DeviceStatus.MarkEPlexDoorsDirty(transaction, _savedItems.ToList())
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

    Friend Sub AcceptChanges()
        For Each item As MasterHoliday In _savedItems
            item.AcceptChanges()
        Next
        _savedItems.Clear()
        _addedItems.Clear()
        _deletedItems.Clear()
    End Sub

    ''' <summary>
    ''' Drops every pending change: added holidays leave, removed ones come back, edits are undone.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item As MasterHoliday In _addedItems.ToArray()
            Items.Remove(item)
            item.RejectChanges()
        Next
        For Each item As MasterHoliday In _deletedItems
            item.RejectChanges()
            Items.Add(item)
        Next
        _addedItems.Clear()
        _deletedItems.Clear()
        For Each item As MasterHoliday In Items
            item.RejectChanges()
        Next
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim valid As Boolean = True
        For Each item As MasterHoliday In Items
            If item.WasModified Then valid = item.Validate(validationErrors) And valid
        Next
        Return valid
    End Function

#End Region

#Region "Refresh"

    ''' <summary>
    ''' Reloads the library: holidays gone from the database leave the list and new ones join it.
    ''' With keepChanges, pending edits survive; without, they are dropped first.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If Not keepChanges Then RejectChanges()

        Dim maxRowVersion As Long = DAL.Holiday.GetMaxRowVersion()
        DAL.Holiday.Populate(Nothing, keepChanges, (From h As MasterHoliday In Items Where h.WasModified Select h.ID).ToList())

        Dim loadedIDs As New List(Of Guid)
        For Each row As DataRow In DAL.Common.ds.Tables("Holiday").Rows
            If row.RowState <> DataRowState.Deleted AndAlso CBool(row("IsMaster")) Then loadedIDs.Add(CType(row("ID"), Guid))
        Next

        For Each item As MasterHoliday In Items.ToArray()
            If Not item.IsNew AndAlso Not loadedIDs.Contains(item.ID) AndAlso Not _deletedItems.Contains(item) Then
                MyBase.RemoveItem(Items.IndexOf(item))
            Else
                item.CheckForChanges(maxRowVersion)
            End If
        Next

        For Each id As Guid In loadedIDs
            If Items.Any(Function(h) h.ID = id) OrElse _deletedItems.Any(Function(h) h.ID = id) Then Continue For
            Dim item As New MasterHoliday(DAL.Holiday.Find(id))
            AddHandler item.HolidayRejected, AddressOf HolidayRejected
            MyBase.InsertItem(Items.Count, item)
        Next
    End Sub

    ''' <summary>
    ''' A holiday added and then rejected leaves the list untracked.
    ''' </summary>
    Private Sub HolidayRejected(ByVal item As Holiday)
        Dim holiday As MasterHoliday = TryCast(item, MasterHoliday)
        If holiday Is Nothing Then Return
        _addedItems.Remove(holiday)
        Dim index As Integer = Items.IndexOf(holiday)
        If index >= 0 Then MyBase.RemoveItem(index)
    End Sub

#End Region

End Class
