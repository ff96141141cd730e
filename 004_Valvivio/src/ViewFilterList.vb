Imports System.Data.Common

''' <summary>
''' The view filters of an event setting.
''' </summary>
Public Class ViewFilterList
    Inherits EventSettingsList(Of ViewFilter)

    ''' <summary>
    ''' The base list receives the filters loaded here once, and LoadItems reloads them the same
    ''' way.
    ''' </summary>
    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(parentTransactionSettings, LoadViewFilters(parentTransactionSettings))
    End Sub

    Private Shared Function LoadViewFilters(ByVal transactionSettings As TransactionSettings) As IEnumerable(Of ViewFilter)
        ' A setting that is still new has nothing in the database, so the list starts empty
        ' without a query.
        If transactionSettings.IsNew Then Return Enumerable.Empty(Of ViewFilter)()
        Return DAL.JoinTransactionSettingsViewFilters.GetTransactionSettingsViewFilters(transactionSettings).ToList()
    End Function

    ''' <summary>
    ''' A new view filter of the setting, added to the list.
    ''' </summary>
    Public Function Create() As ViewFilter
        ' The ViewFilter constructor creates the filter's row and adds it to its table. Add then
        ' places the filter in this list.
        Dim filter As New ViewFilter(_parent)
        Add(filter)
        Return filter
    End Function

    Protected Overrides Function LoadItems() As IEnumerable(Of ViewFilter)
        Return LoadViewFilters(_parent)
    End Function

    Protected Overrides Sub SaveItem(ByVal item As ViewFilter, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    ''' <summary>
    ''' Besides the base watching, a filter's ItemChanged, raised when its Users collection changes,
    ''' is passed to OnItemChanged.
    ''' </summary>
    Protected Overrides Sub Watch(ByVal item As ViewFilter)
        MyBase.Watch(item)
        AddHandler item.ItemChanged, AddressOf OnItemChanged
    End Sub

    ''' <summary>
    ''' This mirrors Watch, so a removed filter no longer reaches the list.
    ''' </summary>
    Protected Overrides Sub Unwatch(ByVal item As ViewFilter)
        MyBase.Unwatch(item)
        RemoveHandler item.ItemChanged, AddressOf OnItemChanged
    End Sub

End Class
