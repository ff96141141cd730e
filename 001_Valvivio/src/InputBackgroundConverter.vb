Imports System.Globalization
Imports System.Windows.Data
Imports Valvivio.Enums

''' <summary>
''' The background of an input listed on a door tile (DoorStatus) from the input's Status: red in
''' alarm, orange in warning, grey when shunted, green when normal; an unknown status has none.
''' </summary>
Public Class InputBackgroundConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not TypeOf value Is DeviceStatus Then Return Brushes.Transparent
        Select Case DirectCast(value, DeviceStatus)
            Case DeviceStatus.Alarm : Return Brushes.Red
            Case DeviceStatus.Warning : Return Brushes.Orange
            Case DeviceStatus.Shunt : Return Brushes.Gray
            Case DeviceStatus.Normal : Return Brushes.LightGreen
            Case Else : Return Brushes.Transparent
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
