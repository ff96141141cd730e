Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The routers joined to an E-Plex gateway. Routers the data layer finds or loses on a reload
''' join or leave the list.
''' </summary>
Public Class RouterList
    Inherits ChildList(Of Router)
    Implements IDisposable

    Protected Friend Sub New(ByVal parent As Gateway)
        MyBase.New(parent, If(parent.IsNew, Enumerable.Empty(Of Router), DAL.Router.GetRouters(parent).ToList))
        AddHandler DAL.Router.RouterAdded, AddressOf RouterAdded
    End Sub

    Private ReadOnly Property Gateway() As Gateway
        Get
            Return CType(_parent, Gateway)
        End Get
    End Property

    Private Sub RouterAdded(ByVal row As DataRow)
        If Object.Equals(row("ParentNumber"), Gateway.Number) AndAlso Not Items.Any(Function(r) Object.Equals(r.ID, row("ID"))) Then
            AddWithoutTracking(New Router(row, Gateway))
        End If
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As Router, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.Router.Populate(Gateway, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Dim number As Integer = Gateway.Number
        Return DAL.Common.ds.Tables("Router").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("ParentNumber"), number))
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As Router
        Return New Router(row, Gateway)
    End Function

    ''' <summary>
    ''' Stops following the data layer, for a list whose gateway is gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler DAL.Router.RouterAdded, AddressOf RouterAdded
    End Sub

End Class
