Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The elevator panels (ECUs) of a bank. They are panels of the site and save themselves with
''' the bank. Adding an EC1000 or EC2000 (not a KONE CA150EVKX) raises NonKONEAdded, so the bank
''' can grow its floors; removing the last EC1000 raises LastEC1000Removed.
''' </summary>
Public Class ECUList
    Inherits MTObservableCollection(Of ECU)

    Public Event NonKONEAdded(ByVal type As Enums.PanelType)
    Public Event LastEC1000Removed()
    Friend Event ItemChanged(ByVal sender As Object)

    Private ReadOnly _bank As Bank
    Private _isRefreshing As Boolean

    ''' <summary>
    ''' The empty list of a new bank.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Bank)
        MyBase.New()
        _bank = parent
    End Sub

    ''' <summary>
    ''' The bank's ECUs among the site's panels.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Bank, ByVal ecus As IEnumerable(Of ECU))
        MyBase.New(ecus)
        _bank = parent
        For Each item As ECU In Items
            AddHandler item.ItemChanged, AddressOf ECUChanged
        Next
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ECU)
        MyBase.InsertItem(index, item)
        AddHandler item.ItemChanged, AddressOf ECUChanged
        If Not _isRefreshing AndAlso item.PanelType <> Enums.PanelType.CA150EVKX Then RaiseEvent NonKONEAdded(item.PanelType)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As ECU = Items(index)
        RemoveHandler item.ItemChanged, AddressOf ECUChanged
        MyBase.RemoveItem(index)
        If Not _isRefreshing AndAlso item.PanelType = Enums.PanelType.EC1000 AndAlso
           Not Items.Any(Function(x) x.PanelType = Enums.PanelType.EC1000) Then RaiseEvent LastEC1000Removed()
    End Sub

    ''' <summary>
    ''' Takes an ECU moved to another bank out of the list.
    ''' </summary>
    Friend Sub RemoveFromBank(ByVal item As ECU)
        Remove(item)
    End Sub

    ''' <summary>
    ''' Puts back an ECU whose move to another bank failed, without growing the floors again.
    ''' </summary>
    Friend Sub AddToBank(ByVal item As ECU)
        If Contains(item) Then Return
        _isRefreshing = True
        Add(item)
        _isRefreshing = False
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each item As ECU In Items
            item.Save(transaction)
        Next
    End Sub

    ''' <summary>
    ''' Deletes the ECUs with their deleted bank.
    ''' </summary>
    Friend Sub Delete()
        For Each item As ECU In Items.ToList
            item.Delete()
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item As ECU In Items
            item.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each item As ECU In Items.ToList
            item.RejectChanges()
        Next
    End Sub

    ''' <summary>
    ''' Reloads the bank's ECU rows and brings the list in line with the site's ECUs of the bank.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        DAL.ECU.RefreshBankPanels(_bank.ID, keepChanges, modifiedIDs)
        Dim ecus As List(Of ECU) = _bank.Parent.Panels.OfType(Of ECU).Where(Function(e) e.Bank = _bank).ToList
        _isRefreshing = True
        For Each item As ECU In Items.ToList
            If Not ecus.Contains(item) AndAlso Not item.WasModified Then Remove(item)
        Next
        For Each item As ECU In ecus
            If Not Contains(item) Then Add(item)
        Next
        _isRefreshing = False
    End Sub

    Friend Sub CheckForChanges()
        For Each item As ECU In Items
            item.CheckForChanges()
        Next
    End Sub

    Private Sub ECUChanged(ByVal sender As Object)
        If Not _isRefreshing Then RaiseEvent ItemChanged(sender)
    End Sub

End Class
