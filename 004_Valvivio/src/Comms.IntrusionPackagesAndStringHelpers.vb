' Builds command packages for intrusion and mask panels and hands them to DAL.ServerPackage, and
' adds small string and number conversion helpers. Each Create method picks a fixed command code,
' sometimes gated on the panel type, and takes the site ID, panel ID and zone or area number from
' the object's Parent chain. The methods ending in Row pass the same values to NewPackageRow and
' return its result for the caller to use, while the others call NewPackage directly. No state is
' shared, so the methods can be called in any order.
Imports Valvivio.Engine.Tools
Imports System.Data.SqlClient
Imports Valvivio.Engine

Partial Friend Class Comms

    ''' <summary>
    ''' A zone's panel is zone.Parent and its site is zone.Parent.Parent; the code is chosen from
    ''' the panel type and zone.Number goes in the number argument.
    ''' </summary>
    Public Shared Sub CreateUnByPassZonePackage(ByVal zone As IntrusionZone)

        '' The 0 is because there isn't any order for the panel
        Dim areanum As Integer = 0

        Dim parameters As String = Nothing
        Dim pcode As Integer


        ' Any other panel type gets no package.
        Select Case zone.Parent.PanelType

            Case Enums.PanelType.DSCMaxsys
                pcode = 229

            Case Enums.PanelType.DMPXR550
                pcode = 405

            Case Else
                Exit Sub

        End Select


        DAL.ServerPackage.NewPackage(zone.Parent.Parent.ID, zone.Parent.ID, 0, Nothing, _
                                       parameters, pcode, zone.Number, _
                                       1, areanum, Nothing, Enums.PackagePriority.Normal)


    End Sub

    Public Shared Sub CreateDSCStatusRequestPackage(ByVal intru As ICU)
        ' The area number sent is the PIN of the panel user whose Number is 40; if there is no
        ' such user, Find returns Nothing and reading PIN throws.
        Dim areanum As Integer = intru.Users.ToList.Find(Function(x) x.Number = 40).PIN


        Dim parameters As String = Nothing
        Dim pcode As Integer = 205


        DAL.ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, _
                                       parameters, pcode, 1, _
                                       1, areanum, Nothing, Enums.PackagePriority.Normal)

    End Sub


    ''' <summary>
    ''' Builds the same values as CreateDSCStatusRequestPackage but returns the row from
    ''' NewPackageRow instead of calling NewPackage.
    ''' </summary>
    Public Shared Function CreateDSCStatusRequestPackageRow(ByVal intru As ICU) As Object

        Dim areanum As Integer = intru.Users.ToList.Find(Function(x) x.Number = 40).PIN

        Dim parameters As String = Nothing
        Dim pcode As Integer = 205

        Return DAL.ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, 0, Nothing, _
                                       parameters, pcode, 1, _
                                       1, areanum, Nothing, Enums.PackagePriority.Normal)

    End Function

    ''' <summary>
    ''' Only DMPXR550 panels get a package. It uses the same codes as CreateArmAreaPackage and
    ''' CreateDisarmAreaPackage, 401 for ArmAll and 402 otherwise, but with number 0 instead of an
    ''' area number.
    ''' </summary>
    Public Shared Sub CreateAreaArnAllPackage(ByVal intru As ICU, ByVal ArmAll As Boolean)

        If intru.PanelType = Enums.PanelType.DMPXR550 Then

            Dim parameters As String = Nothing
            Dim pcode As Integer


            If ArmAll Then
                pcode = 401
            Else
                pcode = 402
            End If

            DAL.ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, _
                                           parameters, pcode, 0, _
                                           1, 0, Nothing, Enums.PackagePriority.Normal)
        End If

    End Sub


    ''' <summary>
    ''' An area's panel is area.Parent and its site is area.Parent.Parent; area.Number is the number
    ''' argument.
    ''' </summary>
    Public Shared Sub CreateArmAreaPackage(ByVal area As IntrusionArea)

        Dim parameters As String = Nothing
        Dim pcode As Integer = 401

        DAL.ServerPackage.NewPackage(area.Parent.Parent.ID, area.Parent.ID, 0, Nothing, _
                                      parameters, pcode, area.Number, _
                                      1, 0, Nothing, Enums.PackagePriority.Normal)
    End Sub

    Public Shared Sub CreateDisarmAreaPackage(ByVal area As IntrusionArea)

        Dim parameters As String = Nothing
        Dim pcode As Integer = 402

        DAL.ServerPackage.NewPackage(area.Parent.Parent.ID, area.Parent.ID, 0, Nothing, _
                                      parameters, pcode, area.Number, _
                                      1, 0, Nothing, Enums.PackagePriority.Normal)
    End Sub

    Public Shared Sub CreateAreaStatusPackage(ByVal Area As IntrusionArea)

        Dim parameters As String = Nothing
        Dim pcode As Integer = 409

        DAL.ServerPackage.NewPackage(Area.Parent.Parent.ID, Area.Parent.ID, 0, _
                                      Nothing, parameters, pcode, Area.Number, _
                                      1, 0, Nothing, Enums.PackagePriority.Normal)

    End Sub

    Public Shared Sub CreateSystemStatusPackage(ByVal intru As ICU)

        If intru.PanelType = Enums.PanelType.DMPXR550 Then

            Dim parameters As String = Nothing
            Dim pcode As Integer = 411

            '' Send a 0 because DMP XR550 does not have a system number
            DAL.ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, _
                                          Nothing, parameters, pcode, 0, _
                                          1, 0, Nothing, Enums.PackagePriority.Normal)
        End If

    End Sub

    ''' <summary>
    ''' Uses the zone's panel and site the same way as the area methods, with code 408 and
    ''' Zone.Number.
    ''' </summary>
    Public Shared Sub CreateZonetatusPackage(ByVal Zone As IntrusionZone)

        Dim parameters As String = Nothing
        Dim pcode As Integer = 408

        DAL.ServerPackage.NewPackage(Zone.Parent.Parent.ID, Zone.Parent.ID, 0, _
                                      Nothing, parameters, pcode, Zone.Number, _
                                      1, 0, Nothing, Enums.PackagePriority.Normal)

    End Sub

    ''' <summary>
    ''' Nothing is passed where the other methods pass a zone or area number.
    ''' </summary>
    Public Shared Sub CreateSensorResetPackage(ByVal intru As ICU)

        Dim parameters As String = Nothing
        Dim pcode As Integer = 412

        DAL.ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, _
                                      parameters, pcode, Nothing, _
                                      1, 0, Nothing, Enums.PackagePriority.Normal)


    End Sub

    ''' <summary>
    ''' Returns Nothing for panels other than CA150EVKX, so callers must check before using the row;
    ''' code 300 here pairs with 301 in the disconnected variants.
    ''' </summary>
    Public Shared Function CreateConnectedMaskPackageRow(ByVal p As Panel) As DataRow
        If p.PanelType <> Enums.PanelType.CA150EVKX Then Return Nothing

        Dim pid As New Guid
        Return DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, pid, _
                                               String.Empty, 300, 0, _
                                               0, 0, Nothing, Enums.PackagePriority.Normal)
    End Function

    Public Shared Sub CreateConnectedMaskPackage(ByVal p As Panel)
        If p.PanelType <> Enums.PanelType.CA150EVKX Then Return

        Dim pid As New Guid
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, pid,
                                              String.Empty, 300, 0,
                                              0, 0, Nothing, Enums.PackagePriority.Normal)
    End Sub
    Public Shared Function CreateDisconnectedMaskPackageRow(ByVal p As Panel) As DataRow
        If p.PanelType <> Enums.PanelType.CA150EVKX Then Return Nothing

        Dim pid As New Guid
        Return DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, pid, _
                                               String.Empty, 301, 0, _
                                               0, 0, Nothing, Enums.PackagePriority.Normal)
    End Function

    Public Shared Sub CreateDisconnectedMaskPackage(ByVal p As Panel)
        If p.PanelType <> Enums.PanelType.CA150EVKX Then Return

        Dim pid As New Guid
        DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, pid,
                                              String.Empty, 301, 0,
                                              0, 0, Nothing, Enums.PackagePriority.Normal)
    End Sub

    '' Pad letf with zeros
    Public Shared Function ZPad(ByVal iVal As String, ByVal newLen As Integer) As String

        Dim tmp As String

        ' Prefixes newLen zeros and keeps the rightmost newLen characters, for example "42" with
        ' length 5 gives "0000042" and then "00042". A longer input loses its leading characters,
        ' so "123456" with length 4 gives "3456".
        tmp = Right(StrDup(newLen, "0") & Format(iVal), newLen)

        Return tmp

    End Function


    Public Shared Function Padblank(ByVal swidth As Integer, ByVal pstr As String) As String

        Dim tmp As String

        ' Trailing spaces are removed first, then the text is padded with spaces or cut to exactly
        ' swidth characters, for example "ab  " with width 5 gives "ab" and then "ab   ".
        tmp = RTrim(pstr)

        If Len(tmp) < swidth Then
            Padblank = tmp & Space(swidth - Len(tmp))
        Else
            Padblank = Left(tmp, swidth)
        End If

    End Function

    Public Shared Function PadN(ByVal processString As String, ByVal newlen As Short) As String

        ' Pads with null characters up to newlen or truncates, so "abc" with length 5 gives "abc"
        ' followed by two nulls.
        PadN = Left(processString & StrDup(newlen, vbNullChar), newlen)

    End Function


    Public Shared Function calcbin2den(ByVal bin As String) As String
        ' A digit that fails to convert, or a sum that overflows Integer, raises an error that
        ' skips that line, so that position adds nothing to the total.
        On Error Resume Next
        Dim aa As Integer = 0
        Dim curbin, myval As Integer
        Dim den As String
        den = ""
        myval = 0
        curbin = 1

        ' Reads the digits from the right with weights doubling each step. For example, "101" adds
        ' 1×1, 0×2 and 1×4 for a total of "5".
        Do While myval < Len(bin)
            myval = myval + 1
            If myval > 1 Then curbin = curbin * 2
            den = Left(Right(bin, myval), 1)
            aa = aa + (curbin * den)
        Loop

        Return CStr(aa)
    End Function

    Public Shared Function AscB(ByVal value As Char) As Byte
        ' Encoding.Unicode is UTF-16 little-endian, so the first byte is the low byte of the
        ' character's code unit, for example 'A' gives 65. Characters above 255 lose their high
        ' byte.
        Dim unbytes = System.Text.Encoding.Unicode.GetBytes(value)
        Return unbytes.First
    End Function

    Shared Function HexToDecimal(ByRef hex As String) As Decimal

        Dim dec As Decimal


        ' Val reads "&H" as a hex prefix, so "1F" gives 31, and parsing stops at the first
        ' character that is not a hex digit.
        dec = Val("&H" & hex)

        Return dec

    End Function

    Public Shared Sub DeleteServerPackages(ByVal p As Panel)

        ' Removes packages by panel ID only, covering every package stored for that panel.
        DAL.ServerPackage.DeleteServerPackages(p.ID)

    End Sub
End Class
