''' <summary>
''' An enum list item whose name resolves through the "TransactionTypes" path, with a read-only
''' IsEnabled flag that defaults to True. DeviceTransactionEnumListItem skips disabled items when it
''' cascades selection.
''' </summary>
Class TransactionEnumListItem
    Inherits EnumListItem

    Public ReadOnly Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
    End Property

    Private _isEnabled As Boolean

    Sub New(theEnum As [Enum], nameKey As String)
        MyBase.New(theEnum, nameKey, "TransactionTypes")
        _isEnabled = True
    End Sub

    Sub New(theEnum As [Enum], isEnabled As Boolean, nameKey As String)
        MyBase.New(theEnum, nameKey, "TransactionTypes")
        _isEnabled = isEnabled
    End Sub

End Class
