' Serializes the dual-custody settings of every door on an access panel into one 80-character
' block and hands it to DAL.ServerPackage.NewPackage. Each door's number picks its slot. Four
' eight-character fields hold one character per door, and three sixteen-character range fields
' hold two characters per door. Each setting's numeric value is stored as that character's code,
' and slots for doors not in the collection keep the fill character. The fields are joined in a
' fixed order before the single package call, so the widths and order here set the payload layout.
Imports System.Net.Sockets
Imports Valvivio.ComInterfaceValvivio

Partial Class Comms

    ''' <summary>
    ''' Requires p to be an ACU, since DirectCast throws for any other Panel type; p.Parent.ID must
    ''' also convert to a Guid for the call at the end.
    ''' </summary>
    Public Shared Sub CreateDualCustodyPackage(ByVal p As Panel)
        ' ChrW("0") converts the string "0" to the integer 0, so every field starts filled with
        ' character code 0, which is what an untouched door slot sends.
        Dim x As String = New String(ChrW("0"), 8)
        Dim MasterRange As String
        Dim SupervisorRange As String
        Dim AnyCardRange As String
        Dim b As String = New String(ChrW("0"), 8)
        Dim z As String
        Dim a As String = New String(ChrW("0"), 8)
        z = New String(ChrW("0"), 8)
        ' Range fields are twice as wide because each door takes a pair of characters, beginning
        ' group then ending group.
        MasterRange = New String(ChrW("0"), 16)
        SupervisorRange = New String(ChrW("0"), 16)
        AnyCardRange = New String(ChrW("0"), 16)
        Dim data As String = ""
        Dim Value As Integer = 26

        ' Door numbers serve as 1-based character positions, so they are expected in 1 to 8; two
        ' doors with the same number leave the later door's values in the shared slot.
        For Each d In DirectCast(p, ACU).Doors
            ' Mid$ as a statement overwrites characters in place without changing the string's
            ' length, so the field stays eight characters; a timeout of 30 becomes character code
            ' 30 at the door's position.
            Mid$(x, d.Number, 1) = ChrW(d.DualCustody.Timeout)
            Mid$(a, d.Number, 1) = ChrW(CType(d.DualCustody.OnMode, Integer))


            If d.DualCustody.DualCustodyTimeZone Is TimeZone.NotApplicable Then
                Mid$(z, d.Number, 1) = Chr(0)
            ElseIf d.DualCustody.DualCustodyTimeZone Is TimeZone.AllDay Then
                Mid$(z, d.Number, 1) = ChrW(255)
            Else
                ' The site is two parents above the door. Only the first entry whose schedule
                ' matches is used.
                Dim timeZoneSettingsBySite As TimeZoneSettingsBySite = CType(d.Parent.Parent, Site).TimeZones.FirstOrDefault(Function(s) s.TimeZone Is d.DualCustody.DualCustodyTimeZone)
                ' The site entry's Number, not anything on the time zone itself, supplies the
                ' stored code, so renumbering site entries changes what this door sends.
                Mid$(z, d.Number, 1) = ChrW(timeZoneSettingsBySite.Number)
            End If

            ' OffMode is computed after the time zone but lands in the fourth field; placement in
            ' data is set only by the concatenation order below.
            Mid$(b, d.Number, 1) = ChrW(CType(d.DualCustody.OffMode, Integer))

            ' A range is written only when both ends are set; otherwise the door's two characters
            ' keep code 0. And does not short-circuit, so both ends are tested even when the first
            ' is missing.
            If Not d.DualCustody.MasterRange.BeginningGroup Is Nothing And Not d.DualCustody.MasterRange.EndingGroup Is Nothing Then
                ' Door n occupies positions 2n-1 and 2n, so door 3 writes positions 5 and 6; doors
                ' numbered outside 1 to 8 match no Case and leave the field untouched.
                Select Case d.Number

                    Case 1

                        Mid$(MasterRange, 1, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)

                    Case 2

                        Mid$(MasterRange, 3, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)

                    Case 3

                        Mid$(MasterRange, 5, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)

                    Case 4

                        Mid$(MasterRange, 7, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)

                    Case 5

                        Mid$(MasterRange, 9, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)

                    Case 6

                        Mid$(MasterRange, 11, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)

                    Case 7

                        Mid$(MasterRange, 13, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)

                    Case 8

                        Mid$(MasterRange, 15, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)

                End Select
            End If

            ' Same slotting as the master range, applied to the supervisor range field.
            If Not d.DualCustody.SupervisorRange.BeginningGroup Is Nothing And Not d.DualCustody.SupervisorRange.EndingGroup Is Nothing Then
                Select Case d.Number

                    Case 1

                        Mid$(SupervisorRange, 1, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)

                    Case 2

                        Mid$(SupervisorRange, 3, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)

                    Case 3

                        Mid$(SupervisorRange, 5, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)

                    Case 4

                        Mid$(SupervisorRange, 7, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)

                    Case 5

                        Mid$(SupervisorRange, 9, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)

                    Case 6

                        Mid$(SupervisorRange, 11, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)

                    Case 7

                        Mid$(SupervisorRange, 13, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)

                    Case 8

                        Mid$(SupervisorRange, 15, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)

                End Select


            End If

            ' Same pattern for the any-card range; the three range blocks differ only in which
            ' field and which DualCustody range they use.
            If Not d.DualCustody.AnyCardRange.BeginningGroup Is Nothing And Not d.DualCustody.AnyCardRange.EndingGroup Is Nothing Then
                Select Case d.Number

                    Case 1

                        Mid$(AnyCardRange, 1, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)

                    Case 2

                        Mid$(AnyCardRange, 3, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)

                    Case 3

                        Mid$(AnyCardRange, 5, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)

                    Case 4

                        Mid$(AnyCardRange, 7, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)

                    Case 5

                        Mid$(AnyCardRange, 9, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)

                    Case 6

                        Mid$(AnyCardRange, 11, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)

                    Case 7

                        Mid$(AnyCardRange, 13, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)

                    Case 8

                        Mid$(AnyCardRange, 15, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)

                End Select


            End If

        Next

        ' Layout: timeout 1-8, on mode 9-16, time zone 17-24, off mode 25-32, master range 33-48,
        ' supervisor range 49-64, any-card range 65-80; 80 characters in all, matching the 80
        ' passed below.
        data = x & a & z & b & MasterRange & SupervisorRange & AnyCardRange


        Dim g As Guid


        ' This call is the method's only output; the identifiers come from the panel's parent and
        ' the panel, and the numeric and string constants are passed as they stand.
        DAL.ServerPackage.NewPackage(CType(p.Parent.ID, Guid), p.ID, 0, g, data, Value, CStr(11712), 0, 80, Nothing, Enums.PackagePriority.Normal)



    End Sub

End Class
