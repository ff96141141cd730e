' Builds command packages for access-control and intrusion panels and passes each to
' ServerPackage.NewPackage, or returns ServerPackage.NewPackageRow's result in the Row variants.
' Toggle methods encode the wanted state of every IOCB output or input, or of every time zone,
' into a fixed-width character buffer in which an IOCB's Number or a zone's index picks the
' position. Status methods send an empty buffer with a fixed command code, constant and length.
' Several methods return without queuing anything for a listed set of panel types. Intrusion
' methods send a user PIN, chosen from the panel's Users by their Updated flag, together with a
' partition, zone or user number.
Imports Valvivio.Engine.Tools
Imports Valvivio.Engine.Comms
Imports Valvivio.DAL
Imports EPLX = EPLEXKnownObjects
Imports EPLT = EPLEXTools
Imports GT = GenericToolBox

Partial Class Comms
    ''' <summary>
    ''' Builds one 64-character buffer for every IOCB that shares i's parent. i's own position gets
    ''' the opposite of its state and the others restate theirs. The buffer is queued with the
    ''' output or input constant that matches i.Type; an IOCB of any other type queues nothing.
    ''' </summary>
    Public Shared Sub CreateIOCBTogglePackage(ByVal i As IOCB)
        ' Each IOCB's Number is its 1-based character position, so numbers 1 to 64 fit; a position
        ' with no IOCB stays a null character.
        Dim Response As String = StrDup(64, vbNullChar)

        If i.Type = Enums.IOCBType.Output Then
            For Each io As IOCB In i.Parent.IOCBOutputs
                ' The toggled output is written as the reverse of its current state: armed writes
                ' 0x40 and disarmed writes 0x80.
                If io Is i Then
                    If io.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        Mid(Response, io.Number, 1) = ChrW(&H40)
                    Else
                        Mid(Response, io.Number, 1) = ChrW(&H80)
                    End If
                ElseIf io.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then

                    ' Other manually set outputs are sent with their present state, using the
                    ' swapped pair: armed as 0x80 and disarmed as 0x40.
                    If io.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        Mid(Response, io.Number, 1) = ChrW(&H80)
                    Else
                        Mid(Response, io.Number, 1) = ChrW(&H40)
                    End If
                Else

                    ' Outputs whose reason is anything but Manual are written as 0x10 when armed
                    ' and as a null character otherwise.
                    If io.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        Mid(Response, io.Number, 1) = ChrW(&H10)
                    Else
                        Mid(Response, io.Number, 1) = vbNullChar
                    End If

                End If
            Next io

            ' Output buffers carry the IOCB's own ID and the constant &H25A0; the first two
            ' arguments are the IDs of the IOCB's grandparent and parent.
            ServerPackage.NewPackage(i.Parent.Parent.ID, i.Parent.ID, 0, i.ID, Response, 7, &H25A0, 0, 64)
        ElseIf i.Type = Enums.IOCBType.Input Then
            ' lockState holds a second code for each input; its 0x80 bit replaces the 0x80 bit of
            ' the response character at the end of each pass.
            Dim lockState As String = StrDup(64, vbNullChar)
            Dim calcByte As Integer = 0

            For Each io As IOCB In i.Parent.IOCBInputs
                If io Is i Then
                    ' The toggled input gets 0x40 when disarmed and 0xC0 when armed. Other inputs
                    ' that are disarmed get 0xC0 if manual and 0x40 if auto. Armed inputs that are
                    ' not toggled stay null.
                    If io.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                        Mid(Response, io.Number, 1) = ChrW(&H40)
                    ElseIf io.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        Mid(Response, io.Number, 1) = ChrW(&HC0)
                    End If
                ElseIf io.ArmedStatusReason = Enums.ArmedStatusReason.Manual AndAlso io.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                    Mid(Response, io.Number, 1) = ChrW(&HC0)
                ElseIf io.ArmedStatusReason = Enums.ArmedStatusReason.Auto AndAlso io.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                    Mid(Response, io.Number, 1) = ChrW(&H40)
                End If
                ' Inputs numbered above 32 get no lock code when the parent has 32 or fewer
                ' inputs.
                If io.Number > 32 And i.Parent.IOCBInputs.Count < 33 Then
                    Mid(lockState, io.Number, 1) = vbNullChar
                Else
                    If io Is i Then
                        ' The toggled input gets 0x20 for a manual reason and 0x80 otherwise;
                        ' every other input gets 0xA0 when manual and a null character otherwise.
                        If io.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                            Mid(lockState, io.Number, 1) = ChrW(&H20)
                        Else
                            Mid(lockState, io.Number, 1) = ChrW(&H80)
                        End If
                    Else
                        If io.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                            Mid(lockState, io.Number, 1) = ChrW(&HA0)
                        Else
                            Mid(lockState, io.Number, 1) = vbNullChar
                        End If
                    End If
                End If

                ' The response value is masked to its low seven bits and ORed with the lock value,
                ' so the 0x80 bit comes only from lockState. When AscB gives 0xC0 and 0x20, the
                ' result is 0x40 Or 0x20 = 0x60.
                calcByte = (AscB(CType(Mid(Response, io.Number, 1), Char)) And &H7F) Or AscB(CType(Mid(lockState, io.Number, 1), Char))
                Mid(Response, io.Number, 1) = ChrW(calcByte)
            Next io

            ' Input buffers use &H2550 in place of the output constant, and unlike output buffers
            ' they carry the merged lock bits.
            ServerPackage.NewPackage(i.Parent.Parent.ID, i.Parent.ID, 0, i.ID, Response, 7, &H2550, 0, 64)
        End If
    End Sub
    ''' <summary>
    ''' Sets every output position to a single code, or rebuilds every input of A with lock codes
    ''' chosen by AllOn, and queues the result for A itself.
    ''' </summary>
    Public Shared Sub CreateIOCBToggleAllPackage(ByVal A As ACU, ByVal Output As Boolean, ByVal AllOn As Boolean)
        Dim Response As String
        Dim calcByte As Integer
        Dim lockState As String

        ' These four panel types get no package; CreateIOCBOutputStatusPackage and
        ' CreateIOCBInputStatusPackage skip the same four.
        If A.PanelType = Enums.PanelType.CA100 Then
            Exit Sub
        ElseIf A.PanelType = Enums.PanelType.CA200 Then
            Exit Sub
        ElseIf A.PanelType = Enums.PanelType.CA8WLS Then
            Exit Sub
        ElseIf A.PanelType = Enums.PanelType.CA150WLN Then
            Exit Sub
        End If
        If Output = True Then
            If AllOn Then
                ' All 64 positions get 0x80 for on and 0x40 for off, the same two codes the single
                ' toggle writes for the output it switches.
                Response = StrDup(64, ChrW(&H80))
            Else
                Response = StrDup(64, ChrW(&H40))
            End If
            ' A.ID fills both the panel position and the item position, where the single toggle
            ' passes the IOCB's ID.
            ServerPackage.NewPackage(A.Parent.ID, A.ID, 0, A.ID, Response, 7, &H25A0, 0, 64)
        Else
            lockState = StrDup(64, vbNullChar)
            Response = StrDup(64, vbNullChar)

            For Each io As IOCB In A.IOCBInputs
                ' The first code follows the same rule as the non-toggled inputs in
                ' CreateIOCBTogglePackage, and armed inputs stay null.
                If io.ArmedStatusReason = Enums.ArmedStatusReason.Manual AndAlso io.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                    Mid(Response, io.Number, 1) = ChrW(&HC0)
                ElseIf io.ArmedStatusReason = Enums.ArmedStatusReason.Auto AndAlso io.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                    Mid(Response, io.Number, 1) = ChrW(&H40)
                End If

                ' With AllOn, manual inputs get 0x20 and all others none; otherwise manual inputs
                ' get 0xA0 and all others 0x80. The 32-input cutoff of the single toggle does not
                ' apply here.
                If AllOn Then
                    If io.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                        Mid(lockState, io.Number, 1) = ChrW(&H20)
                    Else
                        Mid(lockState, io.Number, 1) = vbNullChar
                    End If
                Else
                    If io.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                        Mid(lockState, io.Number, 1) = ChrW(&HA0)
                    Else
                        Mid(lockState, io.Number, 1) = ChrW(&H80)
                    End If
                End If
                ' Same merge as the single toggle: the low seven bits of the response value are
                ' ORed with the lock value.
                calcByte = (AscB(CType(Mid(Response, io.Number, 1), Char)) And &H7F) Or AscB(CType(Mid(lockState, io.Number, 1), Char))
                Mid(Response, io.Number, 1) = ChrW(calcByte)
            Next io
            ServerPackage.NewPackage(A.Parent.ID, A.ID, 0, Nothing, Response, 7, &H2550, 0, 64)
        End If
    End Sub
    ''' <summary>
    ''' Packs one bit for each time zone from 0 to 253 into 32 characters and queues them. A zone in
    ''' TZNumber gets the inverse of its current Status, and any other zone keeps its current
    ''' Status.
    ''' </summary>
    Public Shared Sub CreateTimeZoneTogglePackage(ByVal p As Panel, ByVal TZNumber As List(Of Integer))
        Dim Response As String = Nothing
        Dim res As Integer = 0
        ' Bits are filled eight to a character, with zone inc at bit inc Mod 8, so zone 10 lands
        ' in the second character with value 4.
        For inc As Integer = 0 To 253
            Dim byteToEncode As Integer
            byteToEncode = inc Mod 8
            ' A character is appended just before the first zone of the next group is handled, at
            ' inc = 8, 16 and so on up to 248, which gives 31 characters. The append after the
            ' loop adds the 32nd, for zones 248 to 253. Concatenating onto Nothing acts like an
            ' empty string.
            If inc > 0 And inc Mod 8 = 0 Then
                'End of byte section - Add Byte to response and reset res
                Response = Response & ChrW(res)
                res = 0
            End If
            ' A panel that is neither an ACU nor an ECU, or a zone with no status entry, leaves
            ' its bit clear.
            Dim tz As TimeZoneStatus = Nothing
            If TypeOf p Is ACU Then
                tz = CType(p, ACU).TimeZonesStatus.FirstOrDefault(Function(t) t.TimeZoneNumber = inc)
            End If
            If TypeOf p Is ECU Then
                tz = CType(p, ECU).TimeZonesStatus.FirstOrDefault(Function(t) t.TimeZoneNumber = inc)
            End If
            If Not tz Is Nothing Then
                ' Contains reports whether the number is in the list, so zone 0 can be requested
                ' as well.
                If TZNumber.Contains(inc) Then
                    'This is the timezone we want - reverse state
                    If Not tz.Status Then
                        ' CInt turns the Double power of two into an integer mask; for example, 2
                        ' ^ 5 gives 32.
                        res = res Or CInt(2 ^ (byteToEncode))
                    End If
                ElseIf tz.Status Then
                    'It's opposite to the time zone we want. keep it as true.
                    res = res Or CInt(2 ^ (byteToEncode))
                End If
            End If
        Next
        ' Flushes the last, partly filled character.
        Response = Response & ChrW(res)
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, 7, &H200, 2, 32)
    End Sub

    ''' <summary>
    ''' Queues an empty buffer under a fixed command code, constant and length. The status methods
    ''' that follow differ only in those values and in the panel types they skip.
    ''' </summary>
    Public Shared Sub CreateDoorStatusPackage(ByVal p As Panel)
        Dim Response As String
        Dim comm As Integer
        comm = 5
        Response = ""
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, comm, &H301, 0, 8)
    End Sub
    Public Shared Sub CreateReaderStatusModePackage(ByVal p As Panel)
        Dim Response As String
        Dim comm As Integer
        comm = 61
        Response = ""
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, comm, &H1210, 0, 8)
    End Sub
    Public Shared Sub CreateInputStatusPackage(ByVal p As Panel)
        Dim Response As String
        Dim comm As Integer

        ' CA8WLS and CA150WLN panels get no input status package, and none for aux outputs below
        ' either.
        If p.PanelType = Enums.PanelType.CA8WLS Then Exit Sub
        If p.PanelType = Enums.PanelType.CA150WLN Then Exit Sub

        comm = 36
        Response = ""
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, comm, &HA0, 0, 4)
    End Sub

    Public Shared Sub CreateAuxOutStatusPackage(ByVal p As Panel)
        Dim Response As String
        Dim comm As Integer

        If p.PanelType = Enums.PanelType.CA8WLS Then Exit Sub
        If p.PanelType = Enums.PanelType.CA150WLN Then Exit Sub

        comm = 6
        Response = ""
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, comm, &H6B0, 0, 2)
    End Sub
    Public Shared Sub CreateFloorStatusPackage(ByVal p As Panel)
        Dim Response As String
        Dim comm As Integer
        ' CA150EVKX is the only panel type skipped for floor status.
        If p.PanelType = Enums.PanelType.CA150EVKX Then Exit Sub
        comm = 6
        Response = ""
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, comm, &H396, 0, 5)
    End Sub
    Public Shared Sub CreateTimeZoneStatusPackage(ByVal p As Panel)
        Dim Response As String
        Dim comm As Integer
        comm = 38
        Response = ""
        ' Uses the same constant and length arguments as CreateTimeZoneTogglePackage but a
        ' different command code.
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, comm, &H200, 2, 32)
    End Sub
    Public Shared Sub CreateIOCBOutputStatusPackage(ByVal p As Panel)
        Dim Response As String
        Dim comm As Integer
        If p.PanelType = Enums.PanelType.CA100 Then
            Exit Sub
        ElseIf p.PanelType = Enums.PanelType.CA200 Then
            Exit Sub
        ElseIf p.PanelType = Enums.PanelType.CA8WLS Then
            Exit Sub
        ElseIf p.PanelType = Enums.PanelType.CA150WLN Then
            Exit Sub
        End If
        comm = 68
        Response = ""
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, comm, &H25A0, 0, 64)
    End Sub
    Public Shared Sub CreateIOCBInputStatusPackage(ByVal p As Panel)
        Dim Response As String
        Dim comm As Integer
        If p.PanelType = Enums.PanelType.CA100 Then
            Exit Sub
        ElseIf p.PanelType = Enums.PanelType.CA200 Then
            Exit Sub
        ElseIf p.PanelType = Enums.PanelType.CA8WLS Then
            Exit Sub
        ElseIf p.PanelType = Enums.PanelType.CA150WLN Then
            Exit Sub
        End If
        comm = 69
        Response = ""
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Response, comm, &H1AC0, 0, 8)
    End Sub
    Public Shared Sub CreatePanelCardCountPackage(ByVal p As Panel)
        ' Data is Nothing and the trailing arguments are zero, so only the command code sets this
        ' apart from CreateJumperSettingsPackage.
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Nothing, 86, 0, 0, 0)
    End Sub
    Public Shared Sub CreateJumperSettingsPackage(ByVal p As Panel)
        ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Nothing, 88, 0, 0, 0)
    End Sub
    'Intru packages
    Public Shared Sub CreateDSCUpdateAllUsersPackage(ByVal intru As ICU)
        ' Maxsys panels get no package here, though CreateDSCUpdateAllUsersPackageRow has no such
        ' check.
        If intru.PanelType = Enums.PanelType.DSCMaxsys Then Exit Sub
        ' The PIN comes from the first user not yet updated, or from the first updated user when
        ' every user is updated; Users needs at least one entry so there is an object to read PIN
        ' from. Despite the variable's name, this PIN is what goes out as the last argument.
        Dim intruUserNumber As Integer = If(intru.Users.ToList().Find(Function(iu) iu.Updated = False), intru.Users.ToList().Find(Function(iu) iu.Updated = True)).PIN
        Dim packageCommRef As Integer = 227 'Update User
        Dim data As String = Nothing
        ' Passes 1 as text in the slot that the single-user packages fill with a user number.
        ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, data, packageCommRef, CStr(1), 1, intruUserNumber)
    End Sub
    Public Shared Function CreateDSCUpdateAllUsersPackageRow(ByVal intru As ICU) As Object
        ' Unlike the sub above, this accepts only a user with Updated = False, so at least one
        ' user must still be pending.
        Dim intruUserNumber As Integer = intru.Users.ToList().Find(Function(iu) iu.Updated = False).PIN
        Dim packageCommRef As Integer = 227 'Update User
        Dim data As String = Nothing
        ' Returns NewPackageRow's result as Object instead of calling NewPackage.
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, 0, Nothing, data, packageCommRef, CStr(1), 1, intruUserNumber)
    End Function
    Public Shared Function CreateDSCUpdateUserPackageRow(ByVal intru As ICU, ByVal UserNumber As Integer) As Object
        Dim intruUserNumber As Integer = intru.Users.ToList().Find(Function(iu) iu.Updated = False).PIN
        Dim packageCommRef As Integer = 225 'Update User
        Dim data As String = Nothing
        ' UserNumber is sent as text in the slot where the all-users variant passes 1.
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, 0, Nothing, data, packageCommRef, CStr(UserNumber), 1, intruUserNumber)
    End Function
    Public Shared Function CreateDSCDeleteUserPackageRow(ByVal intru As ICU, ByVal UserNumber As Integer) As Object
        ' Picks the PIN the same way as CreateDSCUpdateAllUsersPackage.
        Dim intruUserNumber As Integer = If(intru.Users.ToList().Find(Function(iu) iu.Updated = False), intru.Users.ToList().Find(Function(iu) iu.Updated = True)).PIN
        Dim packageCommRef As Integer = 226
        Dim data As String = Nothing
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, 0, Nothing, data, packageCommRef, CStr(UserNumber), 1, intruUserNumber)
    End Function
    Public Shared Sub CreateDSCClockSyncPackage(ByVal intru As ICU)
        Dim intruUserNumber As Integer = If(intru.Users.ToList().Find(Function(iu) iu.Updated = False), intru.Users.ToList().Find(Function(iu) iu.Updated = True)).PIN
        ' DMPXR550 panels use command 403 and every other type uses 209; the Row variant below
        ' makes the same choice.
        Dim packageCommRef As Integer = If(intru.PanelType = Enums.PanelType.DMPXR550, 403, 209) 'Time and Date
        Dim data As String = Nothing
        ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, data, packageCommRef, CStr(1), 1, intruUserNumber)
    End Sub
    Public Shared Function CreateDSCClockSyncPackageRow(ByVal intru As ICU) As Object
        Dim intruUserNumber As Integer = If(intru.Users.ToList().Find(Function(iu) iu.Updated = False), intru.Users.ToList().Find(Function(iu) iu.Updated = True)).PIN
        Dim packageCommRef As Integer = If(intru.PanelType = Enums.PanelType.DMPXR550, 403, 209) 'Time and Date
        Dim data As String = Nothing
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, 0, Nothing, data, packageCommRef, CStr(1), 1, intruUserNumber)
    End Function
    Public Shared Sub CreateArmPartitionPackage(ByVal partition As IntrusionPartition, Optional ByVal PowSerWMaster As Boolean = False)

        ' Arm and disarm pick the first user with Updated = True, the opposite of the user-sync
        ' packages, and fall back to the first user not yet updated when there is none.
        Dim intruUserNumber As Integer = If(partition.Parent.Users.ToList().Find(Function(iu) iu.Updated = True), partition.Parent.Users.ToList().Find(Function(iu) iu.Updated = False)).PIN
        Dim packageCommRef As Integer
        ' Command 203 is used only when PowSerWMaster is set and the panel is neither DMPXR550 nor
        ' DSCMaxsys; every other case uses 200.
        If PowSerWMaster AndAlso (partition.Parent.PanelType <> Enums.PanelType.DMPXR550 AndAlso partition.Parent.PanelType <> Enums.PanelType.DSCMaxsys) Then
            packageCommRef = 203  ' Arm partion
        Else
            packageCommRef = 200  'Arm partition
        End If
        Dim data As String = Nothing
        ' The partition number goes out as text; the IDs come from the partition's panel and that
        ' panel's parent.
        ServerPackage.NewPackage(partition.Parent.Parent.ID, partition.Parent.ID, 0, Nothing, data, packageCommRef, CStr(partition.Number), 1, intruUserNumber)
    End Sub
    Public Shared Sub CreateDisarmPartitionPackage(ByVal partition As IntrusionPartition)
        Dim intruUserNumber As Integer = If(partition.Parent.Users.ToList().Find(Function(iu) iu.Updated = True), partition.Parent.Users.ToList().Find(Function(iu) iu.Updated = False)).PIN
        Dim packageCommRef As Integer = 204  'Disarm Partition
        Dim data As String = Nothing
        ServerPackage.NewPackage(partition.Parent.Parent.ID, partition.Parent.ID, 0, Nothing, data, packageCommRef, CStr(partition.Number), 1, intruUserNumber)
    End Sub

    Public Shared Sub CreateByPassZonePackage(ByVal zone As IntrusionZone)
        ' Bypass sends 0 where the other intrusion packages send a PIN.
        Dim intruUserNumber As Integer = 0
        Dim data As String = Nothing
        Dim packageCommRef As Integer
        ' Maxsys panels use command 228 and XR550 panels use 404.
        If zone.Parent.PanelType = Enums.PanelType.DSCMaxsys Then
            packageCommRef = 228  'Bypass Zone
        ElseIf zone.Parent.PanelType = Enums.PanelType.DMPXR550 Then
            packageCommRef = 404  'Bypass Zone
        Else
            Exit Sub
        End If

        ' A panel that is neither Maxsys nor XR550 gets no package.
        ServerPackage.NewPackage(zone.Parent.Parent.ID, zone.Parent.ID, 0, Nothing, data, packageCommRef, CStr(zone.Number), 1, intruUserNumber)
    End Sub

End Class
