Imports System.Data.Common

''' <summary>
''' The device and event pairs an event setting applies to. Removed pairs are deleted with the next
''' save; every created or deleted pair is written to the system log.
''' </summary>
Public Class DeviceTransactionList
    Inherits HelperClasses.MTObservableCollection(Of DeviceTransaction)

    Private ReadOnly _parent As TransactionSettings
    Private ReadOnly _deletedItems As New List(Of DeviceTransaction)
    Private ReadOnly _rowsToDelete As New List(Of DataRow)
    Private _refreshing As Boolean

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(LoadDeviceTransactions(parentTransactionSettings))
        _parent = parentTransactionSettings

        AddHandler DAL.DeviceTransaction.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.DeviceTransaction.RowDeletedEvent, AddressOf RowDeletedEventHandler
    End Sub

    Private Shared Function LoadDeviceTransactions(ByVal transactionSettings As TransactionSettings) As IEnumerable(Of DeviceTransaction)
        If transactionSettings.IsNew Then Return Enumerable.Empty(Of DeviceTransaction)()
        Return DAL.DeviceTransaction.GetDeviceTransactions(transactionSettings).ToList()
    End Function

#Region "List changes"

    ''' <summary>
    ''' Assigns the event of the device to the setting, added to the list.
    ''' </summary>
    Public Function Create(ByVal device As Device, ByVal transactionType As [Enum]) As DeviceTransaction
        Dim deviceTransaction As New DeviceTransaction(device, transactionType, _parent)
        Add(deviceTransaction)
        Return deviceTransaction
    End Function

    ''' <summary>
    ''' Takes the event of the device off the setting; nothing happens when it is not in the list.
    ''' </summary>
    Public Overloads Sub Remove(ByVal device As Device, ByVal transactionType As [Enum])
        Dim deviceTransaction As DeviceTransaction = Me.Items.FirstOrDefault(
            Function(x) x.Device IsNot Nothing AndAlso x.Device.ID.Equals(device.ID) AndAlso Convert.ToInt32(x.TransactionType) = Convert.ToInt32(transactionType))
        If deviceTransaction IsNot Nothing Then Remove(deviceTransaction)
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DeviceTransaction)
        _deletedItems.Remove(item)
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' A pair never saved simply leaves; a stored one is marked deleted, with its log record.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As DeviceTransaction = Me.Items(index)
        MyBase.RemoveItem(index)
        If _refreshing Then Return

        If item.IsNew Then
            item.RejectChanges()
        Else
            item.Delete(_rowsToDelete)
            _deletedItems.Add(item)
        End If
    End Sub

    Private Sub RowAddedEventHandler(ByVal row As DataRow, ByVal e As EventArgs)
        If Not Object.Equals(row("TransactionSettings_ID"), _parent.ID) Then Return
        If Me.Items.Any(Function(x) Object.Equals(x.ID, row("ID"))) Then Return
        _refreshing = True
        Add(New DeviceTransaction(row, _parent))
        _refreshing = False
    End Sub

    Private Sub RowDeletedEventHandler(ByVal id As Guid, ByVal transactionSettingsID As Guid, ByVal e As EventArgs)
        If Not transactionSettingsID.Equals(_parent.ID) Then Return
        Dim item As DeviceTransaction = Me.Items.FirstOrDefault(Function(x) x.ID.Equals(id))
        If item Is Nothing Then Return
        _refreshing = True
        Remove(item)
        _refreshing = False
    End Sub

#End Region

#Region "CRUD"

    ''' <summary>
    ''' Takes every pair off the setting; the deletes are written with Save.
    ''' </summary>
    Friend Sub Delete()
        For Each item As DeviceTransaction In Me.Items.ToList()
            Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Writes the deleted and the new or changed pairs, and their log records.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        Dim rowsToSave As New List(Of DataRow)(_rowsToDelete)
        For Each item As DeviceTransaction In Me.Items
            item.PreSave(rowsToSave)
        Next

        DAL.DeviceTransaction.Save(rowsToSave.ToArray(), transaction)

        For Each item As DeviceTransaction In _deletedItems.Concat(Me.Items)
            item.SystemLoggingSave(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        Dim rows As New List(Of DataRow)(_rowsToDelete)
        rows.AddRange(From item As DeviceTransaction In Me.Items Select item._row)
        DAL.DeviceTransaction.AcceptChanges(rows.ToArray(), _parent.ID)

        For Each item As DeviceTransaction In _deletedItems.Concat(Me.Items)
            item.SystemLoggingAccept()
        Next
        _deletedItems.Clear()
        _rowsToDelete.Clear()
    End Sub

    ''' <summary>
    ''' Brings back the removed pairs and drops those never saved.
    ''' </summary>
    Public Sub RejectChanges()
        _refreshing = True
        Try
            For Each item As DeviceTransaction In _deletedItems
                item.RejectChanges()
                item.SystemLoggingReject()
                If Not Contains(item) Then Add(item)
            Next
            _deletedItems.Clear()
            _rowsToDelete.Clear()

            For Each item As DeviceTransaction In Me.Items.ToList()
                Dim wasNew As Boolean = item.IsNew
                item.RejectChanges()
                item.SystemLoggingReject()
                If wasNew Then Remove(item)
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the setting's pairs; the data layer's row events bring the list in line.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If _parent.IsNew Then Return
        DAL.DeviceTransaction.Populate(_parent.ID, keepChanges, modifiedIDs)
    End Sub

#End Region

End Class
