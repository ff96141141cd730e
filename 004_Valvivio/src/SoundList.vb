Imports System.Data.Common
Imports System.Security

''' <summary>
''' The sounds of a site. Items removed from the list are deleted with the next Save; items added
''' unsaved leave again on RejectChanges.
''' </summary>
Public Class SoundList
    Inherits HelperClasses.MTObservableCollection(Of Sound)

    Private ReadOnly _parent As Site
    Private ReadOnly _deletedItems As New List(Of Sound)
    Private _refreshing As Boolean

    Protected Friend Sub New(ByVal parentSite As Site)
        MyBase.New(LoadSounds(parentSite))
        _parent = parentSite
    End Sub

    Private Shared Function LoadSounds(ByVal site As Site) As IEnumerable(Of Sound)
        DAL.Sound.Populate(site.ID)
        Return (From row As DataRow In DAL.Sound.SiteRows(site.ID) Select New Sound(row, site)).ToList()
    End Function

    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _deletedItems.Count > 0 OrElse Me.Items.Any(Function(x) x.WasModified)
        End Get
    End Property

    ''' <summary>
    ''' A new sound of the site, added to the list.
    ''' </summary>
    Public Function Create() As Sound
        Dim item As New Sound(_parent)
        Add(item)
        Return item
    End Function

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As Sound = Me.Items(index)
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
    ''' Marks every sound deleted with its site and empties the list; the site's delete removes
    ''' them from the database.
    ''' </summary>
    Friend Sub Delete()
        For Each item As Sound In Me.Items.ToList()
            Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Called once the site's changes are committed.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item As Sound In _deletedItems.Concat(Me.Items)
            item.AcceptChanges()
        Next
        _deletedItems.Clear()
    End Sub

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim result As Boolean = True
        For Each item As Sound In Me.Items
            result = item.Validate(validationErrors) And result
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes the deleted, new and changed sounds in one transaction; needs the Edit-Sounds role.
    ''' </summary>
    Public Sub Save()
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Sounds") Then Throw New SecurityException()

        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    For Each item As Sound In _deletedItems.Concat(Me.Items)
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
    ''' Brings back the deleted sounds and drops those never saved.
    ''' </summary>
    Public Sub RejectChanges()
        _refreshing = True
        Try
            For Each item As Sound In _deletedItems
                item.RejectChanges()
                If Not Contains(item) Then Add(item)
            Next
            _deletedItems.Clear()
            For Each item As Sound In Me.Items.ToList()
                Dim wasNew As Boolean = item.IsNew
                item.RejectChanges()
                If wasNew Then Remove(item)
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the site's sounds: those gone from the database leave the list, new ones join it.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim modifiedIDs As New List(Of Guid)(From item As Sound In Me.Items Where item._row.RowState <> DataRowState.Detached AndAlso item.WasModified Select item.ID)
        DAL.Sound.Populate(_parent.ID, keepChanges, modifiedIDs)

        _refreshing = True
        Try
            For Each item As Sound In Me.Items.ToList()
                If item._row.RowState = DataRowState.Detached Then Remove(item)
            Next
            For Each row As DataRow In DAL.Sound.SiteRows(_parent.ID).ToList()
                If Not Me.Items.Any(Function(x) Object.Equals(x.ID, row("ID"))) Then Add(New Sound(row, _parent))
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

End Class
