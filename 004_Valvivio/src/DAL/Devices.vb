Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Look-ups common to all kinds of device, which keep their rows in one table per kind.
''' </summary>
Friend Class Devices

    ''' <summary>
    ''' The table that holds the rows of a kind of device. Panels of all kinds share Panel, IOCB
    ''' inputs and outputs are named after their IOCB, and routers are gateway rows.
    ''' </summary>
    Private Shared Function TableOf(ByVal deviceType As DeviceType) As String
        Select Case deviceType
            Case DeviceType.ACU, DeviceType.ECU, DeviceType.ICU, DeviceType.Panel : Return "Panel"
            Case DeviceType.IOCB, DeviceType.IOCBInput, DeviceType.IOCBOutput : Return "IOCB"
            Case DeviceType.Router : Return "Gateway"
            Case Else : Return deviceType.ToString
        End Select
    End Function

    ''' <summary>
    ''' The stored name of the device, read on the caller's open connection; an empty string when
    ''' no such row exists.
    ''' </summary>
    Public Shared Function GetName(ByVal deviceType As DeviceType, ByVal deviceID As Guid, ByVal connection As DbConnection) As String
        Using cmd As DbCommand = GetNewCommand(String.Format("SELECT Name FROM [{0}] WHERE ID = @ID", TableOf(deviceType)), connection, 90)
            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, deviceID))
            Dim result As Object = cmd.ExecuteScalar()
            If result Is Nothing OrElse IsDBNull(result) Then Return String.Empty
            Return CStr(result)
        End Using
    End Function

End Class
End Namespace
