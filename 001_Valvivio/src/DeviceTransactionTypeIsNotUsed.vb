' Multi-binding converter that yields True when a transaction type is free for a device or panel.
' It takes a Panel, a Device and an enum value in that order and asks
' DeviceTransaction.CheckIfDeviceTransactionExists for that pair. Only the Convert direction is
' supported.
Imports System.Globalization
Imports System.Windows.Data

Public Class DeviceTransactionTypeIsNotUsed
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim tempPanel As Panel = TryCast(values(0), Panel)
        Dim tempDevice As Device = TryCast(values(1), Device)
        Dim tempEnum As [Enum] = TryCast(values(2), [Enum])
        Dim tempStr As String = String.Empty

        ' The device wins over the panel. With no enum, or with neither a device nor a panel, no
        ' lookup runs and the result is True.
        If Not tempEnum Is Nothing Then
            ' Try device if not panel
            If Not tempDevice Is Nothing Then
                tempStr = Valvivio.DeviceTransaction.CheckIfDeviceTransactionExists(tempDevice, tempEnum)
            ElseIf Not tempPanel Is Nothing Then
                tempStr = Valvivio.DeviceTransaction.CheckIfDeviceTransactionExists(tempPanel, tempEnum)
            End If
        End If

        ' Any non-empty text from the lookup counts as the type already being in use and gives
        ' False.
        Return String.IsNullOrEmpty(tempStr)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
