Imports System.Data.Common

''' <summary>
''' The actions of an event setting, of all four kinds, in the order the data layer gives them:
''' command, map, e-mail and video actions.
''' </summary>
Public Class EventActionList
    Inherits EventSettingsList(Of EventAction)

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(parentTransactionSettings, LoadActions(parentTransactionSettings))
    End Sub

    Private Shared Function LoadActions(ByVal transactionSettings As TransactionSettings) As IEnumerable(Of EventAction)
        ' A new setting has nothing stored yet.
        If transactionSettings.IsNew Then Return Enumerable.Empty(Of EventAction)()
        Return DAL.TransactionSettingsEventActions.GetTransactionSettingsEventActions(transactionSettings)
    End Function

    ''' <summary>
    ''' A new action of the given kind, added to the list.
    ''' </summary>
    Public Function Create(ByVal actionType As Enums.EventActionType) As EventAction
        Dim action As EventAction
        Select Case actionType
            Case Enums.EventActionType.CommandAction
                action = New CommandAction(_parent)
            Case Enums.EventActionType.EmailAction
                action = New EmailAction(_parent)
            Case Enums.EventActionType.MapAction
                action = New MapAction(_parent)
            Case Enums.EventActionType.VideoAction
                action = New VideoAction(_parent)
            Case Else
                Throw New ArgumentOutOfRangeException("actionType")
        End Select
        Add(action)
        Return action
    End Function

    Protected Overrides Function LoadItems() As IEnumerable(Of EventAction)
        Return LoadActions(_parent)
    End Function

    Protected Overrides Sub SaveItem(ByVal item As EventAction, ByVal transaction As DbTransaction)
        item.SaveWithLink(transaction)
    End Sub

    Protected Overrides Sub Watch(ByVal item As EventAction)
        MyBase.Watch(item)
        AddHandler item.ItemChanged, AddressOf OnItemChanged
    End Sub

    Protected Overrides Sub Unwatch(ByVal item As EventAction)
        MyBase.Unwatch(item)
        RemoveHandler item.ItemChanged, AddressOf OnItemChanged
    End Sub

End Class
