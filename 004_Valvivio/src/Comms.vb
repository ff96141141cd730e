' Builds command packages for a site's panels through Valvivio.DAL.ServerPackage. Some methods
' hand each package straight to NewPackage; the others return the DataRow from NewPackageRow so
' the caller can batch them. Every package carries the site ID (taken from the site itself or from
' the panel's Parent), the panel ID, an empty command Guid and a numeric command code. Site-level
' methods loop over Site.Panels and panel-level ones take a single panel, and the row-returning
' time zone methods also skip disabled panels. The door methods walk an ACU's doors to build six
' payload strings, one entry per door, and emit one package per string.
Imports Valvivio.DAL

Partial Friend Class Comms



    ''' <summary>
    ''' Queues one command 48 package with no payload for a single ACU or ECU panel; any other panel
    ''' type is ignored without error. p is passed ByRef but never reassigned, so the caller's
    ''' reference stays as it was.
    ''' </summary>
    Public Shared Sub CreatePeopleAllPanelPackage(ByRef p As Valvivio.Panel)
        'person package - all info for all panels
        'message details
        Dim errorMessage As String = Nothing
        Dim siteID As System.Guid
        Dim panelID As System.Guid
        ' Assigning Nothing to a Guid gives Guid.Empty, so every package in these methods carries
        ' an empty command ID.
        Dim commandID As System.Guid
        Dim commandCode As Integer
        If TypeOf p Is Valvivio.ACU Or TypeOf p Is Valvivio.ECU Then

            'SiteID
            siteID = p.Parent.ID
            'machineID
            panelID = p.ID
            'command
            commandID = Nothing
            commandCode = 48 '0x30 for all
            'errors
            errorMessage = Nothing
            ' The fifth argument is the payload slot. The door methods put their built strings
            ' there, while the settings-free packages pass errorMessage, which is always Nothing
            ' at this point, along with zeros for the numeric fields.
            Valvivio.DAL.ServerPackage.NewPackage(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)

            'Else - not comms relevant
        End If
    End Sub

    ''' <summary>
    ''' Site-wide form of CreateGroupAccessLevelPanelPackage. It sends command 39 to every ACU and
    ''' ECU in s.Panels, making one NewPackage call per panel, and takes the site ID from s rather
    ''' than from each panel's Parent.
    ''' </summary>
    Public Shared Sub CreateGroupAccessLevelPackage(s As Site)
        'Group Access Package
        'For OBSOLETION - This will now be on a panel by panel basis as it is quite large and unmanageable command. 
        'message details
        Dim errorMessage As String = Nothing
        Dim siteID As System.Guid
        Dim panelID As System.Guid
        Dim commandID As System.Guid
        Dim commandCode As Integer


        ' Panels are visited in collection order and each qualifying panel gets its own package.
        ' The locals are reassigned on every pass, so no value carries over from one panel to the
        ' next.
        For Each p As Panel In s.Panels
            If TypeOf p Is Valvivio.ACU Or TypeOf p Is Valvivio.ECU Then
                commandCode = 39
                'SiteID
                siteID = s.ID
                'machineID
                panelID = p.ID
                'command
                commandID = Nothing
                'errors
                errorMessage = Nothing
                Valvivio.DAL.ServerPackage.NewPackage(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the command 39 row for one panel but does not submit it. Unlike the Sub variants, it
    ''' accepts any panel type except ICU. For an ICU it returns Nothing, so callers must check for
    ''' Nothing before adding the result. With no As clause, the declared return type is Object.
    ''' </summary>
    Public Shared Function CreateGroupAccessLevelPackageRow(p As Panel)
        'Group Access Package
        'For OBSOLETION - This will now be on a panel by panel basis as it is quite large and unmanageable command. 
        'message details
        Dim errorMessage As String = Nothing
        Dim siteID As System.Guid
        Dim panelID As System.Guid
        Dim commandID As System.Guid
        Dim commandCode As Integer
        If Not TypeOf p Is Valvivio.ICU Then
            commandCode = 39
            'SiteID
            siteID = p.Parent.ID
            'machineID
            panelID = p.ID
            'command
            commandID = Nothing
            'errors
            errorMessage = Nothing
            Return Valvivio.DAL.ServerPackage.NewPackageRow(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Single-panel form of CreateGroupAccessLevelPackage. The site ID comes from p.Parent, so p
    ''' must already belong to a site.
    ''' </summary>
    Public Shared Sub CreateGroupAccessLevelPanelPackage(p As Panel)
        'Group Access Package
        'For OBSOLETION - This will now be on a panel by panel basis as it is quite large and unmanageable command. 
        'message details
        Dim errorMessage As String = Nothing
        Dim siteID As System.Guid
        Dim panelID As System.Guid
        Dim commandID As System.Guid
        Dim commandCode As Integer
        If TypeOf p Is Valvivio.ACU Or TypeOf p Is Valvivio.ECU Then
            commandCode = 39
            'SiteID
            siteID = p.Parent.ID
            'machineID
            panelID = p.ID
            'command
            commandID = Nothing
            'errors
            errorMessage = Nothing
            Valvivio.DAL.ServerPackage.NewPackage(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)
        End If
    End Sub


    ''' <summary>
    ''' Sends a time zone package to each ACU (code 56) and each ECU (code 57) of the site. Unlike
    ''' the row-returning variants, this method does not filter out disabled panels.
    ''' </summary>
    Public Shared Sub CreateTimeZonePackage(s As Site)
        'Timezone package
        'This generates the package for all panels of the site

        'message details
        Dim commandCode As Integer
        Dim errorMessage As String = Nothing
        Dim siteID As System.Guid
        Dim panelID As System.Guid
        Dim commandID As System.Guid


        For Each p As Panel In s.Panels
            If TypeOf p Is Valvivio.ACU Or TypeOf p Is Valvivio.ECU Then
                If TypeOf p Is Valvivio.ACU Then
                    commandCode = 56
                    'SiteID
                    siteID = s.ID
                    'machineID
                    panelID = p.ID
                    'command
                    commandID = Nothing
                    'errors
                    errorMessage = Nothing
                    Valvivio.DAL.ServerPackage.NewPackage(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)
                ElseIf TypeOf p Is Valvivio.ECU Then
                    commandCode = 57
                    'SiteID
                    siteID = s.ID
                    'machineID
                    panelID = p.ID
                    'command
                    commandID = Nothing
                    'errors
                    errorMessage = Nothing
                    Valvivio.DAL.ServerPackage.NewPackage(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)
                End If
                'Else - not comms relevant
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a List(Of DataRow) with one row per enabled ACU or ECU. It uses codes 40 and 46
    ''' rather than the 56 and 57 used by CreateTimeZonePackageAllRows and the Sub variants, so
    ''' choose between the two methods by the code set needed. The result is typed Object because
    ''' there is no As clause.
    ''' </summary>
    Public Shared Function CreateTimeZonePackageRows(s As Site)
        'Timezone package
        Dim rows As New List(Of DataRow)
        'message details
        Dim commandCode As Integer
        Dim errorMessage As String = Nothing
        Dim siteID As System.Guid
        Dim panelID As System.Guid
        Dim commandID As System.Guid


        For Each p As Panel In s.Panels
            ' Disabled panels and ICUs are skipped. Any other type that is neither ACU nor ECU
            ' falls through both branches, so the list can be empty but is never Nothing.
            If Not Equals(p.Status, Enums.PanelStatus.Disabled) AndAlso Not TypeOf p Is ICU Then
                If TypeOf p Is Valvivio.ACU Then
                    commandCode = 40
                    'SiteID
                    siteID = s.ID
                    'machineID
                    panelID = p.ID
                    'command
                    commandID = Nothing
                    'errors
                    errorMessage = Nothing
                    rows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal))

                ElseIf TypeOf p Is ECU Then
                    commandCode = 46
                    'SiteID
                    siteID = s.ID
                    'machineID
                    panelID = p.ID
                    'command
                    commandID = Nothing
                    'errors
                    errorMessage = Nothing
                    rows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal))

                End If
                'Else - not comms relevant
            End If
        Next
        Return rows
    End Function


    ''' <summary>
    ''' Uses the same filtering as CreateTimeZonePackageRows, but with code 56 for ACU and 57 for
    ''' ECU, matching CreateTimeZonePackage. Its rows therefore correspond to that method's
    ''' packages, minus any disabled panels.
    ''' </summary>
    Public Shared Function CreateTimeZonePackageAllRows(s As Site)
        'Timezone package
        Dim rows As New List(Of DataRow)
        'message details
        Dim commandCode As Integer
        Dim errorMessage As String = Nothing
        Dim siteID As System.Guid
        Dim panelID As System.Guid
        Dim commandID As System.Guid


        For Each p As Panel In s.Panels
            If Not Equals(p.Status, Enums.PanelStatus.Disabled) AndAlso Not TypeOf p Is ICU Then
                If TypeOf p Is Valvivio.ACU Then
                    commandCode = 56
                    'SiteID
                    siteID = s.ID
                    'machineID
                    panelID = p.ID
                    'command
                    commandID = Nothing
                    'errors
                    errorMessage = Nothing
                    rows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal))

                ElseIf TypeOf p Is Valvivio.ECU Then
                    commandCode = 57
                    'SiteID
                    siteID = s.ID
                    'machineID
                    panelID = p.ID
                    'command
                    commandID = Nothing
                    'errors
                    errorMessage = Nothing
                    rows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal))

                End If
                'Else - not comms relevant
            End If
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Panel-level time zone package with the same 56/57 split by type. A panel of any other type
    ''' produces nothing, and disabled status is not checked.
    ''' </summary>
    Public Shared Sub CreateTimeZonePanelPackage(p As Panel)
        'Timezone package

        'message details
        Dim commandCode As Integer
        Dim errorMessage As String = Nothing
        Dim siteID As System.Guid
        Dim panelID As System.Guid
        Dim commandID As System.Guid

        If TypeOf p Is Valvivio.ACU Then
            commandCode = 56
            'SiteID
            siteID = p.Parent.ID
            'machineID
            panelID = p.ID
            'command
            commandID = Nothing
            'errors
            errorMessage = Nothing
            Valvivio.DAL.ServerPackage.NewPackage(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)
        ElseIf TypeOf p Is Valvivio.ECU Then
            commandCode = 57
            'SiteID
            siteID = p.Parent.ID
            'machineID
            panelID = p.ID
            'command
            commandID = Nothing
            'errors
            errorMessage = Nothing
            Valvivio.DAL.ServerPackage.NewPackage(siteID, panelID, 0, commandID, errorMessage, commandCode, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)
        End If
    End Sub

    ''' <summary>
    ''' Builds six door-settings packages for an ACU, each payload holding one entry per door in the
    ''' order of the Doors collection. p must be an ACU, because the DirectCast throws
    ''' InvalidCastException for any other panel type.
    ''' </summary>
    Public Shared Sub CreateDoorPackage(p As Panel)
        'Door Settings package
        Dim packageConfiguration As String = Nothing
        Dim packageEgress As String = Nothing
        ' The sensor and relay buffers start as eight '0' characters and are patched by door
        ' number, so positions with no matching door keep the '0' filler. The other buffers start
        ' as Nothing and grow by concatenation.
        Dim packageSensor As String = New String("0"c, 8)
        Dim packageRelay As String = New String("0"c, 8)
        Dim packageCardRead As String = Nothing
        Dim packageUnlock As String = Nothing
        Dim packageHeldOpen As String = Nothing

        'build up the payload strings
        'not tested...
        For Each d As Door In DirectCast(p, Valvivio.ACU).Doors
            'enumerate the doors on that panel
            'configuration name
            packageConfiguration &= Padblank(15, d.Name & vbCr)
            'egress
            packageEgress &= ChrW(d.RelayUnlockTime)
            'door held open time

            Dim tmp As String = ZPad(Hex(d.DoorHeldOpenTime), 4)
            ' tmp is read as four hex digits. Characters 3-4 go to the sensor buffer and
            ' characters 1-2 go to the relay buffer; for tmp "012C", Mid(tmp, 3, 2) is "2C" and
            ' Mid(tmp, 1, 2) is "01". The Mid statement overwrites the single character at 1-based
            ' position d.Number, so door numbers must lie between 1 and 8.
            Mid(packageSensor, d.Number) = ChrW(Convert.ToInt32(HexToDecimal(Mid(tmp, 3, 2))))
            Mid(packageRelay, d.Number) = ChrW(Convert.ToInt32(HexToDecimal(Mid(tmp, 1, 2))))

            'counter/doors##
            Select Case d.OperationMode
                ' Each string literal is converted to an integer before ChrW, so "000" appends the
                ' character with code 0 and "128" the one with code 128. A mode not listed here
                ' appends nothing, which shifts every later door's entry one place left in this
                ' payload.
                Case Enums.DoorOperationMode.UnlocksDoorAndShuntsDoorContact
                    'relay and input
                    packageCardRead &= ChrW("000")
                Case Enums.DoorOperationMode.ShuntsDoorContactOnly
                    'input only
                    packageCardRead &= ChrW("001")
                Case Enums.DoorOperationMode.FreeEgressDoorHeldOpenAlarmOnly
                    'reserve only
                    packageCardRead &= ChrW("128")
                Case Enums.DoorOperationMode.UnlocksDoorAndShuntsDoorContactNoRTE
                    'relay and input
                    packageCardRead &= ChrW("002")
                Case Enums.DoorOperationMode.ShuntsDoorContactOnlyNoRTE
                    'input only
                    packageCardRead &= ChrW("003")
                Case Enums.DoorOperationMode.UnlocksDoorAndShuntsDoorContactNoRelock
                    packageCardRead &= ChrW("004")
            End Select
            ' As with the egress entry, the raw time value itself becomes the character code, so
            ' one door contributes exactly one character to each of these payloads.
            packageUnlock &= ChrW(d.AccessibilityRelayUnlockTime)
            packageHeldOpen &= ChrW(d.AccessibilityDoorHeldOpenTime)
        Next

        'SiteID
        Valvivio.DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, packageConfiguration, 12, 2560, 0, packageConfiguration.Length, Nothing, Enums.PackagePriority.Normal)
        ' The configuration package just before this passes packageConfiguration.Length, so a
        ' panel with no doors leaves that string Nothing and raises NullReferenceException there.
        ' The remaining packages declare fixed lengths of 8, or 16 for the joined sensor and relay
        ' buffers, however many doors contributed.
        Valvivio.DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, packageEgress, 19, 785, 0, 8, Nothing, Enums.PackagePriority.Normal)
        ' The sensor buffer comes first and the relay buffer second, so the payload holds the low
        ' bytes in positions 1-8 and the high bytes in positions 9-16.
        Valvivio.DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, packageSensor & packageRelay, 20, 1025, 0, 16, Nothing, Enums.PackagePriority.Normal)
        Valvivio.DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, packageCardRead, 21, 1041, 0, 8, Nothing, Enums.PackagePriority.Normal)
        Valvivio.DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, packageUnlock, 58, 1760, 0, 8, Nothing, Enums.PackagePriority.Normal)
        Valvivio.DAL.ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, packageHeldOpen, 59, 1768, 0, 8, Nothing, Enums.PackagePriority.Normal)
    End Sub


    ''' <summary>
    ''' Row-returning twin of CreateDoorPackage. It builds the payloads the same way but collects
    ''' the six NewPackageRow results in order (codes 12, 19, 20, 21, 58, 59). It returns them as a
    ''' List(Of DataRow) typed as Object instead of submitting each one.
    ''' </summary>
    Public Shared Function CreateDoorPackageRows(p As Panel)
        Dim packageRows As New List(Of DataRow)
        'Door Settings package
        Dim packageConfiguration As String = Nothing
        Dim packageEgress As String = Nothing
        Dim packageSensor As String = New String("0"c, 8)
        Dim packageRelay As String = New String("0"c, 8)
        Dim packageCardRead As String = Nothing
        Dim packageUnlock As String = Nothing
        Dim packageHeldOpen As String = Nothing

        'build up the payload strings
        'not tested...
        For Each d As Door In DirectCast(p, Valvivio.ACU).Doors
            'enumerate the doors on that panel
            'configuration name
            packageConfiguration &= Padblank(15, d.Name & vbCr)
            'egress
            packageEgress &= ChrW(d.RelayUnlockTime)
            'door held open time

            Dim tmp As String = ZPad(Hex(d.DoorHeldOpenTime), 4)
            ' Uses the same byte split as CreateDoorPackage, so both copies must change together
            ' if the encoding changes.
            Mid(packageSensor, d.Number) = ChrW(Convert.ToInt32(HexToDecimal(Mid(tmp, 3, 2))))
            Mid(packageRelay, d.Number) = ChrW(Convert.ToInt32(HexToDecimal(Mid(tmp, 1, 2))))

            'counter/doors##
            Select Case d.OperationMode
                Case Enums.DoorOperationMode.UnlocksDoorAndShuntsDoorContact
                    'relay and input
                    packageCardRead &= ChrW("000")
                Case Enums.DoorOperationMode.ShuntsDoorContactOnly
                    'input only
                    packageCardRead &= ChrW("001")
                Case Enums.DoorOperationMode.FreeEgressDoorHeldOpenAlarmOnly
                    'reserve only
                    packageCardRead &= ChrW("128")
                Case Enums.DoorOperationMode.UnlocksDoorAndShuntsDoorContactNoRTE
                    'relay and input
                    packageCardRead &= ChrW("002")
                Case Enums.DoorOperationMode.ShuntsDoorContactOnlyNoRTE
                    'input only
                    packageCardRead &= ChrW("003")
                Case Enums.DoorOperationMode.UnlocksDoorAndShuntsDoorContactNoRelock
                    packageCardRead &= ChrW("004")
            End Select
            packageUnlock &= ChrW(d.AccessibilityRelayUnlockTime)
            packageHeldOpen &= ChrW(d.AccessibilityDoorHeldOpenTime)
        Next


        ' Rows are added in the same order in which CreateDoorPackage sends its packages, from
        ' configuration first to accessibility held-open last.
        packageRows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, packageConfiguration, 12, 2560, 0, packageConfiguration.Length, Nothing, Enums.PackagePriority.Normal))
        packageRows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, packageEgress, 19, 785, 0, 8, Nothing, Enums.PackagePriority.Normal))
        packageRows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, packageSensor & packageRelay, 20, 1025, 0, 16, Nothing, Enums.PackagePriority.Normal))
        packageRows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, packageCardRead, 21, 1041, 0, 8, Nothing, Enums.PackagePriority.Normal))
        packageRows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, packageUnlock, 58, 1760, 0, 8, Nothing, Enums.PackagePriority.Normal))
        packageRows.Add(Valvivio.DAL.ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, packageHeldOpen, 59, 1768, 0, 8, Nothing, Enums.PackagePriority.Normal))
        Return packageRows
    End Function

End Class
