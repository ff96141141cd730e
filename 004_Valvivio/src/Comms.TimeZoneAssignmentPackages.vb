' Builds the time-zone assignment packets that tell a panel which schedule governs each of its
' inputs, auxiliary outputs, doors and readers. Every builder starts from a zero-filled character
' buffer and uses each device's Number as a 1-based slot in it. It writes 255 for an all-day
' assignment, 0 for none, or the number of the matching site time-zone record found by reference
' in the parent Site's TimeZones. The finished buffers go to DAL.ServerPackage: the Sub variants
' call NewPackage directly, while the Row variants return rows from NewPackageRow to the caller,
' or Nothing when the panel type gets no packet. Each Sub/Row pair builds identical payloads, so a
' change to one encoding must be mirrored in its twin.
Partial Friend Class Comms

#Region "Reader Timezone assignment Package creation"

#Region "Input Assign TimeZone Package"
    ''' <summary>
    ''' Create the Input Assign Timezone package
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function CreateAssignTZToInputsPackageRows(ByVal A As ACU) As Object
        ' CA8WLS and CA150WLN panels get no input packet; callers receive Nothing instead of a
        ' list, so they must test for it before treating the result as rows.
        If A.PanelType = Enums.PanelType.CA8WLS OrElse A.PanelType = Enums.PanelType.CA150WLN Then
            Return Nothing
        End If
        Dim dataRows As New System.Collections.Generic.List(Of System.Data.DataRow)

        Dim ruleData, modeData As String
        ' CA200 and CA100 panels take one byte per input across 8 slots; every other type takes
        ' 16. The buffers keep that length, since the Mid statement overwrites characters in place
        ' and never grows the string.
        If A.PanelType = Enums.PanelType.CA200 Or A.PanelType = Enums.PanelType.CA100 Then
            ruleData = New String(ChrW(0), 8)
            modeData = New String(ChrW(0), 8)
        Else
            ruleData = New String(ChrW(0), 16)
            modeData = New String(ChrW(0), 16)
        End If

        Dim TZ As TimeZoneSettingsBySite

        For Each I As Input In A.Inputs
            Dim x As TimeZone = I.AssignedTimeZone
            Select Case x
                Case TimeZone.AllDay
                    ' The slot index is the input's Number, so input 3 writes the third character;
                    ' a later input with the same Number overwrites an earlier one.
                    Mid(ruleData, I.Number, 1) = ChrW(255)
                Case TimeZone.NotApplicable
                    Mid(ruleData, I.Number, 1) = ChrW(0)
                Case Else
                    ' The match is by reference identity (Is), not by name or value. When no site
                    ' record points to this TimeZone, the slot keeps whatever it already held,
                    ' which is 0 unless an earlier input with the same Number wrote it.
                    TZ = (From t As TimeZoneSettingsBySite In DirectCast(A.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                    If TZ IsNot Nothing Then
                        ' The record's Number becomes the byte itself: site time zone 5 yields
                        ' ChrW(5) in this input's slot.
                        Mid(ruleData, I.Number, 1) = ChrW(TZ.Number)
                    End If
            End Select

            ' Direction codes go in the mode buffer at the same slot as the rule:
            ' input-to-time-zone is 2, time-zone-to-input is 1, and any other mode is 0.
            Select Case I.Mode
                Case Enums.InputTimeZoneMode.InputToTimeZone
                    Mid(modeData, I.Number, 1) = ChrW(2)
                Case Enums.InputTimeZoneMode.TimeZoneToInput
                    Mid(modeData, I.Number, 1) = ChrW(1)
                Case Else
                    Mid(modeData, I.Number, 1) = ChrW(0)
            End Select
        Next
        ' Rules and modes travel as two packets of the same type. They are told apart by adding
        ' the Rules or Mode data subtype to the base subtype, and the length argument follows the
        ' buffer, 8 or 16.
        dataRows.Add(
            DAL.ServerPackage.NewPackageRow(A.Parent.id, A.ID, 0, Nothing, ruleData, PacketCommand.ServerPacketType.AssignInputAutoTimeZone, PacketCommand.ServerPacketSubType.AssignInputAutoTimeZone + PacketCommand.TZDataSubType.Rules, Nothing, ruleData.Length, Nothing, Enums.PackagePriority.Normal)
            )
        dataRows.Add(
            DAL.ServerPackage.NewPackageRow(A.Parent.id, A.ID, 0, Nothing, modeData, PacketCommand.ServerPacketType.AssignInputAutoTimeZone, PacketCommand.ServerPacketSubType.AssignInputAutoTimeZone + PacketCommand.TZDataSubType.Mode, Nothing, modeData.Length, Nothing, Enums.PackagePriority.Normal)
            )
        ' The list holds the rules row first, then the mode row.
        Return dataRows
    End Function

#End Region

#Region "Output Assign TimeZone Package"

    Public Shared Sub CreateAssignTZToOutputsPackage(ByVal A As ACU)
        ' Same exclusions as the input builder, but here the method simply returns without
        ' creating anything.
        If A.PanelType = Enums.PanelType.CA8WLS Then
            Exit Sub
        ElseIf A.PanelType = Enums.PanelType.CA150WLN Then
            Exit Sub
        Else
            Dim data As String
            ' Outputs always use a 16-slot buffer, whatever the panel type, and the length passed
            ' to NewPackage is the fixed 16.
            data = New String(ChrW(0), 16)

            Dim TZ As TimeZoneSettingsBySite

            For Each Output As AuxiliaryOutput In A.AuxiliaryOutputs
                Dim x As TimeZone = Output.AssignedTimeZone
                Select Case x
                    Case TimeZone.AllDay
                        Mid(data, Output.Number, 1) = ChrW(255)
                    Case TimeZone.NotApplicable
                        Mid(data, Output.Number, 1) = ChrW(0)
                    Case Else
                        ' Same reference lookup as for inputs; an output whose TimeZone has no
                        ' site record leaves its slot at 0.
                        TZ = (From t As TimeZoneSettingsBySite In DirectCast(A.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                        If TZ IsNot Nothing Then
                            Mid(data, Output.Number, 1) = ChrW(TZ.Number)
                        End If
                End Select
            Next
            ' Unlike CreateAssignTZToOutputsPackageRow, which returns the row, this hands the
            ' buffer straight to NewPackage and gives the caller nothing back.
            DAL.ServerPackage.NewPackage(A.Parent.id, A.ID, 0, Nothing, data, PacketCommand.ServerPacketType.AssignOutputAutoTimeZone, PacketCommand.ServerPacketSubType.AssignOutputAutoTimeZone, Nothing, 16, Nothing, Enums.PackagePriority.Normal)
        End If
    End Sub
    ''' <summary>
    ''' Row counterpart of CreateAssignTZToOutputsPackage with the same encoding; it returns a
    ''' single row rather than a list, or Nothing for CA8WLS and CA150WLN.
    ''' </summary>
    Public Shared Function CreateAssignTZToOutputsPackageRow(ByVal A As ACU) As Object
        If A.PanelType = Enums.PanelType.CA8WLS OrElse A.PanelType = Enums.PanelType.CA150WLN Then
            Return Nothing
        End If
        Dim data As String = New String(ChrW(0), 16)

        Dim TZ As TimeZoneSettingsBySite

        For Each Output As AuxiliaryOutput In A.AuxiliaryOutputs
            Dim x As TimeZone = Output.AssignedTimeZone
            Select Case x
                Case TimeZone.AllDay
                    Mid(data, Output.Number, 1) = ChrW(255)
                Case TimeZone.NotApplicable
                    Mid(data, Output.Number, 1) = ChrW(0)
                Case Else
                    TZ = (From t As TimeZoneSettingsBySite In DirectCast(A.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                    If TZ IsNot Nothing Then
                        Mid(data, Output.Number, 1) = ChrW(TZ.Number)
                    End If
            End Select
        Next
        Return DAL.ServerPackage.NewPackageRow(A.Parent.id, A.ID, 0, Nothing, data, PacketCommand.ServerPacketType.AssignOutputAutoTimeZone, PacketCommand.ServerPacketSubType.AssignOutputAutoTimeZone, Nothing, 16, Nothing, Enums.PackagePriority.Normal)
    End Function
#End Region

#Region "Door Assign TimeZone Package"

    ''' <summary>
    ''' There is no panel-type check here, so every panel gets a door packet.
    ''' </summary>
    Public Shared Sub CreateAssignTZToDoorsPackage(ByVal A As ACU)
        ' Nine rule slots, one per door Number; the shunt-flag character is added in front after
        ' the loop.
        Dim data As String = New String(ChrW(0), 9)
        Dim dTime As String
        Dim sumByte As Integer = 0
        ' Eight '0'/'1' characters flag shunt-only doors; the leftmost character stands for door 8
        ' and the rightmost for door 1.
        dTime = New String(CChar("0"), 8)

        Dim TZ As TimeZoneSettingsBySite

        For Each Door As Door In A.Doors
            Dim x As TimeZone = Door.AssignedTimeZone
            Select Case x
                Case TimeZone.AllDay
                    Mid(data, Door.Number, 1) = ChrW(255)
                Case TimeZone.NotApplicable
                    Mid(data, Door.Number, 1) = ChrW(0)
                Case Else
                    TZ = (From t As TimeZoneSettingsBySite In DirectCast(A.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                    If TZ IsNot Nothing Then
                        Mid(data, Door.Number, 1) = ChrW(TZ.Number)
                    End If
            End Select

            If Door.ShuntOnly Then
                ' All three branches compute position 9 - Number: door 1 lands on 8, door 3 on 6
                ' and door 6 on 3.
                If Door.Number < 5 Then
                    If Door.Number = 1 Then
                        Mid(dTime, 8, 1) = "1"
                    Else
                        Mid(dTime, 9 - Door.Number, 1) = "1"
                    End If
                Else
                    Mid(dTime, (8 - Door.Number) + 1, 1) = "1"
                End If
            End If

        Next

        ' The integer calcbin2den returns for the flag string becomes the character code that
        ' leads the payload.
        sumByte = calcbin2den(dTime)

        ' Prepending shifts every rule byte one place right, so door N's rule ends up at character
        ' N+1 of the data handed over.
        data = ChrW(sumByte) & data
        DAL.ServerPackage.NewPackage(A.Parent.id, A.ID, 0, Nothing, data, PacketCommand.ServerPacketType.AssignDoorAutoTimeZone, PacketCommand.ServerPacketSubType.AssignDoorAutoTimeZone, Nothing, 9, Nothing, Enums.PackagePriority.Normal)
    End Sub
    ''' <summary>
    ''' Row counterpart of CreateAssignTZToDoorsPackage, built the same way but returning the row
    ''' from NewPackageRow.
    ''' </summary>
    Public Shared Function CreateAssignTZToDoorsPackageRow(ByVal A As ACU) As Object
        Dim data As String = New String(ChrW(0), 9)
        Dim rulesdata As String = New String(ChrW(0), 9)
        ' Same layout as the Sub: door 1's flag is the rightmost character and door 8's the
        ' leftmost.
        Dim dTime As String = New String(CChar("0"), 8)

        Dim TZ As TimeZoneSettingsBySite

        For Each Door As Door In A.Doors
            Dim x As TimeZone = Door.AssignedTimeZone
            Select Case x
                Case TimeZone.AllDay
                    Mid(data, Door.Number, 1) = ChrW(255)
                Case TimeZone.NotApplicable
                    Mid(data, Door.Number, 1) = ChrW(0)
                Case Else
                    TZ = (From t As TimeZoneSettingsBySite In DirectCast(A.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                    If TZ IsNot Nothing Then
                        Mid(data, Door.Number, 1) = ChrW(TZ.Number)
                    End If
            End Select

            ' Only doors marked ShuntOnly set a '1'; all others leave their flag at '0' regardless
            ' of their time zone.
            If Door.ShuntOnly Then
                If Door.Number < 5 Then
                    If Door.Number = 1 Then
                        Mid(dTime, 8, 1) = "1"
                    Else
                        Mid(dTime, 9 - Door.Number, 1) = "1"
                    End If
                Else
                    Mid(dTime, (8 - Door.Number) + 1, 1) = "1"
                End If
            End If

        Next

        Dim sumByte As Integer = calcbin2den(dTime)

        ' As in the Sub, the flag character goes first and the rule bytes follow from the second
        ' character on.
        data = ChrW(sumByte) & data
        Return DAL.ServerPackage.NewPackageRow(A.Parent.id, A.ID, 0, Nothing, data, PacketCommand.ServerPacketType.AssignDoorAutoTimeZone, PacketCommand.ServerPacketSubType.AssignDoorAutoTimeZone, Nothing, 9, Nothing, Enums.PackagePriority.Normal)
    End Function
#End Region

#Region "Reader Assign TimeZone Package"

    ''' <summary>
    ''' Readers are encoded only when the panel is exactly an ACU or ECU. GetType matches the exact
    ''' runtime type, so any other type, including a subclass of either, leaves both buffers zero
    ''' while the two packets are still sent.
    ''' </summary>
    Public Shared Sub CreateAssignTZToReadersPackage(ByVal panel As Panel)
        ' Rules holds 8 reader slots for every panel type; Modes holds 16, with on-modes in
        ' characters 1–8 and off-modes in 9–16.
        Dim Rules As String = New String(ChrW(0), 8)
        Dim Modes As String = New String(ChrW(0), 16)
        Dim TZ As TimeZoneSettingsBySite
        Select Case panel.GetType
            Case GetType(ACU)
                For Each Reader As Reader In DirectCast(panel, ACU).Readers
                    Dim x As TimeZone = Reader.AssignedTimeZone
                    Select Case x
                        Case TimeZone.AllDay
                            Mid(Rules, Reader.Number, 1) = ChrW(255)
                        Case TimeZone.NotApplicable
                            Mid(Rules, Reader.Number, 1) = ChrW(0)
                        Case Else
                            TZ = (From t As TimeZoneSettingsBySite In DirectCast(panel.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                            If TZ IsNot Nothing Then
                                Mid(Rules, Reader.Number, 1) = ChrW(TZ.Number)
                            End If
                    End Select
                    'add 1 to match up the Motorola Key Pad numbering system
                    Mid(Modes, Reader.Number, 1) = ChrW(CInt(Reader.TimeZoneOnMode) + 1)
                    ' The off-mode sits 8 places past the on-mode slot. Reader 2 with on-mode
                    ' value 0 and off-mode value 3 writes ChrW(1) at character 2 and ChrW(4) at
                    ' character 10.
                    Mid(Modes, Reader.Number + 8, 1) = ChrW(CInt(Reader.TimeZoneOffMode) + 1)
                Next
            ' The ECU branch is identical to the ACU branch except for the cast, so encoding
            ' changes must be made in both.
            Case GetType(ECU)
                For Each Reader As Reader In DirectCast(panel, ECU).Readers
                    Dim x As TimeZone = Reader.AssignedTimeZone
                    Select Case x
                        Case TimeZone.AllDay
                            Mid(Rules, Reader.Number, 1) = ChrW(255)
                        Case TimeZone.NotApplicable
                            Mid(Rules, Reader.Number, 1) = ChrW(0)
                        Case Else
                            TZ = (From t As TimeZoneSettingsBySite In DirectCast(panel.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                            If TZ IsNot Nothing Then
                                Mid(Rules, Reader.Number, 1) = ChrW(TZ.Number)
                            End If
                    End Select
                    'add 1 to match up the Motorola Key Pad numbering system
                    Mid(Modes, Reader.Number, 1) = ChrW(CInt(Reader.TimeZoneOnMode) + 1)
                    Mid(Modes, Reader.Number + 8, 1) = ChrW(CInt(Reader.TimeZoneOffMode) + 1)
                Next
        End Select

        ' Rules and modes go as two packets of the same type, distinguished by their subtype
        ' values, with lengths 8 and 16 matching their buffers.
        DAL.ServerPackage.NewPackage(panel.Parent.id, panel.ID, 0, Nothing, Rules, PacketCommand.ServerPacketType.AssignReaderAutoTimeZone, 4656, Nothing, 8, Nothing, Enums.PackagePriority.Normal)
        DAL.ServerPackage.NewPackage(panel.Parent.id, panel.ID, 0, Nothing, Modes, PacketCommand.ServerPacketType.AssignReaderAutoTimeZone, 4608, Nothing, 16, Nothing, Enums.PackagePriority.Normal)
    End Sub
    ''' <summary>
    ''' Row counterpart of CreateAssignTZToReadersPackage; it returns both rows in a list, rules
    ''' first.
    ''' </summary>
    Public Shared Function CreateAssignTZToReadersPackageRows(ByVal panel As Panel) As Object
        Dim dataRows As New System.Collections.Generic.List(Of System.Data.DataRow)
        Dim Rules As String = New String(ChrW(0), 8)
        Dim Modes As String = New String(ChrW(0), 16)
        Dim TZ As TimeZoneSettingsBySite

        Select Case panel.GetType
            Case GetType(ACU)
                For Each Reader As Reader In DirectCast(panel, ACU).Readers
                    Dim x As TimeZone = Reader.AssignedTimeZone
                    Select Case x
                        Case TimeZone.AllDay
                            Mid(Rules, Reader.Number, 1) = ChrW(255)
                        Case TimeZone.NotApplicable
                            Mid(Rules, Reader.Number, 1) = ChrW(0)
                        Case Else
                            TZ = (From t As TimeZoneSettingsBySite In DirectCast(panel.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                            If TZ IsNot Nothing Then
                                Mid(Rules, Reader.Number, 1) = ChrW(TZ.Number)
                            End If
                    End Select
                    'add 1 to match up the Motorola Key Pad numbering system
                    Mid(Modes, Reader.Number, 1) = ChrW(CInt(Reader.TimeZoneOnMode) + 1)
                    Mid(Modes, Reader.Number + 8, 1) = ChrW(CInt(Reader.TimeZoneOffMode) + 1)
                Next
            ' Keep this branch in step with the ACU branch above and with both branches of the
            ' Sub.
            Case GetType(ECU)
                For Each Reader As Reader In DirectCast(panel, ECU).Readers
                    Dim x As TimeZone = Reader.AssignedTimeZone
                    Select Case x
                        Case TimeZone.AllDay
                            Mid(Rules, Reader.Number, 1) = ChrW(255)
                        Case TimeZone.NotApplicable
                            Mid(Rules, Reader.Number, 1) = ChrW(0)
                        Case Else
                            TZ = (From t As TimeZoneSettingsBySite In DirectCast(panel.Parent, Site).TimeZones Where t.TimeZone Is x).FirstOrDefault
                            If TZ IsNot Nothing Then
                                Mid(Rules, Reader.Number, 1) = ChrW(TZ.Number)
                            End If
                    End Select
                    'add 1 to match up the Motorola Key Pad numbering system
                    Mid(Modes, Reader.Number, 1) = ChrW(CInt(Reader.TimeZoneOnMode) + 1)
                    Mid(Modes, Reader.Number + 8, 1) = ChrW(CInt(Reader.TimeZoneOffMode) + 1)
                Next
        End Select

        dataRows.Add(DAL.ServerPackage.NewPackageRow(panel.Parent.id, panel.ID, 0, Nothing, Rules, PacketCommand.ServerPacketType.AssignReaderAutoTimeZone, 4656, Nothing, 8, Nothing, Enums.PackagePriority.Normal))
        dataRows.Add(DAL.ServerPackage.NewPackageRow(panel.Parent.id, panel.ID, 0, Nothing, Modes, PacketCommand.ServerPacketType.AssignReaderAutoTimeZone, 4608, Nothing, 16, Nothing, Enums.PackagePriority.Normal))
        Return dataRows
    End Function

#End Region

#End Region


End Class
