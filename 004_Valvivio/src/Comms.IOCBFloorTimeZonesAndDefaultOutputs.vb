' Builds fixed-length character packages and passes them to DAL.ServerPackage: time-zone
' assignments for I/O board inputs and outputs, time-zone assignments for elevator floors, and
' one-character default-output settings for panels. Each kind comes in two forms: a Sub that hands
' each package to NewPackage, and a function that collects the DataRows from NewPackageRow into a
' list for the caller. The time-zone packages share one encoding. A buffer starts as null
' characters, and the character at each item's 1-based Number becomes "ÿ" for all-day, null for
' not-applicable, or the character whose code is the matching site time zone's Number. Site time
' zones are matched by Description, not by reference.
Imports GenuineChannels

Partial Class Comms

#Region " Functions "

    ''' <summary>
    ''' Sends two 64-character packages for the panel, the first built from its inputs and the
    ''' second from its outputs, each with its own code string. Panels of type CA100, CA200, CA8WLS
    ''' or CA150WLN get no package.
    ''' </summary>
    Public Shared Sub CreateAssignTZToIOCBPackage(ByVal panel As ACU)

        If (panel.PanelType <> Valvivio.Enums.PanelType.CA100) AndAlso (panel.PanelType <> Valvivio.Enums.PanelType.CA200) AndAlso (panel.PanelType <> Valvivio.Enums.PanelType.CA8WLS) AndAlso panel.PanelType <> Valvivio.Enums.PanelType.CA150WLN Then
            ' CInt("000") is 0, so the buffer starts as 64 null characters, and a position that no
            ' input names stays null.
            Dim Package As String = New String(ChrW(CInt("000")), 64)
            Dim caw As IOCB = Nothing
            For Each io As IOCB In panel.IOCBInputs
                Select Case io.AssignedTimeZone
                    Case TimeZone.AllDay
                        ' io.Number is used as the 1-based character position, and a Number below
                        ' 1 makes the Mid statement raise an ArgumentException.
                        Mid(Package, io.Number, 1) = "ÿ"
                    Case TimeZone.NotApplicable
                        Mid(Package, io.Number, 1) = Chr(0)
                    Case Else
                        ' The lambda below reads caw rather than io, and caw is set to the current
                        ' item just before the search runs, so the match uses this item's zone.
                        caw = io
                        ' When no site time zone has the same Description, z is Nothing and the
                        ' position keeps its previous character. For example, an input numbered 3
                        ' whose zone matches site zone number 5 puts ChrW(5) at character 3.
                        Dim z = DirectCast(panel.Parent, Site).TimeZones.FirstOrDefault(Function(c) c.Description = caw.AssignedTimeZone.Description)
                        If z IsNot Nothing Then
                            Mid(Package, io.Number, 1) = ChrW(z.Number)
                        End If
                End Select

            Next
            ' Both packages go out with the same site ID, panel ID, 24 and length 64; only the
            ' code string differs between the inputs and the outputs package.
            DAL.ServerPackage.NewPackage(panel.Parent.id, panel.ID, Nothing, Nothing, Package, 24, CStr(9488), Nothing, 64, Nothing, Valvivio.Enums.PackagePriority.Normal)
            For Each io As IOCB In panel.IOCBOutputs
                Select Case io.AssignedTimeZone
                    Case TimeZone.AllDay
                        Mid(Package, io.Number, 1) = "ÿ"
                    Case TimeZone.NotApplicable
                        Mid(Package, io.Number, 1) = Chr(0)
                    Case Else
                        caw = io
                        Dim z = DirectCast(panel.Parent, Site).TimeZones.FirstOrDefault(Function(c) c.Description = caw.AssignedTimeZone.Description)
                        If z IsNot Nothing Then
                            Mid(Package, io.Number, 1) = ChrW(z.Number)
                        End If
                End Select

            Next

            DAL.ServerPackage.NewPackage(panel.Parent.id, panel.ID, Nothing, Nothing, Package, 24, CStr(9728), Nothing, 64, Nothing, Valvivio.Enums.PackagePriority.Normal)

        End If

    End Sub

    ''' <summary>
    ''' Builds the same two packages as CreateAssignTZToIOCBPackage but collects the rows from
    ''' NewPackageRow instead of sending them. The list is empty for the excluded panel types, and
    ''' with no declared return type the caller receives it as Object.
    ''' </summary>
    Public Shared Function CreateAssignTZToIOCBPackageRows(ByVal panel As ACU)
        Dim Rows As New List(Of DataRow)
        If (panel.PanelType <> Valvivio.Enums.PanelType.CA100) AndAlso (panel.PanelType <> Valvivio.Enums.PanelType.CA200) AndAlso (panel.PanelType <> Valvivio.Enums.PanelType.CA8WLS) AndAlso panel.PanelType <> Valvivio.Enums.PanelType.CA150WLN Then
            Dim Package As String = New String(ChrW(CInt("000")), 64)
            Dim caw As IOCB = Nothing
            For Each io As IOCB In panel.IOCBInputs
                Select Case io.AssignedTimeZone
                    Case TimeZone.AllDay
                        Mid(Package, io.Number, 1) = "ÿ"
                    Case TimeZone.NotApplicable
                        Mid(Package, io.Number, 1) = Chr(0)
                    Case Else
                        caw = io
                        Dim z = DirectCast(panel.Parent, Site).TimeZones.FirstOrDefault(Function(c) c.Description = caw.AssignedTimeZone.Description)
                        If z IsNot Nothing Then
                            Mid(Package, io.Number, 1) = ChrW(z.Number)
                        End If
                End Select

            Next
            Rows.Add(DAL.ServerPackage.NewPackageRow(panel.Parent.id, panel.ID, Nothing, Nothing, Package, 24, CStr(9488), Nothing, 64, Nothing, Valvivio.Enums.PackagePriority.Normal))
            For Each io As IOCB In panel.IOCBOutputs
                Select Case io.AssignedTimeZone
                    Case TimeZone.AllDay
                        Mid(Package, io.Number, 1) = "ÿ"
                    Case TimeZone.NotApplicable
                        Mid(Package, io.Number, 1) = Chr(0)
                    Case Else
                        caw = io
                        Dim z = DirectCast(panel.Parent, Site).TimeZones.FirstOrDefault(Function(c) c.Description = caw.AssignedTimeZone.Description)
                        If z IsNot Nothing Then
                            Mid(Package, io.Number, 1) = ChrW(z.Number)
                        End If
                End Select

            Next

            ' The inputs row comes first and the outputs row second, the same order in which the
            ' Sub sends them.
            Rows.Add(DAL.ServerPackage.NewPackageRow(panel.Parent.id, panel.ID, Nothing, Nothing, Package, 24, CStr(9728), Nothing, 64, Nothing, Valvivio.Enums.PackagePriority.Normal))
        End If

        Return Rows

    End Function


    ''' <summary>
    ''' Sends the 40-character floor package for the ECU's bank, then a one-character "ÿ" package
    ''' with a different code string. Both packages go under the site and this ECU's ID.
    ''' </summary>
    Public Shared Sub CreateAssignTZFloorPackage(ByVal unit As ECU)
        ' The buffer holds 40 null characters here, so floor numbers act as positions 1 to 40.
        Dim Package As String = New String(ChrW(0), 40)
        Dim f As Floor = Nothing
        For Each Floor In unit.Bank.Floors
            Select Case Floor.AssignedTimeZone
                Case TimeZone.AllDay
                    Mid(Package, Floor.Number, 1) = "ÿ"
                Case TimeZone.NotApplicable
                    Mid(Package, Floor.Number, 1) = Chr(0)
                Case Else
                    f = Floor
                    ' unit.Parent is cast to Site to reach its TimeZones, so a parent of any other
                    ' type raises InvalidCastException.
                    Dim z = DirectCast(unit.Parent, Site).TimeZones.FirstOrDefault(Function(x) x.Description = f.AssignedTimeZone.Description)
                    If z IsNot Nothing Then
                        Mid(Package, Floor.Number, 1) = ChrW(z.Number)
                    End If
            End Select

        Next

        DAL.ServerPackage.NewPackage(unit.Parent.ID, unit.ID, Nothing, Nothing, Package, 47, CStr(924), Nothing, 40, Nothing, Valvivio.Enums.PackagePriority.Normal)

        ' Package is reused for the single-character value, and the length of 1 passed below
        ' matches it.
        Package = "ÿ"
        DAL.ServerPackage.NewPackage(unit.Parent.ID, unit.ID, Nothing, Nothing, Package, 47, CStr(191), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal)
    End Sub

    ''' <summary>
    ''' Builds two rows per ECU in the bank, in the same order as CreateAssignTZFloorPackage. The
    ''' floor content is identical for every ECU because only the bank's floors are read, and a bank
    ''' with no ECUs gives an empty list.
    ''' </summary>
    Public Shared Function CreateAssignTZFloorPackageRows(ByVal elevatorBank As Bank)
        Dim Rows As New List(Of DataRow)
        Dim f As Floor = Nothing
        For Each unit As ECU In elevatorBank.ECUs

            ' A fresh 40-character buffer is created inside the ECU loop because Package is
            ' replaced by "ÿ" at the end of each pass.
            Dim Package As String = New String(ChrW(0), 40)

            For Each Floor In elevatorBank.Floors
                Select Case Floor.AssignedTimeZone
                    Case TimeZone.AllDay
                        Mid(Package, Floor.Number, 1) = "ÿ"
                    Case TimeZone.NotApplicable
                        Mid(Package, Floor.Number, 1) = Chr(0)
                    Case Else
                        f = Floor
                        ' elevatorBank.Parent is used directly here, without the cast to Site that
                        ' the other methods apply.
                        Dim z = elevatorBank.Parent.TimeZones.FirstOrDefault(Function(x) x.Description = f.AssignedTimeZone.Description)
                        If z IsNot Nothing Then
                            Mid(Package, Floor.Number, 1) = ChrW(z.Number)
                        End If
                End Select

            Next

            Rows.Add(DAL.ServerPackage.NewPackageRow(elevatorBank.Parent.ID, unit.ID, Nothing, Nothing, Package, 47, CStr(924), Nothing, 40, Nothing, Valvivio.Enums.PackagePriority.Normal))

            Package = "ÿ"
            Rows.Add(DAL.ServerPackage.NewPackageRow(elevatorBank.Parent.ID, unit.ID, Nothing, Nothing, Package, 47, CStr(191), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal))

        Next

        Return Rows
    End Function

    ''' <summary>
    ''' Produces the same two rows that CreateAssignTZFloorPackageRows makes for one ECU, but for a
    ''' single unit, reading the floors through unit.Bank and the site through unit.Parent.
    ''' </summary>
    Public Shared Function CreateAssignTZFloorPackageRowsOnNewECU(ByVal unit As ECU)
        Dim Rows As New List(Of DataRow)
        Dim Package As String = New String(ChrW(0), 40)
        Dim f As Floor = Nothing
        For Each Floor In unit.Bank.Floors
            Select Case Floor.AssignedTimeZone
                Case TimeZone.AllDay
                    Mid(Package, Floor.Number, 1) = "ÿ"
                Case TimeZone.NotApplicable
                    Mid(Package, Floor.Number, 1) = Chr(0)
                Case Else
                    f = Floor
                    Dim z = DirectCast(unit.Parent, Site).TimeZones.FirstOrDefault(Function(x) x.Description = f.AssignedTimeZone.Description)
                    If z IsNot Nothing Then
                        Mid(Package, Floor.Number, 1) = ChrW(z.Number)
                    End If
            End Select

        Next

        Rows.Add(DAL.ServerPackage.NewPackageRow(unit.Parent.ID, unit.ID, Nothing, Nothing, Package, 47, CStr(924), Nothing, 40, Nothing, Valvivio.Enums.PackagePriority.Normal))

        Package = "ÿ"
        Rows.Add(DAL.ServerPackage.NewPackageRow(unit.Parent.ID, unit.ID, Nothing, Nothing, Package, 47, CStr(191), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal))

        Return Rows
    End Function

    ''' <summary>
    ''' Sends four one-character settings for the panel, in this order: power-failure delay,
    ''' power-failure output, invalid-credential output and keypad-duress output. Only CA8WLS and
    ''' CA150WLN panels are excluded, so CA100 and CA200 still get these packages, unlike the I/O
    ''' board time-zone packages.
    ''' </summary>
    Public Shared Sub CreateACUDefaultOutputsPackage(ByVal panel As ACU)
        If (panel.PanelType <> Valvivio.Enums.PanelType.CA8WLS) AndAlso panel.PanelType <> Valvivio.Enums.PanelType.CA150WLN Then
            ' These are the values sent when the panel has nothing set: ChrW(2) for the delay and
            ' a null character for each unassigned output.
            Dim PowerFailureDelayS As String = ChrW(2)
            Dim PowerFailureOutputS As String = ChrW(0)
            Dim InvalidCredentialS As String = ChrW(0)
            Dim KeypadDuressS As String = ChrW(0)

            ' Val turns the value into a Double, which ChrW takes as a character code, so the
            ' number must lie within the range ChrW accepts. For example, a delay of 5 is sent as
            ' ChrW(5).
            If panel.PowerFailureDelay.HasValue Then PowerFailureDelayS = ChrW(Val(panel.PowerFailureDelay))
            If panel.PowerFailureOutput IsNot Nothing Then PowerFailureOutputS = ChrW(Val(panel.PowerFailureOutput.Number))
            If panel.InvalidCredentialOutput IsNot Nothing Then InvalidCredentialS = ChrW(Val(panel.InvalidCredentialOutput.Number))
            If panel.KeypadDuressOutput IsNot Nothing Then KeypadDuressS = ChrW(Val(panel.KeypadDuressOutput.Number))

            ' panel.ID is passed in the fourth argument here, where the time-zone packages pass
            ' Nothing.
            DAL.ServerPackage.NewPackage(panel.Parent.ID, panel.ID, Nothing, panel.ID, PowerFailureDelayS, 31, CStr(1171), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal)
            DAL.ServerPackage.NewPackage(panel.Parent.ID, panel.ID, Nothing, panel.ID, PowerFailureOutputS, 31, CStr(1168), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal)
            DAL.ServerPackage.NewPackage(panel.Parent.ID, panel.ID, Nothing, panel.ID, InvalidCredentialS, 31, CStr(1170), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal)
            DAL.ServerPackage.NewPackage(panel.Parent.ID, panel.ID, Nothing, panel.ID, KeypadDuressS, 31, CStr(1169), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal)
        End If

    End Sub

    ''' <summary>
    ''' This is the row-returning counterpart of CreateACUDefaultOutputsPackage, with the same four
    ''' values, the same exclusions and the same order.
    ''' </summary>
    Public Shared Function CreateACUDefaultOutputsPackageRows(ByVal panel As ACU)
        Dim Rows As New List(Of DataRow)
        If (panel.PanelType <> Valvivio.Enums.PanelType.CA8WLS) AndAlso (panel.PanelType <> Valvivio.Enums.PanelType.CA150WLN) Then
            Dim PowerFailureDelayS As String = ChrW(2)
            Dim PowerFailureOutputS As String = ChrW(0)
            Dim InvalidCredentialS As String = ChrW(0)
            Dim KeypadDuressS As String = ChrW(0)

            If panel.PowerFailureDelay.HasValue Then PowerFailureDelayS = ChrW(Val(panel.PowerFailureDelay))
            If panel.PowerFailureOutput IsNot Nothing Then PowerFailureOutputS = ChrW(Val(panel.PowerFailureOutput.Number))
            If panel.InvalidCredentialOutput IsNot Nothing Then InvalidCredentialS = ChrW(Val(panel.InvalidCredentialOutput.Number))
            If panel.KeypadDuressOutput IsNot Nothing Then KeypadDuressS = ChrW(Val(panel.KeypadDuressOutput.Number))

            Rows.Add(DAL.ServerPackage.NewPackageRow(panel.Parent.ID, panel.ID, Nothing, panel.ID, PowerFailureDelayS, 31, CStr(1171), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal))
            Rows.Add(DAL.ServerPackage.NewPackageRow(panel.Parent.ID, panel.ID, Nothing, panel.ID, PowerFailureOutputS, 31, CStr(1168), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal))
            Rows.Add(DAL.ServerPackage.NewPackageRow(panel.Parent.ID, panel.ID, Nothing, panel.ID, InvalidCredentialS, 31, CStr(1170), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal))
            Rows.Add(DAL.ServerPackage.NewPackageRow(panel.Parent.ID, panel.ID, Nothing, panel.ID, KeypadDuressS, 31, CStr(1169), Nothing, 1, Nothing, Valvivio.Enums.PackagePriority.Normal))

        End If
        ' The list holds four rows for a supported panel and none for an excluded one.
        Return Rows

    End Function

#End Region

End Class
