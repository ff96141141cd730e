Imports System.Collections.Specialized
Imports System.Data.Common

''' <summary>
''' The escalations of an event setting. ChildCollectionChanged passes on the changes of an
''' escalation's outputs.
''' </summary>
Public Class EscalationList
    Inherits EventSettingsList(Of Escalation)

    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        ' The escalations are loaded before the base constructor runs, and that constructor then
        ' watches each one, so loaded items forward their output changes from the start.
        MyBase.New(parentTransactionSettings, LoadEscalations(parentTransactionSettings))
    End Sub

    Private Shared Function LoadEscalations(ByVal transactionSettings As TransactionSettings) As IEnumerable(Of Escalation)
        If transactionSettings.IsNew Then Return Enumerable.Empty(Of Escalation)()
        ' ToList fixes the loaded set once, so the base list and Refresh work on one snapshot.
        Return DAL.JoinTransactionSettingsEscalations.GetTransactionSettingsEscalations(transactionSettings).ToList()
    End Function

    ''' <summary>
    ''' A new escalation of the setting, added to the list.
    ''' </summary>
    Public Function Create() As Escalation
        Dim escalation As New Escalation(_parent)
        ' Add runs the base InsertItem, which takes the item off the deleted list and watches it.
        Add(escalation)
        Return escalation
    End Function

    Protected Overrides Function LoadItems() As IEnumerable(Of Escalation)
        ' Refresh compares the list against this reload; a still-new parent yields nothing.
        Return LoadEscalations(_parent)
    End Function

    Protected Overrides Sub SaveItem(ByVal item As Escalation, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub Watch(ByVal item As Escalation)
        MyBase.Watch(item)
        ' The base hooks only PropertyChanged, so output changes need their own handler.
        AddHandler item.ChildCollectionChanged, AddressOf EscalationOutputsChanged
    End Sub

    Protected Overrides Sub Unwatch(ByVal item As Escalation)
        MyBase.Unwatch(item)
        ' Unhooking keeps a removed escalation from still raising this list's event.
        RemoveHandler item.ChildCollectionChanged, AddressOf EscalationOutputsChanged
    End Sub

    Private Sub EscalationOutputsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Sender and arguments pass through unchanged.
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub

End Class
