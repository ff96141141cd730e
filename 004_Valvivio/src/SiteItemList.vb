Imports System.Data.Common
Imports System.Security

''' <summary>
''' What a site's priority and sound lists share: the site's items loaded from their table, Save
''' writing every change in one transaction for holders of the list's edit role, and Refresh.
''' </summary>
Public MustInherit Class SiteItemList(Of T As UniqueBase)
    Inherits RemovableItemList(Of T)

    Protected ReadOnly _parent As Site
    Private ReadOnly _editRole As String

    Protected Sub New(ByVal parentSite As Site, ByVal editRole As String)
        _parent = parentSite
        _editRole = editRole
        PopulateItems(False, Nothing)
        For Each row As DataRow In SiteRows().ToList()
            Items.Add(NewItem(row))
        Next
    End Sub

#Region "What Each List Gives"

    ''' <summary>
    ''' Reloads the site's rows into the data layer's table.
    ''' </summary>
    Protected MustOverride Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))

    ''' <summary>
    ''' The site's rows as they stand in the data layer's table.
    ''' </summary>
    Protected MustOverride Function SiteRows() As IEnumerable(Of DataRow)

    ''' <summary>
    ''' An item over a row the data layer loaded.
    ''' </summary>
    Protected MustOverride Function NewItem(ByVal row As DataRow) As T

    ''' <summary>
    ''' A new, unsaved item of the site.
    ''' </summary>
    Protected MustOverride Function NewItem() As T

    ''' <summary>
    ''' Writes one item, deleted or not, in the transaction.
    ''' </summary>
    Protected MustOverride Sub SaveItem(ByVal item As T, ByVal transaction As DbTransaction)

#End Region

    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _deletedItems.Count > 0 OrElse Me.Items.Any(Function(x) x.WasModified)
        End Get
    End Property

    ''' <summary>
    ''' A new item of the site, added to the list.
    ''' </summary>
    Public Function Create() As T
        Dim item As T = NewItem()
        Add(item)
        Return item
    End Function

    ''' <summary>
    ''' Writes the deleted, new and changed items in one transaction; needs the list's edit role.
    ''' </summary>
    Public Sub Save()
        If Not Threading.Thread.CurrentPrincipal.IsInRole(_editRole) Then Throw New SecurityException()

        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    For Each item As T In _deletedItems.Concat(Me.Items)
                        SaveItem(item, transaction)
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
    ''' Reloads the site's items: those gone from the database leave the list, new ones join it.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim modifiedIDs As New List(Of Guid)(From item As T In Me.Items Where item._row.RowState <> DataRowState.Detached AndAlso item.WasModified Select item.ID)
        PopulateItems(keepChanges, modifiedIDs)

        _refreshing = True
        Try
            For Each item As T In Me.Items.ToList()
                If item._row.RowState = DataRowState.Detached Then Remove(item)
            Next
            For Each row As DataRow In SiteRows().ToList()
                If Not Me.Items.Any(Function(x) Object.Equals(x.ID, row("ID"))) Then Add(NewItem(row))
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

End Class
