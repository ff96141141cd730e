' Builds command packages for panels and elevator control units and hands them to ServerPackage,
' either queued at once through NewPackage or returned as rows from NewPackageRow for the caller
' to store. The password routines send a password package, then a name package for any panel that
' is not an ICU, then, except for four panel types, a two-byte configuration package. The timer
' routines send two values. The version and lockdown routines send an empty payload whose meaning
' lies in the action code alone.
Imports GenuineChannels
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Strings
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports System.IO.Ports
Partial Class Comms
 
    Public Shared Sub CreateNewPanelPasswordPackage(ByVal p As Panel)
        ' The password is right-trimmed, ended with a carriage return and padded by PadN to 7
        ' before Chr(3) is appended.
        Dim icomout As String = PadN(RTrim(p.Password) + Chr(13), 7)
        Dim configdata As Byte = 0
        icomout = icomout & Chr(3)
        ServerPackage.NewPackage(p.Parent.id, p.id, Nothing, Nothing, icomout, 34, 1288, Nothing, 8, Nothing, PackagePriority.Normal)
        If Not TypeOf (p) Is ICU Then
            Dim ecup As ECU
            Select Case p.PanelType
                Case PanelType.CA150EVKX
                    ecup = p
                    ' CA150EVKX name field: the first nine name characters space-padded to nine,
                    ' then K1, the kiosk value, F and a two-digit floor. COP sub-types send 00 in
                    ' place of a floor, so floor 3 gives F03.
                    icomout = String.Format("{0}K{1}{2}F{3}", Mid(p.Name, 1, 9).PadRight(9, " "c), 1, ecup.Kiosk, If(ecup.SubType = ECUSubType.COP, "00", ecup.Floor.Number.ToString.PadLeft(2, "0"c)))
                    icomout &= Chr(13)
                Case Else
                    icomout = Padblank(15, p.Name & Chr(13))
            End Select

            ServerPackage.NewPackage(p.Parent.id, p.id, Nothing, Nothing, icomout, 10, 192, Nothing, 16, Nothing, PackagePriority.Normal)
        End If
        ' These four panel types get only the password and name packages, never the configuration
        ' byte.
        If p.PanelType = PanelType.CA100 Then Exit Sub
        If p.PanelType = PanelType.CA8WLS Then Exit Sub
        If p.PanelType = PanelType.CA150WLN Then Exit Sub
        If p.PanelType = PanelType.CA150EVKX Then Exit Sub

        ' Each flag owns one bit and configdata starts at zero, so Xor acts like Or here.
        ' IOCBComms and ReaderLED with NonSupervised give 128+16+1+2 = 147. Other supervision
        ' modes leave bits 0 and 1 clear.
        If p.IOCBComms Then configdata = configdata Xor 128
        If p.CardCountdown Then configdata = configdata Xor 64
        If p.LockdownLED Then configdata = configdata Xor 32
        If p.ReaderLED Then configdata = configdata Xor 16
        If p.ExtendedEntryRelay Then configdata = configdata Xor 8
        If p.CardLockoutSkip Then configdata = configdata Xor 4
        Select Case p.SupervisionMode
            Case SupervisionMode.NonSupervised
                configdata = configdata Xor 1
                configdata = configdata Xor 2
            Case SupervisionMode.SingleSupervised
                configdata = configdata Xor 2
        End Select
        Dim datal As String = ZPad(p.ReaderJumpers, 6)
        ' Each 0 and 1 in the jumper string is swapped and other characters are kept, so 000101
        ' becomes 111010. The 01 prefix then gives 01111010, which calcbin2den turns into the
        ' second payload character.
        For i As Integer = 1 To 6
            If Mid(datal, i, 1) = "0" Then
                Mid(datal, i, 1) = "1"
            ElseIf Mid(datal, i, 1) = "1" Then
                Mid(datal, i, 1) = "0"
            End If
        Next
        datal = "01" + datal
        icomout = ChrW(configdata) + ChrW(calcbin2den(datal))
        ServerPackage.NewPackage(p.Parent.id, p.id, Nothing, Nothing, icomout, 34, 246, Nothing, 2, Nothing, PackagePriority.Normal)
    End Sub

    ''' <summary>
    ''' Follows CreateNewPanelPasswordPackage step for step but collects one to three rows instead
    ''' of queuing them. It has no declared return type, so callers receive an Object.
    ''' </summary>
    Public Shared Function CreateNewPanelPasswordPackageRow(ByVal p As Panel)
        Dim rows As New List(Of DataRow)
        Dim icomout As String = PadN(RTrim(p.Password) + Chr(13), 7)
        Dim configdata As Byte = 0
        icomout = icomout & Chr(3)
        rows.Add(ServerPackage.NewPackageRow(p.Parent.id, p.id, Nothing, Nothing, icomout, 34, 1288, Nothing, 8, Nothing, PackagePriority.Normal))
        If Not TypeOf (p) Is ICU Then
            Dim ecup As ECU
            Select Case p.PanelType
                Case PanelType.CA150EVKX
                    ecup = p
                    icomout = String.Format("{0}K{1}{2}F{3}", Mid(p.Name, 1, 9).PadRight(9, " "c), 1, ecup.Kiosk, If(ecup.SubType = ECUSubType.COP, "00", ecup.Floor.Number.ToString.PadLeft(2, "0"c)))
                    icomout &= Chr(13)
                Case Else
                    icomout = Padblank(15, p.Name & Chr(13))
            End Select

            rows.Add(ServerPackage.NewPackageRow(p.Parent.id, p.id, Nothing, Nothing, icomout, 10, 192, Nothing, 16, Nothing, PackagePriority.Normal))
        End If
        If p.PanelType = PanelType.CA100 Then Return rows
        If p.PanelType = PanelType.CA8WLS Then Return rows
        If p.PanelType = PanelType.CA150WLN Then Return rows
        If p.PanelType = PanelType.CA150EVKX Then Return rows

        If p.IOCBComms Then configdata = configdata Xor 128
        If p.CardCountdown Then configdata = configdata Xor 64
        If p.LockdownLED Then configdata = configdata Xor 32
        If p.ReaderLED Then configdata = configdata Xor 16
        If p.ExtendedEntryRelay Then configdata = configdata Xor 8
        If p.CardLockoutSkip Then configdata = configdata Xor 4
        Select Case p.SupervisionMode
            Case SupervisionMode.NonSupervised
                configdata = configdata Xor 1
                configdata = configdata Xor 2
            Case SupervisionMode.SingleSupervised
                configdata = configdata Xor 2
        End Select
        Dim datal As String = ZPad(p.ReaderJumpers, 6)
        For i As Integer = 1 To 6
            If Mid(datal, i, 1) = "0" Then
                Mid(datal, i, 1) = "1"
            ElseIf Mid(datal, i, 1) = "1" Then
                Mid(datal, i, 1) = "0"
            End If
        Next
        datal = "01" + datal
        icomout = ChrW(configdata) + ChrW(calcbin2den(datal))
        rows.Add(ServerPackage.NewPackageRow(p.Parent.id, p.id, Nothing, Nothing, icomout, 34, 246, Nothing, 2, Nothing, PackagePriority.Normal))
        Return rows
    End Function

    Public Shared Sub CreateSetFloorHoldTimerPackage(ByVal e As ECU)
        Dim icomout As String = Chr(&H5)
        Dim t As String = Chr(&H2)
        ' The payload is two character codes: telephone selection time first, then floor selection
        ' time.
        icomout = ChrW(e.TelephoneSelectionTime)
        t = ChrW(e.FloorSelectionTime)
        icomout = icomout & t

        ServerPackage.NewPackage(e.Parent.ID, e.ID, Nothing, Nothing, icomout, 12, 785, Nothing, 2, Nothing, PackagePriority.Normal)
    End Sub
    ''' <summary>
    ''' Builds the same two-character timer payload as CreateSetFloorHoldTimerPackage but returns
    ''' the row.
    ''' </summary>
    Public Shared Function CreateSetFloorHoldTimerPackageRow(ByVal e As ECU)
        Dim icomout As String = Chr(&H5)
        Dim t As String = Chr(&H2)
        icomout = ChrW(e.TelephoneSelectionTime)
        t = ChrW(e.FloorSelectionTime)
        icomout = icomout & t

        Return ServerPackage.NewPackageRow(e.Parent.ID, e.ID, Nothing, Nothing, icomout, 12, 785, Nothing, 2, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Sub CreatePanelVersonPackage(ByVal p As Panel)
        Dim icomout As String
        Dim requestedAction As Integer = 100
        icomout = ""

        ServerPackage.NewPackage(p.Parent.ID, p.ID, Nothing, Nothing, icomout, requestedAction, 0, 0, 0, Nothing, PackagePriority.Normal)
    End Sub

    Public Shared Sub CreateLockDownPackage(ByVal p As Panel, ByVal RequestedAction As Integer)
        Dim icomout As String = ""
        ' The caller chooses the action code, and unlike the other packages here this one is
        ' queued at High priority.
        ServerPackage.NewPackage(p.Parent.ID, p.ID, Nothing, Nothing, icomout, RequestedAction, 0, 0, 0, Nothing, PackagePriority.High)
    End Sub


End Class
