' Multi-binding converter that builds a transaction's display text from a Panel, a Device and a
' TransactionEnumListItem, in that order. It appends whatever
' DeviceTransaction.CheckIfDeviceTransactionExists reports for the device, or for the panel if
' there is no device, to the item's name. Converting back is not supported.
Imports System.Globalization
Imports System.Windows.Data

Public Class DeviceTransactionTypeText
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim tempDevice As Device
        Dim tempPanel As Panel = TryCast(values(0), Panel)
        tempDevice = TryCast(values(1), Device)
        Dim transaction As TransactionEnumListItem = TryCast(values(2), TransactionEnumListItem)
        Dim tempStr As String = String.Empty

        ' If values(2) is not a TransactionEnumListItem, the result is an empty string.
        If Not transaction Is Nothing Then
            ' Try device if not panel
            If Not tempDevice Is Nothing Then
                tempStr = Valvivio.DeviceTransaction.CheckIfDeviceTransactionExists(tempDevice, transaction.TheEnum)
            ElseIf Not tempPanel Is Nothing Then
                tempStr = Valvivio.DeviceTransaction.CheckIfDeviceTransactionExists(tempPanel, transaction.TheEnum)
            End If

            ' With neither a device nor a panel, the lookup is skipped and the plain name is
            ' shown.
            If String.IsNullOrEmpty(tempStr) Then
                tempStr = transaction.Name
            Else
                ' If the name is "A" and the lookup returns "B", the result is "A: B".
                tempStr = String.Format("{0}: {1}", transaction.Name, tempStr)
            End If
        End If

        Return tempStr
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
