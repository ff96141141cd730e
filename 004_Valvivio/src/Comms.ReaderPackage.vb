' Builds one panel's reader and door settings as character strings and queues each block as a
' server package. A first pass over the panel's readers collects name entries and one door
' character per reader position. It also builds an eight-digit binary string marking the readers
' that have request-to-exit enabled. Blank name entries are then added according to the panel
' type, and the reader, exit and door packages are queued. A second pass builds four Present3
' blocks from the readers' settings, and it queues default blocks of the same lengths if no reader
' uses Present3.
Imports Valvivio.DAL

Partial Class Comms
    ''' <summary>
    ''' Reader numbers serve as 1-based positions in eight-character strings and as slot indexes in
    ''' 32-character strings, so they are expected to lie from 1 to 8.
    ''' </summary>
    Public Shared Sub CreateReaderPackage(ByVal p As ACU)
        Dim sReaders As String = Nothing
        Dim sDoors As String = Nothing
        Dim iModel As Integer
        Dim gPanel As Guid
        ' j holds one binary digit per reader, with reader 1 as the rightmost character and reader
        ' 8 as the leftmost.
        Dim j As String = New String("0"c, 8)
        Dim k As Integer = 0
        Dim bTZdefined As Boolean

        ' Each door character starts as &H40 Or its position, so position 3 gets &H43, and
        ' positions with no reader keep that value.
        For x As Integer = 1 To 8
            sDoors = sDoors & ChrW(&H40 Or x)
        Next

        ' Name entries are appended in the order of p.Readers, not by reader number, each one
        ' being Padblank(15, ...) of the name followed by a carriage return.
        For Each r As Reader In p.Readers
            'Readers Data

            sReaders = sReaders & Padblank(15, r.Name & Chr(13))
            gPanel = r.ID
            ' The door character holds the assigned door number, with &H80 added for anti-passback
            ' and &H40 for the In direction; door 2 with both gives &HC2, stored at the reader's
            ' position.
            iModel = r.AssignedDoor.Number
            If r.AntiPassback Then iModel = iModel Or &H80
            If r.Direction = Enums.Direction.In Then iModel = iModel Or &H40
            Mid(sDoors, r.Number, 1) = ChrW(iModel)
            ' Reader n sets digit 9 - n, so reader 3 alone gives "00000100"; j goes through
            ' calcbin2den and becomes the single character of the request-to-exit package.
            If r.RTE Then
                Select Case r.Number
                    Case 1
                        Mid(j, 8, 1) = "1"
                    Case 2
                        Mid(j, 7, 1) = "1"
                    Case 3
                        Mid(j, 6, 1) = "1"
                    Case 4
                        Mid(j, 5, 1) = "1"
                    Case 5
                        Mid(j, 4, 1) = "1"
                    Case 6
                        Mid(j, 3, 1) = "1"
                    Case 7
                        Mid(j, 2, 1) = "1"
                    Case 8
                        Mid(j, 1, 1) = "1"
                End Select
            End If

            k += 1
        Next

        ' Two blank entries are added for CA100 and CA200, four for CA4000 and eight for CA8000,
        ' and none for other types. The reader package length is taken from sReaders afterwards,
        ' so these entries are counted.
        Select Case p.PanelType
            Case Global.Valvivio.Enums.PanelType.CA100
                For y As Integer = 1 To 2
                    sReaders = sReaders & Padblank(15, Chr(13))
                Next
            Case Global.Valvivio.Enums.PanelType.CA200
                For y As Integer = 1 To 2
                    sReaders = sReaders & Padblank(15, Chr(13))
                Next
            Case Global.Valvivio.Enums.PanelType.CA4000
                For y As Integer = 1 To 4
                    sReaders = sReaders & Padblank(15, Chr(13))
                Next
            Case Global.Valvivio.Enums.PanelType.CA8000
                For y As Integer = 1 To 8
                    sReaders = sReaders & Padblank(15, Chr(13))
                Next
        End Select

        ' READERS
        ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, sReaders, 15, "7104", 0, sReaders.Length, Nothing, Enums.PackagePriority.Normal)

        ' DOOR REQUEST TO EXIT
        ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, ChrW(CInt(calcbin2den(j))), 15, "2545", 0, 1, Nothing, Enums.PackagePriority.Normal)

        ' DOORS
        ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, sDoors, 26, "929", 0, 8, Nothing, Enums.PackagePriority.Normal)

        ' Present
        Dim f1 As String = New String("0"c, 8)
        ' f1 flags readers with Present3 active, using j's bit order. f2 holds one mode character
        ' per reader. f3 and f4 give each reader a four-character slot.
        Dim f2 As String = New String(ChrW("0"), 8)
        Dim f3 As String = New String(ChrW("0"), 32)
        Dim f4 As String = New String(ChrW("0"), 32)
        bTZdefined = False
        For Each r As Reader In p.Readers
            If r.Present3 IsNot Nothing Then
                If r.Present3.Mode = Enums.Present3Mode.NotUsed Then
                    If r.Number = 1 Then
                        Mid(f1, 8, 1) = "0"
                    Else
                        Mid(f1, 9 - r.Number, 1) = "0"
                    End If
                Else
                    If r.Number = 1 Then
                        Mid(f1, 8, 1) = "1"
                    Else
                        Mid(f1, 9 - r.Number, 1) = "1"
                    End If
                    ' A single active reader is enough for the built blocks to be sent instead of
                    ' the defaults.
                    bTZdefined = True

                    ' Modes map to character codes 0 to 4, and any other mode leaves the initial
                    ' "0" character.
                    Select Case r.Present3.Mode
                        Case Enums.Present3Mode.DoorToggle
                            Mid(f2, r.Number, 1) = ChrW(0)
                        Case Enums.Present3Mode.TimeZoneWithCardLockout
                            Mid(f2, r.Number, 1) = ChrW(1)
                        Case Enums.Present3Mode.TimeZoneWithoutCardLockout
                            Mid(f2, r.Number, 1) = ChrW(2)
                        Case Enums.Present3Mode.TimeZoneWithCardLockoutAndExitDelay
                            Mid(f2, r.Number, 1) = ChrW(3)
                        Case Enums.Present3Mode.TimeZoneWithCardLockoutAndExitAndEntryDelay
                            Mid(f2, r.Number, 1) = ChrW(4)
                    End Select

                    If r.Present3.GroupA IsNot Nothing Then
                        ' Reader n's slot starts at character (n*4)-3, so reader 2 uses characters
                        ' 5 to 8. Group number 12 becomes "012", which ChrW converts back to 12,
                        ' the character code.
                        If r.Present3.GroupA.BeginningGroup IsNot Nothing Then Mid(f3, (r.Number * 4) - 4 + 1, 1) = ChrW(Format(r.Present3.GroupA.BeginningGroup.Number, "000"))
                        If r.Present3.GroupA.EndingGroup IsNot Nothing Then Mid(f3, (r.Number * 4) - 4 + 2, 1) = ChrW(Format(r.Present3.GroupA.EndingGroup.Number, "000"))
                    End If

                    If r.Present3.GroupB IsNot Nothing Then
                        If r.Present3.GroupB.BeginningGroup IsNot Nothing Then Mid(f3, (r.Number * 4) - 4 + 3, 1) = ChrW(Format(r.Present3.GroupB.BeginningGroup.Number, "000"))
                        If r.Present3.GroupB.EndingGroup IsNot Nothing Then Mid(f3, (r.Number * 4) - 4 + 4, 1) = ChrW(Format(r.Present3.GroupB.EndingGroup.Number, "000"))
                    End If

                    If r.Present3.ToggleTimeZones IsNot Nothing Then
                        ' Z advances only for entries that are not Nothing, so time zones fill the
                        ' reader's slot from the left without gaps.
                        Dim Z As Integer = 1

                        For Each tz As TimeZone In r.Present3.ToggleTimeZones
                            If tz IsNot Nothing Then
                                ' The parent is cast to Site and searched with
                                ' DoorsHelper.tzFinder. The found time zone's Number, padded to
                                ' three digits, becomes a character code, so the search must find
                                ' a match before .Number is read.
                                Mid(f4, (r.Number * 4) - 4 + Z, 1) = ChrW(CStr(DirectCast(p.Parent, Site).TimeZones.ToList.Find(AddressOf (New Global.Valvivio.DoorsHelper(tz)).tzFinder).Number).PadLeft(3, "0"))

                                Z += 1
                            End If
                        Next
                    End If
                End If
            End If
        Next
        ' The four blocks are sent with lengths 1, 8, 32 and 32.
        If bTZdefined Then
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, ChrW(CInt(calcbin2den(f1))), 26, "1077", 0, 1, Nothing, Enums.PackagePriority.Normal)
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, f2, 26, "1079", 0, 8, Nothing, Enums.PackagePriority.Normal)
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, f3, 26, "848", 2, 32, Nothing, Enums.PackagePriority.Normal)
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, f4, 26, "880", 2, 32, Nothing, Enums.PackagePriority.Normal)
        Else
            ' With no active reader, default-filled blocks with the same codes and lengths are
            ' queued, so these four packages are always sent.
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, ChrW("0"), 26, "1077", 0, 1, Nothing, Enums.PackagePriority.Normal)
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, New String(ChrW("0"), 8), 26, "1079", 0, 8, Nothing, Enums.PackagePriority.Normal)
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, New String(ChrW("000"), 32), 26, "848", 2, 32, Nothing, Enums.PackagePriority.Normal)
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, New String(ChrW("000"), 32), 26, "880", 2, 32, Nothing, Enums.PackagePriority.Normal)
        End If

    End Sub

End Class
