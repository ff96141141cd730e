' Builds controller command packages for panels and doors and hands them to ServerPackage. The Sub
' variants call NewPackage directly, while the Function variants return what NewPackageRow gives
' so the caller can collect them. Each payload is a String in which every character carries one
' byte value made with ChrW, placed in fixed slots chosen by door number or holiday record. The
' holiday, clock and disaster-recovery builders skip panels of type ICU. Holiday encoding appears
' twice: once for a single panel, and once per site, where one payload is shared by all of its
' panels.
Imports Valvivio.DAL

Partial Friend Class Comms

  ''' <summary>
  ''' Builds one payload of seven per-door fields for up to eight doors. The DirectCast means p must
  ''' be an ACU. Door Number selects the slot, and any slot with no matching door keeps character
  ''' code 0.
  ''' </summary>
  Public Shared Function CreateDualCustodyPackageRow(p As Panel)
    ' ChrW("0") converts the string "0" to the integer 0, so the fields start filled with code 0,
    ' not the digit zero. In the same way, ChrW("255") below yields code 255.
    Dim Timeout As String = New String(ChrW("0"), 8)
    Dim OnMode As String = New String(ChrW("0"), 8)
    Dim TimeZoneField As String = New String(ChrW("0"), 8)
    Dim OffMode As String = New String(ChrW("0"), 8)
    Dim MasterRangeField As String = New String(ChrW("0"), 16)
    Dim SupervisorRangeField As String = New String(ChrW("0"), 16)
    Dim AnyCardRangeField As String = New String(ChrW("0"), 16)
    Dim packagedata As String = ""
    Dim command As Integer = 26
    For Each d As Door In DirectCast(p, ACU).Doors
      ' The Mid statement overwrites a single character at the 1-based position Number, so door 1
      ' fills the first character of each 8-character field.
      Mid(Timeout, d.Number, 1) = ChrW(d.DualCustody.Timeout)
      Mid(OnMode, d.Number, 1) = ChrW(d.DualCustody.OnMode)
      If d.DualCustody.DualCustodyTimeZone = TimeZone.NotApplicable Then
        Mid(TimeZoneField, d.Number, 1) = ChrW("0")
      ElseIf d.DualCustody.DualCustodyTimeZone = TimeZone.AllDay Then
        Mid(TimeZoneField, d.Number, 1) = ChrW("255")
      Else
        ' For a specific time zone, the site is reached through the door's parent's parent. The
        ' code sends the Number of the site's time zone entry whose TimeZone matches.
        Dim dcTimezone As TimeZoneSettingsBySite = DirectCast(d.Parent.Parent, Site).TimeZones.FirstOrDefault(Function(tz) Object.Equals(tz.TimeZone, d.DualCustody.DualCustodyTimeZone))
        Mid(TimeZoneField, d.Number, 1) = ChrW(dcTimezone.Number)
      End If

      Mid(OffMode, d.Number, 1) = ChrW(d.DualCustody.OffMode)

      ' A range is written only when both groups are set; otherwise that door's two characters
      ' stay at code 0. Each door owns two characters: door 3 writes its beginning group at
      ' position 5 and its ending group at position 6. Door numbers outside 1 to 8 write nothing
      ' into the range fields.
      If Not d.DualCustody.MasterRange.BeginningGroup Is Nothing And Not d.DualCustody.MasterRange.EndingGroup Is Nothing Then
        Select Case d.Number
          Case 1
            Mid(MasterRangeField, 1, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)
          Case 2
            Mid(MasterRangeField, 3, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)
          Case 3
            Mid(MasterRangeField, 5, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)
          Case 4
            Mid(MasterRangeField, 7, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)
          Case 5
            Mid(MasterRangeField, 9, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)
          Case 6
            Mid(MasterRangeField, 11, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)
          Case 7
            Mid(MasterRangeField, 13, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)
          Case 8
            Mid(MasterRangeField, 15, 2) = ChrW(d.DualCustody.MasterRange.BeginningGroup.Number) & ChrW(d.DualCustody.MasterRange.EndingGroup.Number)
        End Select
      End If

      If Not d.DualCustody.SupervisorRange.BeginningGroup Is Nothing And Not d.DualCustody.SupervisorRange.EndingGroup Is Nothing Then
        Select Case d.Number
          Case 1
            Mid(SupervisorRangeField, 1, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)
          Case 2
            Mid(SupervisorRangeField, 3, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)
          Case 3
            Mid(SupervisorRangeField, 5, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)
          Case 4
            Mid(SupervisorRangeField, 7, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)
          Case 5
            Mid(SupervisorRangeField, 9, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)
          Case 6
            Mid(SupervisorRangeField, 11, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)
          Case 7
            Mid(SupervisorRangeField, 13, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)
          Case 8
            Mid(SupervisorRangeField, 15, 2) = ChrW(d.DualCustody.SupervisorRange.BeginningGroup.Number) & ChrW(d.DualCustody.SupervisorRange.EndingGroup.Number)
        End Select
      End If

      If Not d.DualCustody.AnyCardRange.BeginningGroup Is Nothing And Not d.DualCustody.AnyCardRange.EndingGroup Is Nothing Then
        Select Case d.Number
          Case 1
            Mid(AnyCardRangeField, 1, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)
          Case 2
            Mid(AnyCardRangeField, 3, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)
          Case 3
            Mid(AnyCardRangeField, 5, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)
          Case 4
            Mid(AnyCardRangeField, 7, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)
          Case 5
            Mid(AnyCardRangeField, 9, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)
          Case 6
            Mid(AnyCardRangeField, 11, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)
          Case 7
            Mid(AnyCardRangeField, 13, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)
          Case 8
            Mid(AnyCardRangeField, 15, 2) = ChrW(d.DualCustody.AnyCardRange.BeginningGroup.Number) & ChrW(d.DualCustody.AnyCardRange.EndingGroup.Number)
        End Select
      End If

    Next
    'Doors|Dual Custody Timeout
    'End Time Zone (0 = Not Applicable, FF = Always On)
    'On | Off | Never
    '2 Bytes Master Range
    '2 Bytes Supervision Range
    '2 Bytes Any Card Range
    packagedata = Timeout + OnMode + TimeZoneField + OffMode + MasterRangeField + SupervisorRangeField + AnyCardRangeField

    ' The value 80 equals the payload length: four 8-character fields plus three 16-character
    ' fields, 4×8 + 3×16 = 80.
    Return ServerPackage.NewPackageRow(p.Parent.ID, p.ID, 0, Nothing, packagedata, command, 11712, 0, 80, Nothing, Enums.PackagePriority.Normal)
  End Function


  ''' <summary>
  ''' Start sends command 64 with no data. Stop sends command 22 with a single code-0 character as
  ''' data, using different numeric arguments.
  ''' </summary>
  Public Shared Sub CreateReaderDiagPackage(p As Panel, Start As Boolean)
    If Start Then
      'start
      ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Nothing, 64, 108, 0, 75, Nothing, Enums.PackagePriority.Normal)
    Else
      'stop
      ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, ChrW(0), 22, 180, 0, 1, Nothing, Enums.PackagePriority.Normal)
    End If
  End Sub

  ''' <summary>
  ''' Encodes every holiday of the panel's site into 4-character records (day, month, year, type)
  ''' and pads the list to 64 records. It then creates the package for that single panel. For an ICU
  ''' panel, nothing is created.
  ''' </summary>
  Public Shared Sub CreateHolidayPackage(P As Panel)
    Dim d As String
    Dim m As String
    Dim h As String
    Dim command As Integer
    Dim packageRows As New List(Of DataRow)
    command = 22
    Dim packagedata As String = Nothing
    'for each holiday
    If Not TypeOf (P) Is ICU Then
      Dim hDay As String
      Dim hMonth As String
      Dim hHoliday As String
      Dim hYear As String
      Dim hDate As DateTime
      For Each sh As SiteHoliday In P.Parent.Holidays
        If sh.Holiday.HolidayDate IsNot Nothing Then
          ' An explicit HolidayDate takes precedence; otherwise the holiday's CalculatedDate is
          ' used.
          hDate = CDate(sh.Holiday.HolidayDate)
        Else
          hDate = sh.Holiday.CalculatedDate
        End If

        If sh.Holiday.RecurrenceMode = Valvivio.Enums.HolidayRecurrenceMode.Once Then
          ' The year is used as text, so 2024 gives "24". Those two digits are passed through
          ' HexToDecimal, and the result becomes one character.
          h = Mid(hDate.Year, 3, 2)
          hYear = ChrW(CInt(HexToDecimal(h)))
        Else
          'For repeating holidays, send no year information (zero year)
          hYear = ChrW(CInt("00"))
        End If

        ' Month and day go through the same conversion as the year. They are converted to text
        ' without a leading zero, so March gives "3" and December gives "12".
        m = hDate.Month
        hMonth = ChrW(CInt(HexToDecimal(m)))
        d = hDate.Day
        hDay = ChrW(CInt(HexToDecimal(d)))

        ' HolidayType is shifted up by one, so type 0 is sent as 1 and stays distinct from the
        ' all-zero padding records.
        hHoliday = ChrW(sh.HolidayType + 1)
        packagedata += hDay + hMonth + hYear + hHoliday
      Next

      'fill up holiday array with zero values.
      For iterator As Object = P.Parent.Holidays.Count To 63 Step 1
        ' The loop runs from Count to 63. With 10 holidays it adds 54 empty records, for 64
        ' records × 4 = 256 characters in total. With more than 64 holidays it adds none, and the
        ' data grows beyond 256 characters.
        packagedata += ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0)
      Next
      'create row for specific panel
      ServerPackage.NewPackage(P.Parent.ID, P.ID, 1, Nothing, packagedata, command, 7936, 2, Len(packagedata), Nothing, Enums.PackagePriority.Normal)
    End If
  End Sub

  ''' <summary>
  ''' Uses the same holiday encoding as CreateHolidayPackage but builds the payload only once for
  ''' the whole site. It returns a List of rows that all share that payload, one row per eligible
  ''' panel.
  ''' </summary>
  Public Shared Function CreateHolidayPackageRows(s As Site)
    Dim d As String
    Dim m As String
    Dim h As String
    Dim command As Integer
    Dim packageRows As New List(Of DataRow)
    command = 22
    Dim packagedata As String = Nothing
    'for each holiday
    Dim hDay As String
    Dim hMonth As String
    Dim hHoliday As String
    Dim hYear As String
    Dim hDate As DateTime
    For Each sh As SiteHoliday In s.Holidays
      If sh.Holiday.HolidayDate IsNot Nothing Then
        hDate = CDate(sh.Holiday.HolidayDate)
      Else
        hDate = sh.Holiday.CalculatedDate
      End If

      If sh.Holiday.RecurrenceMode = Valvivio.Enums.HolidayRecurrenceMode.Once Then
        h = Mid(hDate.Year, 3, 2)
        hYear = ChrW(CInt(HexToDecimal(h)))
      Else
        'For repeating holidays, send no year information (zero year)
        hYear = ChrW(CInt("00"))
      End If

      m = hDate.Month
      hMonth = ChrW(CInt(HexToDecimal(m)))
      d = hDate.Day
      hDay = ChrW(CInt(HexToDecimal(d)))

      hHoliday = ChrW(sh.HolidayType + 1)
      packagedata += hDay + hMonth + hYear + hHoliday
    Next

    'fill up holiday array with zero values.
    For iterator As Integer = s.Holidays.Count To 63 Step 1
      packagedata += ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0)
    Next
    'create row for specific panels
    For Each p As Panel In s.Panels
      ' ICU panels and disabled panels are both left out. A site with no eligible panels returns
      ' an empty list.
      If Not TypeOf (p) Is ICU And Not Object.Equals(p.Status, Enums.PanelStatus.Disabled) Then
        packageRows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(s.ID, p.ID, 1, Nothing, packagedata, command, 7936, 2, Len(packagedata), Nothing, Enums.PackagePriority.Normal))
      End If
    Next
    Return packageRows
  End Function


  'This routine is the first part of a two part clock synchronization process
  Public Shared Sub CreateSyncClock(P As Panel)
    If Not TypeOf (P) Is ICU Then
      ' Command 9 is sent with no data and a length of 0.
      ServerPackage.NewPackage(P.Parent.ID, P.ID, 1, Nothing, Nothing, 9, 32865, 0, 0, Nothing, Enums.PackagePriority.Normal)
    End If
  End Sub

  ''' <summary>
  ''' Builds the same clock request as CreateSyncClock but returns the row instead. For an ICU panel
  ''' it returns Nothing, so callers must handle that result.
  ''' </summary>
  Public Shared Function CreateSyncClockrow(P As Panel)
    If Not TypeOf (P) Is ICU Then
      Return ServerPackage.NewPackageRow(P.Parent.ID, P.ID, 1, Nothing, Nothing, 9, 32865, 0, 0, Nothing, Enums.PackagePriority.Normal)
    End If
    Return Nothing
  End Function

  Public Shared Sub CreateDisasterRecoveryPackage(P As Panel, Options As Byte)
    If Not TypeOf (P) Is ICU Then
      ' No data is sent. Options goes into the argument position that the other calls in this file
      ' fill with the payload length.
      ServerPackage.NewPackage(P.Parent.ID, P.ID, 1, Nothing, Nothing, 62, 0, 0, Options, Nothing, Enums.PackagePriority.Normal)
    End If
  End Sub


  ''' <summary>
  ''' Always creates the package that carries the caller's Package data, using 768 + Number, so door
  ''' 3 gives 771. The numeric argument is passed as a string.
  ''' </summary>
  Public Shared Sub CreateDoorLockUnlockPackage(D As Door, Package As String, Action As Integer)
    If D.ArmedStatusReason = Valvivio.Enums.ArmedStatusReason.Timed Then
      ' Only for a timed armed status, a two-character code-0 package is created first, before the
      ' caller's package. Its argument is 1776 + (Number − 1) × 2, so door 1 gives 1776 and door 3
      ' gives 1780.
      ServerPackage.NewPackage(D.Parent.Parent.id, D.Parent.ID, 1, D.ID, ChrW("0") & ChrW("0"), Action, (1776 + ((D.Number) - 1) * 2).ToString, 0, 8, "-P", Enums.PackagePriority.Normal)
    End If
    'retain active unlock status
    ServerPackage.NewPackage(D.Parent.Parent.id, D.Parent.ID, 1, D.ID, Package, Action, (768 + D.Number).ToString, 0, 8, "-P", Enums.PackagePriority.Normal)
  End Sub

End Class
