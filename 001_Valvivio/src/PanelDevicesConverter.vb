Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' The devices of a panel to pick from when assigning transactions (AssignDevicesAndTransactions):
''' first an entry standing for the panel itself (its name, the panel in Tag), then the panel's
''' doors, readers, inputs, outputs and IOCBs, or for an intrusion panel its partitions, zones and
''' areas.
''' </summary>
Public Class PanelDevicesConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim panel = TryCast(value, Panel)
        If panel Is Nothing Then Return Nothing

        Dim devices As New List(Of Object) From {New ComboBoxItem With {.Content = panel.Name, .Tag = panel}}
        If TypeOf panel Is ACU Then
            Dim acu = DirectCast(panel, ACU)
            devices.AddRange(acu.Doors)
            devices.AddRange(acu.Readers)
            If acu.Inputs IsNot Nothing Then devices.AddRange(acu.Inputs)
            If acu.AuxiliaryOutputs IsNot Nothing Then devices.AddRange(acu.AuxiliaryOutputs)
            If acu.IOCBInputs IsNot Nothing Then devices.AddRange(acu.IOCBInputs)
            If acu.IOCBOutputs IsNot Nothing Then devices.AddRange(acu.IOCBOutputs)
        ElseIf TypeOf panel Is ECU Then
            devices.AddRange(DirectCast(panel, ECU).Readers)
        ElseIf TypeOf panel Is ICU Then
            Dim icu = DirectCast(panel, ICU)
            devices.AddRange(icu.Partitions)
            devices.AddRange(icu.Zones)
            devices.AddRange(icu.Areas)
        End If
        Return devices
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
