' Builds the configuration packages the server queues for a panel, covering IO rules, soft-alarm
' flags, firmware and lockdown requests, memory reads, auxiliary output names, anti-passback reset
' time, reverse-network addressing and input time zones. Each payload is a String in which each
' character stands for one byte value, assembled with Mid, ChrW and padding. The payload is then
' handed to DAL.ServerPackage with a message type, a numeric location and a declared length.
' Several builders come in pairs: the Sub queues packages through NewPackage, while the matching
' Function builds the same payload and returns the DataRow(s) from NewPackageRow for the caller to
' collect. Panel types that don't take a setting are skipped before any payload is built.
Imports Valvivio.Enums

Partial Friend Class Comms

#Region "Create Package"

    ''' <summary>
    ''' Packs each IO rule into a 5-character record and queues two packages: the rule table and a
    ''' single global soft-alarm flag byte.
    ''' </summary>
    Public Shared Sub CreateIORulePackage(ByVal aCU As ACU)
        If aCU.PanelType = PanelType.CA100 Then Exit Sub
        If aCU.PanelType = PanelType.CA8WLS Then Exit Sub
        If aCU.PanelType = PanelType.CA150WLN Then Exit Sub
        '-----------------inputs startegy--------------------
        '0102 (hex) - first byte is the input associated  (8 to 23 IO CB , 24 to 31 panel inputs ), second byte is the output associated , followed by 1 byte for serial number,and 2 bytes for IOCB Serial Number(if exists)
        Dim payload As String = Nothing
        For Each Rule As IORule In aCU.IORules
            ' Each record starts as five null characters, because the string "000" converts to 0.
            ' A slot that the Select blocks below don't set stays 0.
            Dim Temp As String = New String(ChrW("000"), 5)
            ' Input code: a Door keeps its number, an Input adds 8 and an IOCB adds 24. So Input 3
            ' becomes 11 and IOCB 2 becomes 26, and any other type leaves byte 1 at 0.
            Select Case Rule.Input.GetType
                Case GetType(Valvivio.Door)
                    Mid(Temp, 1, 1) = ChrW(Rule.Input.Number)
                Case GetType(Valvivio.Input)
                    Mid(Temp, 1, 1) = ChrW(Rule.Input.Number + 8)
                Case GetType(Valvivio.IOCB)
                    Mid(Temp, 1, 1) = ChrW(Rule.Input.Number + 24)
            End Select
            ' Output code: an AuxiliaryOutput subtracts 8 and an IOCB adds 8, so auxiliary output
            ' 9 becomes 1 and IOCB 2 becomes 10.
            Select Case Rule.Output.GetType
                Case GetType(Valvivio.AuxiliaryOutput)
                    Mid(Temp, 2, 1) = ChrW(Rule.Output.Number - 8)
                Case GetType(Valvivio.IOCB)
                    Mid(Temp, 2, 1) = ChrW(Rule.Output.Number + 8)
            End Select
            ' Bytes 3 to 5 come from the output panel's serial number string. Character 3 goes
            ' through AscB, and characters 4-5 and 6-7 are each read as a two-digit hex pair, so a
            ' pair "1A" gives byte 26.
            Mid(Temp, 3, 1) = ChrW(AscB(Mid(Rule.OutputPanel.SerialNumber, 3, 1)))
            Mid(Temp, 4, 1) = ChrW(System.Convert.ToInt32(HexToDecimal(Mid(Rule.OutputPanel.SerialNumber, 4, 2))))
            Mid(Temp, 5, 1) = ChrW(System.Convert.ToInt32(HexToDecimal(Mid(Rule.OutputPanel.SerialNumber, 6, 2))))
            payload = payload & Temp
        Next
        'If it is less than 80 bytes, then fill it with blanks
        If payload IsNot Nothing Then
            ' Pads with blank 5-character records up to the 80-character table. With three rules
            ' the payload is 15 characters, so 13 blank records are appended. An empty rule list
            ' leaves payload as Nothing, which the Else branch fills instead.
            Do While payload.Length < 80
                Dim Temp As String = New String(ChrW("000"), 5)
                payload = payload & Temp
            Loop
        Else
            payload = New String(ChrW("000"), 80)
        End If
        '------------------Global Inputs Soft alarm----------’
        Dim payload2 As String = "00"
        If aCU.IORules IsNot Nothing Then
            ' Character 1 flags alarm-tripped and character 2 flags held-open, giving "00", "01",
            ' "10" or "11". That string goes through calcbin2den and ChrW to become the
            ' one-character payload.
            If aCU.GlobalIODoorAlarmTripped Then
                Mid(payload2, 1, 1) = 1
            End If
            If aCU.GlobalIODoorHeldOpen Then
                Mid(payload2, 2, 1) = 1
            End If
        End If
        payload2 = ChrW(CInt(calcbin2den(payload2)))

        ' The rule table is queued before the flag byte. Both use message type CA800, the parent's
        ' id and the panel's ID.
        DAL.ServerPackage.NewPackage(aCU.Parent.id, aCU.ID, Nothing, Nothing, payload, MessageDataType.CA800, 11008, Nothing, 80, Nothing, PackagePriority.Normal)
        DAL.ServerPackage.NewPackage(aCU.Parent.id, aCU.ID, Nothing, Nothing, payload2, MessageDataType.CA800, 2496, Nothing, 1, Nothing, PackagePriority.Normal)
    End Sub
    ''' <summary>
    ''' Builds the same two payloads as CreateIORulePackage but returns the NewPackageRow rows
    ''' instead of queuing them. For the skipped panel types it returns an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function CreateIORulePackageRows(ByVal aCU As ACU)
        Dim rows As New List(Of System.Data.DataRow)

        If aCU.PanelType = PanelType.CA100 Then Return rows
        If aCU.PanelType = PanelType.CA8WLS Then Return rows
        If aCU.PanelType = PanelType.CA150WLN Then Return rows
        '-----------------inputs startegy--------------------
        '0102 (hex) - first byte is the input associated  (8 to 23 IO CB , 24 to 31 panel inputs ), second byte is the output associated , followed by 1 byte for serial number,and 2 bytes for IOCB Serial Number(if exists)
        Dim payload As String = Nothing
        For Each Rule As IORule In aCU.IORules
            Dim Temp As String = New String(ChrW("000"), 5)
            Select Case Rule.Input.GetType
                Case GetType(Valvivio.Door)
                    Mid(Temp, 1, 1) = ChrW(Rule.Input.Number)
                Case GetType(Valvivio.Input)
                    Mid(Temp, 1, 1) = ChrW(Rule.Input.Number + 8)
                Case GetType(Valvivio.IOCB)
                    Mid(Temp, 1, 1) = ChrW(Rule.Input.Number + 24)
            End Select
            Select Case Rule.Output.GetType
                Case GetType(Valvivio.AuxiliaryOutput)
                    Mid(Temp, 2, 1) = ChrW(Rule.Output.Number - 8)
                Case GetType(Valvivio.IOCB)
                    Mid(Temp, 2, 1) = ChrW(Rule.Output.Number + 8)
            End Select
            Mid(Temp, 3, 1) = ChrW(AscB(Mid(Rule.OutputPanel.SerialNumber, 3, 1)))
            Mid(Temp, 4, 1) = ChrW(System.Convert.ToInt32(HexToDecimal(Mid(Rule.OutputPanel.SerialNumber, 4, 2))))
            Mid(Temp, 5, 1) = ChrW(System.Convert.ToInt32(HexToDecimal(Mid(Rule.OutputPanel.SerialNumber, 6, 2))))
            payload = payload & Temp
        Next
        'If it is less than 80 bytes, then fill it with blanks
        If payload IsNot Nothing Then
            Do While payload.Length < 80
                Dim Temp As String = New String(ChrW("000"), 5)
                payload = payload & Temp
            Loop
        Else
            payload = New String(ChrW("000"), 80)
        End If
        '------------------Global Inputs Soft alarm----------’
        Dim payload2 As String = "00"
        If aCU.IORules IsNot Nothing Then
            If aCU.GlobalIODoorAlarmTripped Then
                Mid(payload2, 1, 1) = 1
            End If
            If aCU.GlobalIODoorHeldOpen Then
                Mid(payload2, 2, 1) = 1
            End If
        End If
        payload2 = ChrW(CInt(calcbin2den(payload2)))

        ' Rows are added in the same order as the queued packages: rule table first, then the flag
        ' byte.
        rows.Add(DAL.ServerPackage.NewPackageRow(aCU.Parent.id, aCU.ID, Nothing, Nothing, payload, MessageDataType.CA800, 11008, Nothing, 80, Nothing, PackagePriority.Normal))
        rows.Add(DAL.ServerPackage.NewPackageRow(aCU.Parent.id, aCU.ID, Nothing, Nothing, payload2, MessageDataType.CA800, 2496, Nothing, 1, Nothing, PackagePriority.Normal))

        Return rows
    End Function

    Public Shared Sub CreateFirmwareVersionPackage(ByVal p As Panel)
        ' Only ACU and ECU panels get this request, which carries no payload and a declared length
        ' of 0.
        If TypeOf p Is ACU Or TypeOf p Is ECU Then
            DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, Nothing, Nothing, Nothing, MessageDataType.CA700, 0, Nothing, 0, Nothing, PackagePriority.Normal)
        End If
    End Sub

    Public Shared Sub CreateLockDownStatusPackage(ByVal p As Panel)
        ' Disabled panels are skipped. So is a panel that already has a PanelCommandOptions
        ' package pending, so repeated calls don't add a second one while the first waits.
        If Not Equals(p.Status, PanelStatus.Disabled) AndAlso Not DAL.ServerPackage.IsAlreadyPending(p, MessageDataType.PanelCommandOptions) Then DAL.ServerPackage.NewPackage(p.Parent.ID, p.ID, Nothing, Nothing, Nothing, MessageDataType.PanelCommandOptions, 2373, Nothing, 2, Nothing, PackagePriority.Normal)
    End Sub

    ''' <summary>
    ''' Bank and MemLoc pass straight through as the package's location arguments, with a declared
    ''' length of 16. Disabled panels get nothing.
    ''' </summary>
    Public Shared Sub CreateMemoryViewerPackage(ByVal p As Panel, ByVal Bank As Integer, ByVal MemLoc As Integer)
        ' The payload is the current user's ID, so the thread principal must be a
        ' ValvivioPrincipal or the CType throws.
        If Not Equals(p.Status, PanelStatus.Disabled) Then DAL.ServerPackage.NewPackage(p.Parent.ID, p.ID, Nothing, Nothing, CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID.ToString, MessageDataType.EC800, MemLoc, Bank, 16, Nothing, PackagePriority.Normal)
    End Sub


    ''' <summary>
    ''' p must be an ACU: the CType in the loop throws InvalidCastException for any other panel type
    ''' not excluded here.
    ''' </summary>
    Public Shared Sub CreateAuxOutputPackage(ByVal p As Panel)
        If p.PanelType = PanelType.CA8WLS Then Exit Sub
        If p.PanelType = PanelType.CA150WLN Then Exit Sub
        Dim payload As String = Nothing
        For Each O As AuxiliaryOutput In CType(p, ACU).AuxiliaryOutputs
            ' The loop stops at the first output numbered above 8, so only outputs before it in
            ' collection order are sent. Each one contributes its name plus a carriage return,
            ' passed through Padblank with width 15.
            If O.Number > 8 Then Exit For
            payload &= Padblank(15, O.Name & vbCr)
        Next
        ' The declared length is Len(payload), which is 0 when no output was added and payload is
        ' still Nothing.
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, payload, MessageDataType.NewAuxOutConfig, 2920, 0, Len(payload), Nothing, PackagePriority.Normal)
    End Sub
    ''' <summary>
    ''' Same payload as CreateAuxOutputPackage, returned as a row. CA8WLS and CA150WLN panels get
    ''' Nothing.
    ''' </summary>
    Public Shared Function CreateAuxOutputPackageRow(ByVal p As Panel)
        If p.PanelType = PanelType.CA8WLS Then Return Nothing
        If p.PanelType = PanelType.CA150WLN Then Return Nothing
        Dim payload As String = Nothing
        For Each O As AuxiliaryOutput In CType(p, ACU).AuxiliaryOutputs
            If O.Number > 8 Then Exit For
            payload &= Padblank(15, O.Name & vbCr)
        Next
        Return DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, payload, MessageDataType.NewAuxOutConfig, 2920, 0, Len(payload), Nothing, PackagePriority.Normal)
    End Function


    Public Shared Sub CreateResetAntiPassbackTimePackage(ByVal p As Panel)
        ' ICU panels are skipped. The time is read from the parent, which must be a Site for the
        ' casts below.
        If TypeOf p Is ICU Then Exit Sub
        Dim payload As String = Nothing
        ' NotSet is sent as "ÿ" (character 255). Any other setting is sent as its enum value, so a
        ' value of 3 becomes character 3.
        If CType(p.Parent, Site).ResetAntiPassbackTime = ResetAntiPassback.NotSet Then
            payload = "ÿ"
        Else
            payload = ChrW(CType(p.Parent, Site).ResetAntiPassbackTime)
        End If
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, Nothing, Nothing, payload, MessageDataType.ResetAPB, 151, Nothing, 1, Nothing, PackagePriority.Normal)
    End Sub

    ''' <summary>
    ''' Row version of CreateResetAntiPassbackTimePackage; ICU panels get Nothing instead of a row.
    ''' </summary>
    Public Shared Function CreateResetAntiPassbackTimePackageRow(ByVal p As Panel)
        If TypeOf p Is ICU Then Return Nothing
        Dim payload As String = Nothing
        If CType(p.Parent, Site).ResetAntiPassbackTime = ResetAntiPassback.NotSet Then
            payload = "ÿ"
        Else
            payload = ChrW(CType(p.Parent, Site).ResetAntiPassbackTime)
        End If
        Return DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, Nothing, Nothing, payload, MessageDataType.ResetAPB, 151, Nothing, 1, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Sub CreateRNIPChangePackage(ByVal p As Panel)
        ' Only reverse-network panels take this; any other panel queues nothing.
        If p.Communication.Type <> PanelCommunicationType.ReverseNetwork Then Exit Sub
        Dim payload1, payload2 As String

        'port
        Dim port As String = p.Communication.Port.ToString.PadLeft(4, " ")
        ' The port is sent as decimal text right-aligned in 4 characters, so port 80 becomes two
        ' spaces followed by "80".
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, Nothing, Nothing, port, MessageDataType.CA500, 240, Nothing, 4, Nothing, PackagePriority.Normal)

        'ipaddress
        payload1 = (p.Communication.TargetCommsIPAddress & vbCr).PadRight(16, " ")
        ' Each address is followed by a carriage return and padded on the right with spaces to 16
        ' characters. An 8-character address becomes the address, a CR and 7 spaces. Target then
        ' failover make up the 32-character package.
        payload2 = (p.Communication.FailoverCommsIPAddress & vbCr).PadRight(16, " ")
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, Nothing, Nothing, payload1 & payload2, MessageDataType.CA500, 208, Nothing, 32, Nothing, PackagePriority.Normal)
    End Sub

    ''' <summary>
    ''' Returns the port row, then the address row, in the same order as CreateRNIPChangePackage.
    ''' Non-reverse-network panels get Nothing rather than an empty list.
    ''' </summary>
    Public Shared Function CreateRNIPChangePackageRows(ByVal p As Panel)
        If p.Communication.Type <> PanelCommunicationType.ReverseNetwork Then Return Nothing
        Dim payload1, payload2 As String
        Dim rows As New List(Of System.Data.DataRow)

        'port
        Dim port As String = p.Communication.Port.ToString.PadLeft(4, " ")
        rows.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, Nothing, Nothing, port, MessageDataType.CA500, 240, Nothing, 4, Nothing, PackagePriority.Normal))

        'ipaddress
        payload1 = (p.Communication.TargetCommsIPAddress & vbCr).PadRight(16, " ")
        payload2 = (p.Communication.FailoverCommsIPAddress & vbCr).PadRight(16, " ")
        rows.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, Nothing, Nothing, payload1 & payload2, MessageDataType.CA500, 208, Nothing, 32, Nothing, PackagePriority.Normal))

        Return rows
    End Function

    Public Shared Sub CreateAssignTZToInputsPackage(ByVal a As ACU)
        If a.PanelType = PanelType.CA8WLS Then Exit Sub
        If a.PanelType = PanelType.CA150WLN Then Exit Sub
        Dim payload1, payload2 As String

        ' CA200 and CA100 panels take 8 input slots and others take 16. Both payloads start as
        ' null characters, so any slot no input sets is sent as 0.
        If a.PanelType = PanelType.CA200 Or a.PanelType = PanelType.CA100 Then
            payload1 = New String(vbNullChar, 8)
            payload2 = New String(vbNullChar, 8)
        Else
            payload1 = New String(vbNullChar, 16)
            payload2 = New String(vbNullChar, 16)
        End If

        'The reason this code has been converted to Base class objects is to allow for multiple types of TimeZones (e.g. TimeZone, 1 MaxTimeZone, 1 UGSTimeZone, etc)
        For Each I As Input In a.Inputs
            ' Payload 1 holds one time zone byte per input at position I.Number, with input 1 in
            ' the first character. AllDay is 255, NotApplicable is 0, and otherwise it is the
            ' Number of the site time zone with the matching ID.
            Select Case I.AssignedTimeZone
                Case TimeZone.AllDay
                    Mid(payload1, I.Number, 1) = "ÿ"
                Case TimeZone.NotApplicable
                    Mid(payload1, I.Number, 1) = Chr(0)
                Case Else
                    Dim TimeZoneSetting = CType(a.Parent, Site).TimeZones.FirstOrDefault(Function(t) t.ID = I.AssignedTimeZone.ID)
                    ' If no site time zone has that ID, the slot keeps its initial null character.
                    If TimeZoneSetting IsNot Nothing Then
                        Mid(payload1, I.Number, 1) = ChrW(TimeZoneSetting.Number)
                    End If
            End Select
            ' Payload 2 holds the link direction at the same position: 2 for InputToTimeZone, 1
            ' for TimeZoneToInput and 0 otherwise.
            Select Case I.Mode
                Case Valvivio.Enums.InputTimeZoneMode.InputToTimeZone
                    Mid(payload2, I.Number, 1) = ChrW(2)
                Case Valvivio.Enums.InputTimeZoneMode.TimeZoneToInput
                    Mid(payload2, I.Number, 1) = ChrW(1)
                Case Else
                    Mid(payload2, I.Number, 1) = Chr(0)
            End Select
        Next
        ' The declared lengths follow the payload length (8 or 16) chosen above.
        DAL.ServerPackage.NewPackage(a.Parent.id, a.ID, Nothing, Nothing, payload1, MessageDataType.CA800, 1056, 0, payload1.Length, Nothing, PackagePriority.Normal)
        DAL.ServerPackage.NewPackage(a.Parent.id, a.ID, Nothing, Nothing, payload2, MessageDataType.CA800, 1184, 0, payload2.Length, Nothing, PackagePriority.Normal)
    End Sub

#End Region

End Class
