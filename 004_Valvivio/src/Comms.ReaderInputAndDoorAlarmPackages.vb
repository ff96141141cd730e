' Builds configuration payloads for an ACU panel from its readers, inputs, doors and IOCB timers.
' Each routine walks one collection of the panel and writes one character per device into a
' fixed-width string, at a position taken from the device Number (Mid assignment). It then hands
' that string, a numeric code and a length to DAL.ServerPackage. The Sub forms queue the payload
' at once through NewPackage. The Function forms return DataRows from NewPackageRow so the caller
' can gather them. The routines share no state, and some of them return nothing for certain panel
' types.
Imports System.Data.SqlClient
Imports System.Threading
Imports Valvivio.DAL
Imports System.Linq

Partial Friend Class Comms
    ''' <summary>
    ''' Concatenates all of the authorization group assignments for all of the devices that can be assigned one.
    ''' A start and end group are contained in the string for each authorization group.
    ''' </summary>
    ''' <param name="p">The panel whose readers are serialized</param>
    ''' <returns>Returns the list of DataRows created</returns>
    Public Shared Function CreateP3PackageRows(ByVal p As ACU)
        Dim auths As New List(Of DataRow)
        Dim present3 As Boolean = False
        Dim transaction As Guid
        ' Enable bits as text digits: reader n goes to position 9 - n, so reader 1 is the
        ' rightmost character and reader 3 is position 6.
        Dim present3String As String = New String("0"c, 8)
        ' ChrW("0") converts the string "0" to the integer 0, so the defaults are character code
        ' 0, not the digit '0' used above; one slot per reader, indexed by reader.Number.
        Dim present3ModeString As String = New String(ChrW("0"), 8)
        ' Four slots per reader for eight readers, in the order A begin, A end, B begin, B end;
        ' reader 2 owns positions 5 to 8.
        Dim present3GroupAssignmentsString As String = New String(ChrW("0"), 32)
        ' Same four-slots-per-reader layout, holding up to four toggle time zone numbers.
        Dim present3ToggleTimeZonesString As String = New String(ChrW("0"), 32)

        ' Assemble the string
        present3 = False
        For Each reader As Reader In p.Readers

            ' Readers without a Present3 object keep their default characters in every string.
            If Not reader.Present3 Is Nothing Then

                ' Check the present3 mode and set the enable bit accordingly
                Select Case reader.Present3.Mode

                    ' NotUsed still reaches the assignment to present3 below, so any reader that
                    ' has a Present3 object selects the populated branch at the end.
                    Case Enums.Present3Mode.NotUsed

                        If reader.Number = 1 Then
                            Mid(present3String, 8, 1) = "0"
                        Else
                            Mid(present3String, 9 - reader.Number, 1) = "0"
                        End If

                    Case Else

                        ' Any other mode enables present3 for this reader
                        If reader.Number = 1 Then
                            Mid(present3String, 8, 1) = "1"
                        Else
                            Mid(present3String, 9 - reader.Number, 1) = "1"
                        End If

                End Select


                ' Begin populating serialized present3 bit string
                present3 = True

                ' Set the mode character for this reader
                Select Case reader.Present3.Mode
                    ' Mode characters are codes 0 to 4 (ChrW of the converted string); NotUsed
                    ' matches no case and keeps code 0.
                    Case Enums.Present3Mode.DoorToggle
                        Mid(present3ModeString, reader.Number, 1) = ChrW("0")
                    Case Enums.Present3Mode.TimeZoneWithCardLockout
                        Mid(present3ModeString, reader.Number, 1) = ChrW("1")
                    Case Enums.Present3Mode.TimeZoneWithoutCardLockout
                        Mid(present3ModeString, reader.Number, 1) = ChrW("2")
                    Case Enums.Present3Mode.TimeZoneWithCardLockoutAndExitDelay
                        Mid(present3ModeString, reader.Number, 1) = ChrW("3")
                    Case Enums.Present3Mode.TimeZoneWithCardLockoutAndExitAndEntryDelay
                        Mid(present3ModeString, reader.Number, 1) = ChrW("4")
                End Select

                ' Check for group A first, then Group B
                If reader.Present3.GroupA IsNot Nothing Then
                    If reader.Present3.GroupA.BeginningGroup IsNot Nothing Then
                        ' Format pads to three digits and CInt parses the result back, so the
                        ' character code equals the group number: group 12 gives "012", then 12,
                        ' then ChrW(12); for reader 3 the index is 3*4-4+1 = 9.
                        Mid(present3GroupAssignmentsString, reader.Number * 4 - 4 + 1, 1) = ChrW(CInt(Format(reader.Present3.GroupA.BeginningGroup.Number, "000")))
                    End If
                    If reader.Present3.GroupA.EndingGroup IsNot Nothing Then
                        Mid(present3GroupAssignmentsString, reader.Number * 4 - 4 + 2, 1) = ChrW(CInt(Format(reader.Present3.GroupA.EndingGroup.Number, "000")))
                    End If
                End If
                If reader.Present3.GroupB IsNot Nothing Then
                    If reader.Present3.GroupB.BeginningGroup IsNot Nothing Then
                        Mid(present3GroupAssignmentsString, reader.Number * 4 - 4 + 3, 1) = ChrW(CInt(Format(reader.Present3.GroupB.BeginningGroup.Number, "000")))
                    End If
                    If reader.Present3.GroupB.EndingGroup IsNot Nothing Then
                        Mid(present3GroupAssignmentsString, reader.Number * 4 - 4 + 4, 1) = ChrW(CInt(Format(reader.Present3.GroupB.EndingGroup.Number, "000")))
                    End If
                End If

                ' Construct the toggle time zone part of the serialized bit string
                If reader.Present3.ToggleTimeZones IsNot Nothing Then
                    Dim i As Integer = 1
                    ' i advances even for Nothing entries, so each time zone keeps its list
                    ' position as its slot, and a null entry leaves code 0.
                    For Each tz As TimeZone In reader.Present3.ToggleTimeZones
                        If tz IsNot Nothing Then
                            Dim cTz As TimeZone = tz
                            ' Requires p.Parent to be a Site, or DirectCast throws, and requires a
                            ' site time zone whose timezone.id matches, or Find returns Nothing
                            ' and reading .Number fails; the site's Number, not the reader's, is
                            ' written.
                            Mid(present3ToggleTimeZonesString, reader.Number * 4 - 4 + i, 1) = ChrW(CInt(Format(DirectCast(p.Parent, Site).TimeZones.ToList.Find(Function(r) r.timezone.id = cTz.id).Number, "000")))
                        End If
                        i = i + 1
                    Next
                End If

            End If
        Next

        ' Both branches emit the same four rows (code 26 with identifiers 1077, 1079, 848, 880).
        ' When no reader has Present3, every row carries zeros, and ChrW(CInt("000")) is character
        ' code 0.
        If present3 = True Then
            ' Enable
            auths.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, transaction, ChrW(calcbin2den(present3String)), 26, CStr(1077), 0, 3,, Enums.PackagePriority.Normal))
            ' Mode
            auths.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, transaction, present3ModeString, 26, CStr(1079), 0, 8,, Enums.PackagePriority.Normal))
            ' Group Assignments
            auths.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, transaction, present3GroupAssignmentsString, 26, CStr(848), 2, 32,, Enums.PackagePriority.Normal))
            ' Toggle Time Zones
            auths.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, transaction, present3ToggleTimeZonesString, 26, CStr(880), 2, 32,, Enums.PackagePriority.Normal))
        Else
            ' Enable
            auths.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, transaction, ChrW("0"), 26, CStr(1077), 0, 3,, Enums.PackagePriority.Normal))
            ' Mode
            auths.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, transaction, ChrW("0"), 26, CStr(1079), 0, 8,, Enums.PackagePriority.Normal))
            ' Group Assignments
            auths.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, transaction, New String(ChrW(CInt("000")), 32), 26, CStr(848), 2, 32,, Enums.PackagePriority.Normal))
            ' Toggle Time Zones
            auths.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, transaction, New String(ChrW(CInt("000")), 32), 26, CStr(880), 2, 32,, Enums.PackagePriority.Normal))
        End If

        Return auths
    End Function
    ''' <summary>
    ''' Creates the reader package rows for a panel.
    ''' </summary>
    ''' <param name="p">The panel whose readers are serialized</param>
    ''' <returns>Returns the list of DataRows created</returns>
    Public Shared Function CreateReaderPackageRows(p As ACU)

        Dim readerCount As Integer
        Dim direction As String
        Dim readers As New List(Of DataRow)
        Dim Config As String = Nothing
        direction = Nothing
        Dim config1 As Integer
        Dim configGuid As Guid
        Dim antiPassbacks As String = New String("0"c, 8)
        readerCount = 0


        ' Default direction bytes are &H40 with the reader index in the low bits, e.g. i = 3 gives
        ' &H43, for reader numbers absent from p.Readers.
        For i As Integer = 1 To 8
            direction &= ChrW(&H40 Or i)
        Next


        ' Name blocks are appended in p.Readers enumeration order, not by reader Number, each from
        ' the name plus a carriage return passed to Padblank with width 15.
        For Each o As Reader In p.Readers
            Config &= Padblank(15, o.Name & vbCr)
            configGuid = o.ID

            'Assigned Door
            config1 = o.AssignedDoor.Number

            'Anti-Passback
            If o.AntiPassback = True Then
                ' Bit 7 marks anti-passback on top of the door number. AssignedDoor must not be
                ' Nothing, or the line before this throws.
                config1 = config1 Or &H80
            End If

            'Direction
            If o.Direction = Enums.Direction.In Then
                ' Bit 6 marks direction In; e.g. door 2 with anti-passback and In gives 2 Or &H80
                ' Or &H40 = &HC2.
                config1 = config1 Or &H40
            End If
            Mid(direction, o.Number, 1) = ChrW(config1)

            'RTE
            If o.RTE Then
                ' RTE flags go into antiPassbacks using the same right-to-left mapping as the
                ' Present3 enable bits: reader n lands at position 9 - n.
                Select Case o.Number
                    Case 1 : Mid(antiPassbacks, 8, 1) = "1"
                    Case 2 : Mid(antiPassbacks, 7, 1) = "1"
                    Case 3 : Mid(antiPassbacks, 6, 1) = "1"
                    Case 4 : Mid(antiPassbacks, 5, 1) = "1"
                    Case 5 : Mid(antiPassbacks, 4, 1) = "1"
                    Case 6 : Mid(antiPassbacks, 3, 1) = "1"
                    Case 7 : Mid(antiPassbacks, 2, 1) = "1"
                    Case 8 : Mid(antiPassbacks, 1, 1) = "1"
                End Select
            End If

            readerCount += 1
        Next

        ' Extra blank name blocks are appended after the real names: 2 for CA100 and CA200, 4 for
        ' CA4000, 8 for CA8000, and none for other panel types.
        Select Case p.PanelType
            Case Enums.PanelType.CA100
                For j = 1 To 2
                    Config &= Padblank(15, vbCr)
                Next
            Case Enums.PanelType.CA200
                For j = 1 To 2
                    Config &= Padblank(15, vbCr)
                Next
            Case Enums.PanelType.CA4000
                For j = 1 To 4
                    Config &= Padblank(15, vbCr)
                Next
            Case Enums.PanelType.CA8000
                For j = 1 To 8
                    Config &= Padblank(15, vbCr)
                Next
        End Select

        ' If there are no readers and the panel type adds no blank blocks, Config stays Nothing
        ' and Config.Length throws.
        readers.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Guid.Empty, Config, 15, CStr(7104), 0, Config.Length,, Enums.PackagePriority.Normal))
        ' The eight RTE digits become one character through calcbin2den, sent as a one-byte
        ' payload.
        readers.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Guid.Empty, ChrW(calcbin2den(antiPassbacks)), 15, CStr(2545), 0, 1,, Enums.PackagePriority.Normal))
        ' Eight direction bytes, one per reader slot, sent with code 26.
        readers.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Guid.Empty, direction, 26, CStr(929), 0, 8,, Enums.PackagePriority.Normal))
        Return readers

    End Function
    ''' <summary>
    ''' Creates an aux device package
    ''' </summary>
    Shared Sub CreateAuxInputPackage(p As ACU)

        Dim AuxDeviceNames As String
        Dim AuxDeviceInput As Input
        Dim transaction As Guid


        ' CA8WLS and CA150WLN panels get no aux name package.
        If p.PanelType = Enums.PanelType.CA8WLS Then Exit Sub
        If p.PanelType = Enums.PanelType.CA150WLN Then Exit Sub

        AuxDeviceNames = Nothing

        ' One padded name block per input, in p.Inputs order; with no inputs the string stays
        ' Nothing and the Length read below throws.
        For Each AuxDeviceInput In p.Inputs
            AuxDeviceNames &= Padblank(15, AuxDeviceInput.Name & vbCr)
        Next

        ' Queues the package directly instead of returning a row.
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, transaction, AuxDeviceNames, 13, CStr(2680), 0, AuxDeviceNames.Length,, Enums.PackagePriority.Normal)

    End Sub
    ''' <summary>
    ''' Creates an aux device package row
    ''' </summary>
    Shared Function CreateAuxInputPackageRow(p As ACU)

        Dim AuxDeviceNames As String
        Dim AuxDeviceInput As Input

        ' Returns Nothing for these panel types, so callers must check before adding the result to
        ' a row list.
        If p.PanelType = Enums.PanelType.CA8WLS Then Return Nothing
        If p.PanelType = Enums.PanelType.CA150WLN Then Return Nothing

        AuxDeviceNames = Nothing

        For Each AuxDeviceInput In p.Inputs
            AuxDeviceNames &= Padblank(15, AuxDeviceInput.Name & vbCr)
        Next

        Return DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Guid.Empty, AuxDeviceNames, 13, CStr(2680), 0, AuxDeviceNames.Length,, Enums.PackagePriority.Normal)

    End Function
    ''' <summary>
    ''' Sends input assignment information for all ports to the panel
    ''' </summary>
    Shared Sub CreateInputsAssignedOutputsPackage(p As ACU)

        Dim InputConnectionNames As String
        Dim AssignedInput As Input
        Dim transaction As Guid

        If p.PanelType = Enums.PanelType.CA8WLS Then Exit Sub
        If p.PanelType = Enums.PanelType.CA150WLN Then Exit Sub

        ' Sixteen code-0 slots: position = input Number, character code = assigned output Number;
        ' inputs without an output keep code 0.
        InputConnectionNames = New String(vbNullChar, 16)

        For Each AssignedInput In p.Inputs
            ' E.g. input 4 assigned to output 7 sets position 4 to ChrW(7).
            If Not AssignedInput.AssignedOutput Is Nothing Then Mid(InputConnectionNames, AssignedInput.Number, 1) = ChrW(AssignedInput.AssignedOutput.Number)
        Next

        ' Queues the package directly with code 23 and a length of 16.
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, transaction, InputConnectionNames, 23, CStr(1152), 0, InputConnectionNames.Length,, Enums.PackagePriority.Normal)

    End Sub
    ''' <summary>
    ''' Creates a InputsAssignedOutputs row
    ''' </summary>
    Shared Function CreateInputsAssignedOutputsPackageRow(p As ACU)

        Dim InputConnectionNames As String
        Dim AssignedInput As Input

        ' Same panel-type exclusions as the queued variant, returning Nothing instead of exiting.
        If p.PanelType = Enums.PanelType.CA8WLS Then Return Nothing
        If p.PanelType = Enums.PanelType.CA150WLN Then Return Nothing

        InputConnectionNames = New String(vbNullChar, 16)

        For Each AssignedInput In p.Inputs
            If Not AssignedInput.AssignedOutput Is Nothing Then Mid(InputConnectionNames, AssignedInput.Number, 1) = ChrW(AssignedInput.AssignedOutput.Number)
        Next

        Return DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Guid.Empty, InputConnectionNames, 23, CStr(1152), 0, InputConnectionNames.Length,, Enums.PackagePriority.Normal)

    End Function
    ''' <summary>
    ''' Creates a door alarms package
    ''' </summary>
    Shared Sub CreateDoorAlarmsPackage(p As ACU)
        ' Positions 1 to 8 hold each door's forced-entry output and positions 9 to 16 its
        ' held-open output; e.g. door 3 with held-open output 5 sets position 11 to ChrW(5).
        Dim DoorAlarmAssignedOutputs As String = New String(vbNullChar, 16)
        Dim DoorAlarmOutputConnectionNames As String = New String(vbNullChar, 16)
        Dim transaction As Guid
        Dim ND As Door

        For Each ND In p.Doors
            If Not ND.ForcedEntryOutput Is Nothing Then
                Mid(DoorAlarmAssignedOutputs, ND.Number, 1) = ChrW(ND.ForcedEntryOutput.Number)
            End If

            If Not ND.DoorHeldOpenOutput Is Nothing Then
                Mid(DoorAlarmAssignedOutputs, ND.Number + 8, 1) = ChrW(ND.DoorHeldOpenOutput.Number)
            End If
        Next

        ' Queued directly with code 25 and a fixed length of 16, whatever the door count.
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, transaction, DoorAlarmAssignedOutputs, 25, CStr(1136), 0, 16,, Enums.PackagePriority.Normal)
    End Sub
    ''' <summary>
    ''' Creates a door alarms package row
    ''' </summary>
    Shared Function CreateDoorAlarmsPackageRows(p As ACU)
        ' Returns a list holding one row, so callers can treat it like the other multi-row
        ' builders.
        Dim warningsalarms As New List(Of DataRow)
        Dim DoorAlarmAssignedOutputs As String = New String(vbNullChar, 16)
        Dim DoorAlarmOutputConnectionNames As String = New String(vbNullChar, 16)
        Dim nd As Door
        For Each nd In p.Doors
            If Not nd.ForcedEntryOutput Is Nothing Then
                Mid(DoorAlarmAssignedOutputs, nd.Number, 1) = ChrW(nd.ForcedEntryOutput.Number)
            End If

            If Not nd.DoorHeldOpenOutput Is Nothing Then
                Mid(DoorAlarmAssignedOutputs, nd.Number + 8, 1) = ChrW(nd.DoorHeldOpenOutput.Number)
            End If
        Next

        warningsalarms.Add(DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Guid.Empty, DoorAlarmAssignedOutputs, 25, CStr(1136), 0, 16,, Enums.PackagePriority.Normal))

        Return warningsalarms
    End Function
    ''' <summary>
    ''' Writes one timer character per IOCB input and output slot; CA100, CA200, CA8WLS and CA150WLN
    ''' panels are skipped.
    ''' </summary>
    Shared Sub CreateIOCBTimerPackage(panel As ACU)
        Dim inputs As String
        Dim outputs As String

        If panel.PanelType = Enums.PanelType.CA100 Then Exit Sub
        If panel.PanelType = Enums.PanelType.CA200 Then Exit Sub
        If panel.PanelType = Enums.PanelType.CA8WLS Then Exit Sub
        If panel.PanelType = Enums.PanelType.CA150WLN Then Exit Sub

        ' ChrW("255") converts the string to 255, so slots with no IOCB entry carry character code
        ' 255.
        inputs = New String(ChrW("255"), 64)
        outputs = New String(ChrW("255"), 64)
        Dim n As IOCB
        Dim o As IOCB

        For Each n In panel.IOCBInputs
            ' Timer values become raw character codes at the slot given by the IOCB Number.
            Mid(inputs, n.Number, 1) = ChrW(n.Timer)
        Next
        For Each o In panel.IOCBOutputs
            Mid(outputs, o.Number, 1) = ChrW(o.Timer)
        Next
        ' Outputs come first and inputs second, 64 + 64 = 128 characters, queued with code 24.
        DAL.ServerPackage.NewPackage(panel.Parent.id, panel.ID, 0, Guid.Empty, outputs & inputs, 24, CStr(6912), 0, 128, , Enums.PackagePriority.Normal)
    End Sub
End Class
