Imports System.Data.Common
Imports System.Security

''' <summary>
''' The priorities of a site. Items removed from the list are deleted with the next Save; items added
''' unsaved leave again on RejectChanges.
''' </summary>
Public Class PriorityList
    Inherits HelperClasses.MTObservableCollection(Of Priority)

    Private ReadOnly _parent As Site
    Private ReadOnly _deletedItems As New List(Of Priority)
    Private _refreshing As Boolean

    Protected Friend Sub New(ByVal parentSite As Site)
        MyBase.New(LoadPriorities(parentSite))
        _parent = parentSite
    End Sub

    Private Shared Function LoadPriorities(ByVal site As Site) As IEnumerable(Of Priority)
        DAL.Priority.Populate(site.ID)
        Return (From row As DataRow In DAL.Priority.SiteRows(site.ID) Select New Priority(row, site)).ToList()
    End Function

    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _deletedItems.Count > 0 OrElse Me.Items.Any(Function(x) x.WasModified)
        End Get
    End Property

    ''' <summary>
    ''' A new priority of the site, added to the list.
    ''' </summary>
    Public Function Create() As Priority
        Dim item As New Priority(_parent)
        Add(item)
        Return item
    End Function

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As Priority = Me.Items(index)
        MyBase.RemoveItem(index)
        If _refreshing Then Return
        If item.IsNew Then
            item.RejectChanges()
        Else
            item.Delete()
            _deletedItems.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Marks every priority deleted with its site and empties the list; the site's delete removes
    ''' them from the database.
    ''' </summary>
    Friend Sub Delete()
        For Each item As Priority In Me.Items.ToList()
            Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Called once the site's changes are committed.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item As Priority In _deletedItems.Concat(Me.Items)
            item.AcceptChanges()
        Next
        _deletedItems.Clear()
    End Sub

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim result As Boolean = True
        For Each item As Priority In Me.Items
            result = item.Validate(validationErrors) And result
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes the deleted, new and changed priorities in one transaction; needs the Edit-Priorities role.
    ''' </summary>
    Public Sub Save()
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Priorities") Then Throw New SecurityException()

        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    For Each item As Priority In _deletedItems.Concat(Me.Items)
                        item.Save(transaction)
                    Next
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException()
                End Try
            End Using
        End Using

        AcceptChanges()
    End Sub

    ''' <summary>
    ''' Brings back the deleted priorities and drops those never saved.
    ''' </summary>
    Public Sub RejectChanges()
        _refreshing = True
        Try
            For Each item As Priority In _deletedItems
                item.RejectChanges()
                If Not Contains(item) Then Add(item)
            Next
            _deletedItems.Clear()
            For Each item As Priority In Me.Items.ToList()
                Dim wasNew As Boolean = item.IsNew
                item.RejectChanges()
                If wasNew Then Remove(item)
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the site's priorities: those gone from the database leave the list, new ones join it.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim modifiedIDs As New List(Of Guid)(From item As Priority In Me.Items Where item._row.RowState <> DataRowState.Detached AndAlso item.WasModified Select item.ID)
        DAL.Priority.Populate(_parent.ID, keepChanges, modifiedIDs)

        _refreshing = True
        Try
            For Each item As Priority In Me.Items.ToList()
                If item._row.RowState = DataRowState.Detached Then Remove(item)
            Next
            For Each row As DataRow In DAL.Priority.SiteRows(_parent.ID).ToList()
                If Not Me.Items.Any(Function(x) Object.Equals(x.ID, row("ID"))) Then Add(New Priority(row, _parent))
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

End Class
