' Turns an action on a door, reader, floor, input, auxiliary output or IOCB into queued command
' packages, each through a call to DAL.ServerPackage.NewPackage. Each routine builds a short
' payload of character codes (bit masks, low/high byte pairs or fixed-length filled strings) and a
' numeric address taken from the device number. The site, panel and device IDs come from walking
' up each object's Parent chain. Several routines return early for some panel types and queue
' nothing. In the disarm-all-doors path, the per-door clears are queued before the panel-wide
' command.
Imports System.Data.Odbc

Partial Class Comms


#Region "Command Packages"
    Public Shared Sub CreateDoorPulsePackage(ByVal D As Door, ByVal Action As Integer)

        ' Each door has one byte at 1816 + (Number - 1), so door 1 writes 1816 and door 3 writes
        ' 1818. The payload is the single code 1.
        DAL.ServerPackage.NewPackage(D.Parent.Parent.id, D.Parent.ID, 1, D.ID, Chr(1) _
                          , Action, CStr(1816 + (D.Number - 1)), 0, 8, "-P")

    End Sub

    Public Shared Sub CreateDoorTimedUnlockPackage(ByVal D As Door, ByVal Action As Integer, ByVal Minutes As Integer)

        ' Minutes become a low/high byte pair. For 300 minutes, mins = 300 Mod 256 = 44 and hrs =
        ' 300 \ 256 = 1, giving codes 44 then 1. Despite its name, hrs holds the high byte, not
        ' hours. The sign is dropped, and because of the second Mod, totals of 65536 and above
        ' wrap around.
        Dim sTimedUnlock As String
        Dim mins As Integer = Math.Abs(Minutes) Mod 256
        Dim hrs As Integer = Math.Abs(Minutes) \ 256
        hrs = hrs Mod 256
        ' Each door has a two-byte slot at 1776 + (Number - 1) * 2, so door 2 writes 1778.
        sTimedUnlock = ChrW(mins) & ChrW(hrs)

        '---2Bytes
        DAL.ServerPackage.NewPackage(D.Parent.Parent.id, D.Parent.ID, 1, D.ID, sTimedUnlock _
                      , Action, CStr(1776 + (D.Number - 1) * 2), 0, 8, "-P")

    End Sub

    Public Shared Sub CreateDoorArmedStatusAllPackage(ByVal a As ACU, ByVal UnlockAll As Boolean)

        Dim sDataOn, sDataOff As String

        If UnlockAll Then
            ' To unlock all doors, eight copies of code 129 go with action 4 to address 769.
            sDataOn = New String(CChar(ChrW(129)), 8)
            DAL.ServerPackage.NewPackage(a.Parent.ID, a.ID, 0, a.ID, sDataOn _
                           , 4, 769, 0, 8)
        Else
            ' Before the panel-wide lock, each door that is timed-disarmed gets two zero codes in
            ' its timed-unlock slot. The string "0" converts implicitly to code 0. This clears the
            ' door's timer ahead of the action 3 package.
            For Each d As Door In a.Doors
                If d.ArmedStatusReason = Enums.ArmedStatusReason.Timed Then
                    ' Enum values are compared by their ToString names, not by number.
                    If d.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                        DAL.ServerPackage.NewPackage(d.Parent.Parent.id, d.Parent.ID, 1, d.ID, ChrW("0") _
                               & ChrW("0"), 0, CStr(1776 + (d.Number - 1) * 2), 0, 8, "-P")
                    End If
                End If
            Next
            ' Eight copies of code 97 go with action 3 to the same address 769 that the unlock-all
            ' path uses.
            sDataOff = New String(CChar(Chr(97)), 8)
            DAL.ServerPackage.NewPackage(a.Parent.ID, a.ID, 0, a.ID, sDataOff _
                           , 3, 769, 0, 8)
        End If

    End Sub

    Public Shared Sub CreateChangeReaderMode(ByVal r As Reader, ByVal Mode As Integer)

        ' Mode is sent one higher than given, as a single byte at 4623 + Number, so reader 1
        ' writes 4624.
        DAL.ServerPackage.NewPackage(r.Parent.Parent.id, r.Parent.ID, 1, r.ID, ChrW(Mode + 1) _
                          , 33, CStr(4623 + r.Number), 0, 1, "-P")

    End Sub

    Public Shared Sub CreateFloorSecurePackage(ByVal f As Floor, ByVal e As ECU, ByVal Type As Integer)

        ' For this panel type nothing is queued.
        If e.PanelType = Enums.PanelType.CA150EVKX Then Exit Sub

        ' Type 0 queues action 84 and Type 1 queues action 85. Any other value queues nothing. The
        ' floor number goes in the last argument and the address is 0.
        If Type = 0 Then
            DAL.ServerPackage.NewPackage(f.Parent.Parent.id, e.ID, 0, Nothing, Nothing _
                          , 84, CStr(0), 0, f.Number)
        ElseIf Type = 1 Then
            DAL.ServerPackage.NewPackage(f.Parent.Parent.id, e.ID, 0, Nothing, Nothing _
                          , 85, CStr(0), 0, f.Number)
        End If

    End Sub

    Public Shared Sub CreateFloorTimedUnlockPackage(ByVal F As Floor, ByVal e As ECU, ByVal Action As Integer, ByVal Minutes As Integer)

        ' For this panel type nothing is queued.
        If e.PanelType = Enums.PanelType.CA150EVKX Then Exit Sub


        Dim sTimedUnlock As String
        ' Same low/high byte split as the door timed unlock: 300 minutes gives codes 44 and 1.
        Dim mins As Integer = Math.Abs(Minutes) Mod 256
        Dim hrs As Integer = Math.Abs(Minutes) \ 256
        hrs = hrs Mod 256
        sTimedUnlock = ChrW(mins) & ChrW(hrs)

        ' The site comes from the floor, but the panel ID comes from the ECU argument. Each floor
        ' has a two-byte slot at 1536 + (Number - 1) * 2, so floor 3 writes 1540.
        DAL.ServerPackage.NewPackage(F.Parent.Parent.id, e.ID, 1, F.ID, sTimedUnlock _
                          , Action, CStr(1536 + (F.Number - 1) * 2), 0, 2, "-P")

    End Sub

    Public Shared Sub CreateSecureAllFloorsPackage(ByVal e As ECU, ByVal SecureAll As Boolean)

        If e.PanelType = Enums.PanelType.CA150EVKX Then Exit Sub

        ' Uses the same actions 84 and 85 as the per-floor package, but with 0 as the last
        ' argument in place of a floor number.
        If SecureAll Then
            DAL.ServerPackage.NewPackage(e.Parent.ID, e.ID, 0, Nothing, Nothing _
                          , 84, 0, 0, 0)
        Else
            DAL.ServerPackage.NewPackage(e.Parent.ID, e.ID, 0, Nothing, Nothing _
                          , 85, 0, 0, 0)
        End If

    End Sub

    Public Shared Sub CreateInputShuntPackage(ByVal i As Input)

        ' Builds a 16-bit mask over every input on the same panel, with inputs 1–8 in the first
        ' byte and 9–16 in the second. The target input's bit is set when it is currently
        ' Disarmed, and every other input's bit is set when it is Armed. This flips only the
        ' target's state. Example: input 1 Armed, target input 2 Disarmed, input 3 Disarmed gives
        ' a first byte of 1 Or 2 = 3.
        Dim PortData As String = Nothing
        Dim inputByte1 As Integer = 0
        Dim inputByte2 As Integer = 0


        '---Set the Input port Truth Table Byte by Byte
        For Each theInput As Input In i.Parent.Inputs

            '---Is the Port between 1 and 8?
            If theInput.Number <= 8 Then
                If theInput Is i Then
                    If i.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                        inputByte1 = inputByte1 Or (2 ^ (theInput.Number - 1))
                    End If
                Else
                    If theInput.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        inputByte1 = inputByte1 Or (2 ^ (theInput.Number - 1))
                    End If
                End If

                '---Is the Port between 9 and 16?
            ElseIf theInput.Number > 8 Then
                If theInput Is i Then
                    If i.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                        ' Input 10 maps to 2 ^ (10 - 1 - 8) = 2, which is bit 1 of the second
                        ' byte.
                        inputByte2 = inputByte2 Or (2 ^ (theInput.Number - 1 - 8))
                    End If
                Else
                    If theInput.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        inputByte2 = inputByte2 Or (2 ^ (theInput.Number - 1 - 8))
                    End If
                End If
            End If

        Next

        '---Convert to Character
        PortData = ChrW(inputByte1) & ChrW(inputByte2)

        ' Writes the two-byte mask with action 7 to address 162.
        DAL.ServerPackage.NewPackage(i.Parent.Parent.id, i.Parent.ID, 0, i.ID, PortData _
                      , 7, 162, 0, 2, Nothing)

    End Sub

    Public Shared Sub CreateInputArmedStatusAllPackage(ByVal a As ACU, ByVal Normal As Boolean)

        ' These two panel types queue nothing.
        If a.PanelType = Enums.PanelType.CA8WLS Then Exit Sub
        If a.PanelType = Enums.PanelType.CA150WLN Then Exit Sub

        Dim PortData As String = Nothing
        Dim inputByte1 As Integer = 0
        Dim inputByte2 As Integer = 0

        ' When Normal is False both bytes stay 0. When it is True, CA100 panels get 3 and 0, CA200
        ' panels get 255 and 0, and all other panels get 255 and 255.
        If Normal Then

            '---Set the Input port Truth Table Byte by Byte
            For i As Integer = 0 To 15

                If a.PanelType = Enums.PanelType.CA100 Then
                    If i < 2 Then
                        inputByte1 = inputByte1 Or 2 ^ i
                    End If

                Else
                    If i < 8 Then
                        inputByte1 = inputByte1 Or 2 ^ i
                    End If
                End If


                If a.PanelType <> Enums.PanelType.CA200 And a.PanelType <> Enums.PanelType.CA100 Then
                    If i >= 8 Then
                        inputByte2 = inputByte2 Or 2 ^ (i - 8)
                    End If
                End If

            Next
        End If

        '---Convert to Character
        PortData = ChrW(inputByte1) & ChrW(inputByte2)

        ' Uses the same action 7 at address 162 as the single-input shunt.
        DAL.ServerPackage.NewPackage(a.Parent.id, a.ID, 0, a.ID, PortData _
                      , 7, 162, 0, 2, Nothing)

    End Sub

    Public Shared Sub CreateAuxOutputFlipRelayPackage(ByVal aux As AuxiliaryOutput)
        Dim theData As Long
        Dim theOutput As Long

        '-Check for existing output.
        If aux.Number <= 8 Then
            ' The payload is a data byte followed by a mask byte holding only this output's bit.
            ' Data is 0 when the output is Armed and equals the mask when it is Disarmed, so the
            ' output is driven to the opposite state. Any other status leaves data at 0.
            theOutput = (2 ^ (aux.Number - 1))
            If aux.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                theData = 0
            ElseIf aux.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                theData = theOutput
            End If

            DAL.ServerPackage.NewPackage(aux.Parent.Parent.ID, aux.Parent.ID, 0, aux.ID, CStr(ChrW(theData)) & CStr(ChrW(theOutput)) _
                          , 7, CStr(1728), 0, 2, Nothing)
            '---Do we need to change Byte 2?
        ElseIf aux.Number > 8 Then
            ' Outputs above 8 use the second bank at 1728 + 8 = 1736. Output 10 gives a mask of 2
            ' ^ (10 - 8 - 1) = 2.
            theOutput = (2 ^ (aux.Number - 8 - 1))
            If aux.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                theData = 0
            ElseIf aux.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                theData = theOutput
            End If

            DAL.ServerPackage.NewPackage(aux.Parent.Parent.ID, aux.Parent.ID, 0, aux.ID, CStr(ChrW(theData)) & CStr(ChrW(theOutput)) _
                          , 7, CStr(1728 + 8), 0, 2, Nothing)

        End If
    End Sub

    Public Shared Function CreateAuxiliaryOutputFlipOnRelayPackage(ByVal ID As Guid, ByVal number As Integer, ByVal siteID As Guid, ByVal panelID As Guid) As Boolean

        ' Numbers 1–8 select AUXILIARY_1_8 with bit number - 1, and higher numbers select
        ' AUXILIARY_9_16 with bit number - 9. Number 11 gives bit 2.
        Dim n As Integer = number - 1
        Dim memMap As String = Enums.CommandByte.AUXILIARY_1_8

        If number > 8 Then
            n -= 8
            memMap = Enums.CommandByte.AUXILIARY_9_16
        End If

        ' Data and mask are the same bit, which sets the output on. Number 11 sends codes 4 and 4.
        ' The function returns True regardless of the outcome.
        Dim sData As String = ChrW(2 ^ n) & ChrW(2 ^ n)

        DAL.ServerPackage.NewPackage(siteID, panelID, 0, ID, sData, 7, memMap, 0, 2)
        Return True

    End Function

    Public Shared Function CreateAuxiliaryOutputFlipOffRelayPackage(ByVal ID As Guid, ByVal number As Integer, ByVal siteID As Guid, ByVal panelID As Guid) As Boolean

        Dim n As Integer = number - 1
        Dim memMap As String = Enums.CommandByte.AUXILIARY_1_8

        If number > 8 Then
            n -= 8
            memMap = Enums.CommandByte.AUXILIARY_9_16
        End If

        ' Data 0 with this output's mask bit turns only that output off.
        Dim sData As String = Chr(0) & ChrW(2 ^ n)

        DAL.ServerPackage.NewPackage(siteID, panelID, 0, ID, sData, 7, memMap, 0, 2)
        Return True


    End Function

    Public Shared Function CreateAuxiliaryOutputsFlipOffRelayPackage(ByVal aoNumbers As List(Of Integer), ByVal siteID As Guid, ByVal panelID As Guid) As Boolean

        ' Collects the outputs into one mask per bank so each bank needs at most one package.
        ' Example: [1, 3, 10] gives ao1_8 = 5 and ao9_16 = 2.
        Dim ao1_8 As Long = 0
        Dim ao9_16 As Long = 0

        For Each n As Integer In aoNumbers
            If n <= 8 Then
                ' Xor means a number listed twice cancels out, so its bit is not sent.
                ao1_8 = ao1_8 Xor 2 ^ (n - 1)
            Else
                ao9_16 = ao9_16 Xor 2 ^ (n - 8 - 1)
            End If
        Next

        ' A bank whose mask is 0 is skipped. The panel ID is also passed as the device ID.
        If ao1_8 > 0 Then
            DAL.ServerPackage.NewPackage(siteID, panelID, 0, panelID, Chr(0) & ChrW(ao1_8), 7, Enums.CommandByte.AUXILIARY_1_8, 0, 2)
        End If

        If ao9_16 > 0 Then
            DAL.ServerPackage.NewPackage(siteID, panelID, 0, panelID, Chr(0) & ChrW(ao9_16), 7, Enums.CommandByte.AUXILIARY_9_16, 0, 2)
        End If

        Return True

    End Function

    Public Shared Sub CreateAuxOutputFlipAllPackage(ByVal a As ACU, ByVal AllOn As Boolean)

        If a.PanelType = Enums.PanelType.CA8WLS Then Exit Sub
        If a.PanelType = Enums.PanelType.CA150WLN Then Exit Sub


        Dim waRelayData, currentOutput As Long
        Dim theOuput As AuxiliaryOutput

        '-loop through the outputs to see which are on
        '-and convert that data into data for bit comparison
        currentOutput = 0
        ' The mask covers only outputs numbered below 9. Xor makes duplicate numbers cancel.
        For Each theOuput In a.AuxiliaryOutputs

            '-If we find an active output then add it to the current
            If theOuput.Number < 9 Then currentOutput = currentOutput Xor 2 ^ (theOuput.Number - 1)

        Next

        If AllOn = True Then
            ' 255 with the mask sets every masked output on, and 0 sets them all off.
            waRelayData = 255
        Else
            waRelayData = 0
        End If

        DAL.ServerPackage.NewPackage(a.Parent.ID, a.ID, 0, a.ID, ChrW(waRelayData) & ChrW(currentOutput) _
                      , 7, CStr(1728), 0, 2, Nothing)

        If a.AuxiliaryOutputs.Count > 8 Then
            ' With more than eight outputs, the same data and mask bytes are also written to the
            ' second bank at 1736.
            DAL.ServerPackage.NewPackage(a.Parent.ID, a.ID, 0, a.ID, ChrW(waRelayData) & ChrW(currentOutput) _
                           , 7, CStr(1728 + 8), 0, 2, Nothing)
        End If


    End Sub

    Public Shared Sub CreateIOCBPulsePackage(ByVal i As IOCB)

        ' Only IOCBs of Output type queue anything. Action 73 carries the device number in the
        ' last argument and has no payload.
        If i.Type = Enums.IOCBType.Output Then
            DAL.ServerPackage.NewPackage(i.Parent.Parent.ID, i.Parent.ID, 0, i.ID, Nothing _
                         , 73, 0, 0, i.Number)

        End If

    End Sub

    Public Shared Sub CreateIOCBRevertPackage(ByVal i As IOCB)

        Dim sData As String
        Dim Out As IOCB

        If i.Type = Enums.IOCBType.Output Then
            ' Builds 64 bytes, one per output position, where each output's Number is its 1-based
            ' position. Positions with no output stay 0.
            sData = New String(CChar(Chr(0)), 64)
            For Each Out In i.Parent.IOCBOutputs
                If Out Is i Then
                    ' The target output's byte is set to 0.
                    Mid$(sData, Out.Number, 1) = Chr(0)
                Else
                    ' For the other outputs, Manual+Armed gives 128, Manual+other gives 64,
                    ' non-Manual+Armed gives 16, and non-Manual+other gives 0.
                    If Out.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                        If Out.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                            Mid$(sData, Out.Number, 1) = ChrW(128)
                        Else
                            Mid$(sData, Out.Number, 1) = Chr(64)
                        End If
                    Else
                        If Out.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                            Mid$(sData, Out.Number, 1) = Chr(16)
                        Else
                            Mid$(sData, Out.Number, 1) = Chr(0)
                        End If
                    End If
                End If
            Next
            ' The 64-byte block is written with action 7 to address 9632.
            DAL.ServerPackage.NewPackage(i.Parent.Parent.ID, i.Parent.ID, 0, i.ID, sData _
                         , 7, 9632, 0, 64, Nothing)
        End If

    End Sub


#End Region


End Class
