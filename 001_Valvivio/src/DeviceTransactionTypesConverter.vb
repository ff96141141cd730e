Imports System.Globalization
Imports System.Windows.Data
Imports Valvivio.Enums

''' <summary>
''' The event types a kind of device raises, as list entries for ticking or naming
''' (CustomTransactionNameSetup, AssignDevicesAndTransactions). The value is a DeviceType, or a
''' device whose class is named like its DeviceType; an IOCB takes the events of its input or
''' output side. Anything else gives no list.
''' </summary>
Public Class DeviceTransactionTypesConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim enumType As Type = TransactionEnumType(value)
        If enumType Is Nothing Then Return Nothing
        Return (From transactionType As [Enum] In [Enum].GetValues(enumType) Select New TransactionEnumListItem(transactionType, transactionType.ToString)).ToList()
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

    Private Shared Function TransactionEnumType(ByVal value As Object) As Type
        Dim kind As DeviceType
        ' The entry standing for a panel itself (PanelDevicesConverter) carries the panel in Tag.
        If TypeOf value Is System.Windows.Controls.ComboBoxItem Then value = DirectCast(value, System.Windows.Controls.ComboBoxItem).Tag
        If TypeOf value Is IOCB Then
            kind = If(DirectCast(value, IOCB).Type = IOCBType.Input, DeviceType.IOCBInput, DeviceType.IOCBOutput)
        ElseIf TypeOf value Is DeviceType Then
            kind = DirectCast(value, DeviceType)
        ElseIf value Is Nothing OrElse Not TypeOf value Is Device OrElse Not [Enum].TryParse(value.GetType.Name, kind) Then
            Return Nothing
        End If

        Select Case kind
            Case DeviceType.Door : Return GetType(DoorTransactions)
            Case DeviceType.Reader : Return GetType(ReaderAndKeypadTransactions)
            Case DeviceType.AuxiliaryOutput : Return GetType(OutputTransactions)
            Case DeviceType.Input : Return GetType(InputTransactions)
            Case DeviceType.IOCBInput : Return GetType(IOCBInputTransactions)
            Case DeviceType.IOCBOutput : Return GetType(IOCBOutputTransactions)
            Case DeviceType.ACU, DeviceType.ECU : Return GetType(PanelTransactions)
            Case DeviceType.Floor : Return GetType(FloorTransactions)
            Case DeviceType.ICU : Return GetType(IntrusionPanelTransactions)
            Case DeviceType.IntrusionPartition : Return GetType(IntrusionPartitionTransactions)
            Case DeviceType.IntrusionZone : Return GetType(IntrusionZoneTransactions)
            Case DeviceType.IntrusionArea : Return GetType(IntrusionAreaTransactions)
            Case DeviceType.EPlexDoor : Return GetType(EPlexTransactions)
            Case DeviceType.TimeZone : Return GetType(TimeZoneTransactions)
            Case Else : Return Nothing
        End Select
    End Function

End Class
