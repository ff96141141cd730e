Imports Valvivio.HelperClasses

''' <summary>
''' The elevator banks of a site. Each bank saves itself; the list follows the database on Refresh
''' and drops a new bank whose changes are rejected.
''' </summary>
Public Class BankList
    Inherits MTObservableCollection(Of Bank)

    Private ReadOnly _site As Site

    Protected Friend Sub New(ByVal parent As Site)
        MyBase.New(DAL.Bank.GetBanks(parent).ToList)
        _site = parent
        For Each item As Bank In Items
            AddHandler item.BankRejectedEvent, AddressOf BankRejected
        Next
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Bank)
        MyBase.InsertItem(index, item)
        AddHandler item.BankRejectedEvent, AddressOf BankRejected
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        RemoveHandler Items(index).BankRejectedEvent, AddressOf BankRejected
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' Reloads the site's banks: banks gone from the database leave the list unless modified
    ''' here, new ones join it, and every bank reloads its ECUs and floors.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim modifiedIDs As List(Of Guid) = (From b In Items Where b.WasModified Select b.ID).ToList
        DAL.Bank.Populate(_site.ID, keepChanges, modifiedIDs)
        Dim rows As List(Of DataRow) = DAL.Common.ds.Tables("Bank").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Site_ID"), _site.ID)).ToList
        For Each item As Bank In Items.ToList
            If Not item.WasModified AndAlso (item._row.RowState = DataRowState.Detached OrElse Not rows.Any(Function(r) Object.Equals(r("ID"), item.ID))) Then Remove(item)
        Next
        For Each row As DataRow In rows
            Dim id As Object = row("ID")
            If Not Items.Any(Function(b) Object.Equals(b.ID, id)) Then Add(New Bank(row, _site))
        Next
        For Each item As Bank In Items.ToList
            item.Refresh(keepChanges)
        Next
    End Sub

    ''' <summary>
    ''' Marks every bank with its floors deleted, for the save of the deleted site.
    ''' </summary>
    Friend Sub Delete()
        For Each item As Bank In Items.ToList
            item.Delete(False)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item As Bank In Items.ToList
            item.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each item As Bank In Items.ToList
            item.RejectChanges()
        Next
    End Sub

    Private Sub BankRejected(ByVal sender As Bank)
        Remove(sender)
    End Sub

End Class
