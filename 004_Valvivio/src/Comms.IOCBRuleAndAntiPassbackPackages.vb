Imports Valvivio.Enums
Imports Valvivio.DAL
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Data.SqlClient

Partial Friend Class Comms
#Region "ACU Configuration Packages"
    Public Shared Function CreateIOCBTimerPackageRow(a As ACU)
        ' These panel types get no timer package, and callers must handle a Nothing result. The
        ' rule package methods skip the same four types.
        If a.PanelType = PanelType.CA100 OrElse a.PanelType = PanelType.CA200 OrElse a.PanelType = PanelType.CA8WLS OrElse a.PanelType = PanelType.CA150WLN Then
            Return Nothing
        End If

        ' ChrW("255") converts the string to code 255, so any slot with no configured input or
        ' output stays 255. Number is 1-based and Mid$ never changes the length, so each half
        ' stays 64 chars.
        Dim input As String = New String(ChrW("255"), 64)
        Dim output As String = New String(ChrW("255"), 64)

        For Each i In a.IOCBInputs
            Mid$(input, i.Number, 1) = ChrW(i.Timer)
        Next

        For Each i In a.IOCBOutputs
            Mid$(output, i.Number, 1) = ChrW(i.Timer)
        Next

        ' Outputs come first, then inputs: 64 + 64 = 128 chars, which matches the declared length
        ' of 128.
        Return ServerPackage.NewPackageRow(a.Parent.id, a.ID, 0, Nothing, output & input, 24, PackageSubType.AcuTimers, 0, 128)
    End Function

    Public Shared Sub CreateIOCBRulePackage(a As ACU)
        'i.e. when an input is momentarily switched, an output is toggled and a pulse is issued to the output
        'When an ACU resets, all inputs are "low", and "pulse reset done" is set. So, when an ACU is reset, it
        'is NOT receiving a pulse to turn the output off. So, we need to call "ACU ON/OFF control package load to
        'set the current state of the ACU's OUTPUTS
        'The other thing to note is that those OUTPUTS that are configured as "BY I/O CONFIG" for default and
        'alarm cannot make use of the RFA, [RFC][RFP][DTS][DTD] events since no state change has yet to occur.
        'furthermore, any "BY I/O CONFIG" default consumes a memory block, meaning that there are less available
        If a.PanelType = PanelType.CA100 Then
            'do nothing
        ElseIf a.PanelType = PanelType.CA200 Then
            'do nothing
        ElseIf a.PanelType = PanelType.CA8WLS Then
            'do nothing
        ElseIf a.PanelType = PanelType.CA150WLN Then
            'do nothing
        Else
            ' ChrW("000") is code 0, so every slot that no rule touches is sent as 0.
            Dim param1 As String = New String(ChrW("000"), 64)
            Dim param2 As String = New String(ChrW("000"), 64)
            Dim param3 As String = New String(ChrW("000"), 64)
            Dim param4 As String = New String(ChrW("000"), 64)
            ' All four arrays are indexed by PrimaryInput.Number. A later rule with the same
            ' primary input overwrites every slot an earlier rule wrote.
            For Each iocbr In a.IOCBRules
                Select Case iocbr.Mode
                    Case IOCBRuleMode.OptionalIODelayedOutput
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(&H81)
                    Case IOCBRuleMode.OptionalIOTimedOutput
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(&H82)
                    Case IOCBRuleMode.OptionalIOPulsedOutput
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(&H83)
                    Case IOCBRuleMode.ManualPulseControl
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(&H8)
                    Case Else
                        ' Other modes go out as their raw enum value.
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(iocbr.Mode)
                End Select
                ' NotUsed leaves the initial 0, which is the same byte sent for RTE.
                If iocbr.InputOperator <> InputOperator.NotUsed Then
                    If iocbr.InputOperator = InputOperator.RTE Then
                        'a NULL character is what the spec wants for an RTE
                        Mid$(param2, iocbr.PrimaryInput.Number, 1) = vbNullChar
                    Else
                        ' The operator is shifted down by one, so an operator with value 3 is sent
                        ' as char 2.
                        Mid$(param2, iocbr.PrimaryInput.Number, 1) = ChrW(iocbr.InputOperator - 1)
                    End If
                End If
                Mid$(param3, iocbr.PrimaryInput.Number, 1) = ChrW(iocbr.Output.Number)
                If Not iocbr.SecondaryInput Is Nothing Then
                    ' With no secondary input the slot stays 0.
                    Mid$(param4, iocbr.PrimaryInput.Number, 1) = ChrW(iocbr.SecondaryInput.Number)
                End If
            Next
            ' Each package joins two 64-char arrays into 128 chars.
            ServerPackage.NewPackage(a.Parent.id, a.ID, 0, Nothing, param1 & param2, 24, PackageSubType.AcuInputControllingOutputs, 0, 128)
            ServerPackage.NewPackage(a.Parent.id, a.ID, 0, Nothing, param3 & param4, 24, PackageSubType.AcuOutputControlParameters, 0, 128)
        End If
    End Sub

    ''' <summary>
    ''' This must encode exactly like CreateIOCBRulePackage but return the rows instead of queuing
    ''' them. For the excluded panel types it returns an empty list, not Nothing.
    ''' </summary>
    Public Shared Function CreateIOCBRulePackageRows(a As ACU)
        Dim lstOfPkgs As New List(Of DataRow)
        'i.e. when an input is momentarily switched, an output is toggled and a pulse is issued to the output
        'When an ACU resets, all inputs are "low", and "pulse reset done" is set. So, when an ACU is reset, it
        'is NOT receiving a pulse to turn the output off. So, we need to call "ACU ON/OFF control package load to
        'set the current state of the ACU's OUTPUTS
        'The other thing to note is that those OUTPUTS that are configured as "BY I/O CONFIG" for default and
        'alarm cannot make use of the RFA, [RFC][RFP][DTS][DTD] events since no state change has yet to occur.
        'furthermore, any "BY I/O CONFIG" default consumes a memory block, meaning that there are less available
        If a.PanelType <> PanelType.CA100 AndAlso a.PanelType <> PanelType.CA200 AndAlso a.PanelType <> PanelType.CA8WLS AndAlso a.PanelType <> PanelType.CA150WLN Then
            Dim param1 As String = New String(ChrW("000"), 64)
            Dim param2 As String = New String(ChrW("000"), 64)
            Dim param3 As String = New String(ChrW("000"), 64)
            Dim param4 As String = New String(ChrW("000"), 64)
            For Each iocbr In a.IOCBRules
                Select Case iocbr.Mode
                    Case IOCBRuleMode.OptionalIODelayedOutput
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(&H81)
                    Case IOCBRuleMode.OptionalIOTimedOutput
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(&H82)
                    Case IOCBRuleMode.OptionalIOPulsedOutput
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(&H83)
                    Case IOCBRuleMode.ManualPulseControl
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(&H8)
                    Case Else
                        Mid$(param1, iocbr.PrimaryInput.Number, 1) = ChrW(iocbr.Mode)
                End Select
                If iocbr.InputOperator <> InputOperator.NotUsed Then
                    If iocbr.InputOperator = InputOperator.RTE Then
                        'a NULL character is what the spec wants for an RTE
                        Mid$(param2, iocbr.PrimaryInput.Number, 1) = vbNullChar
                    Else
                        Mid$(param2, iocbr.PrimaryInput.Number, 1) = ChrW(iocbr.InputOperator - 1)
                    End If
                End If
                Mid$(param3, iocbr.PrimaryInput.Number, 1) = ChrW(iocbr.Output.Number)
                If Not iocbr.SecondaryInput Is Nothing Then
                    Mid$(param4, iocbr.PrimaryInput.Number, 1) = ChrW(iocbr.SecondaryInput.Number)
                End If
            Next
            lstOfPkgs.Add(ServerPackage.NewPackageRow(a.Parent.id, a.ID, 0, Nothing, param1 & param2, 24, PackageSubType.AcuInputControllingOutputs, 0, 128))
            lstOfPkgs.Add(ServerPackage.NewPackageRow(a.Parent.id, a.ID, 0, Nothing, param3 & param4, 24, PackageSubType.AcuOutputControlParameters, 0, 128))
        End If
        Return lstOfPkgs
    End Function

    'anti passback (configuration only...see PK1367)
    Public Shared Sub CreateAntiPassbackPackage(a As ACU)
        ' With no settings, all three values stay zero, which is the same bytes as Hard mode with
        ' no executive groups.
        Dim param1 As String = ChrW(&H0)
        Dim param2 As String = ChrW(&H0)
        ' Two chars: the beginning executive group in position 1 and the ending group in position
        ' 2.
        Dim param3 As String = ChrW(&H0) & ChrW(&H0)

        If Not a.AntiPassbackSettings Is Nothing Then
            Select Case a.AntiPassbackSettings.Mode
                Case AntiPassbackMode.Hard
                    param1 = ChrW(&H0)
                    param2 = ChrW(&H0)
                Case AntiPassbackMode.HardWithSoftInCommsFail
                    param1 = ChrW(&H20) '00100000
                    param2 = ChrW(&H0)
                Case AntiPassbackMode.Soft
                    param1 = ChrW(&H80) '10000000
                    param2 = ChrW(&H0)
                Case AntiPassbackMode.Timed
                    param1 = ChrW(&H40) '01000000
                    ' TimedMinutes is sent as a single character, and the declared length of this
                    ' package is 1.
                    param2 = ChrW(a.AntiPassbackSettings.TimedMinutes)
                Case Else
                    param1 = ChrW(&H0)
                    param2 = ChrW(&H0)
            End Select

            ' A missing group leaves its position at 0.
            If Not a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup Is Nothing Then
                Mid$(param3, 1, 1) = ChrW(a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup.Number)
            End If

            If Not a.AntiPassbackSettings.ExecutiveGroups.EndingGroup Is Nothing Then
                Mid$(param3, 2, 1) = ChrW(a.AntiPassbackSettings.ExecutiveGroups.EndingGroup.Number)
            End If
        Else
            param1 = ChrW(&H0)
            param2 = ChrW(&H0)
            param3 = ChrW(&H0) & ChrW(&H0)
        End If

        ' Declared lengths 1, 1 and 2 match the lengths of param1, param2 and param3.
        ServerPackage.NewPackage(a.Parent.id, a.ID, 0, Nothing, param1, 26, PackageSubType.AcuAntiPassBack, 0, 1)
        ServerPackage.NewPackage(a.Parent.id, a.ID, 0, Nothing, param2, 26, PackageSubType.AcuAntiPassBackExceptionTime, 0, 1)
        ServerPackage.NewPackage(a.Parent.id, a.ID, 0, Nothing, param3, 26, PackageSubType.AcuAntiPassBackGroups, 0, 2)
    End Sub

    ''' <summary>
    ''' This must stay in step with CreateAntiPassbackPackage, returning the three rows in the same
    ''' order.
    ''' </summary>
    Public Shared Function CreateAntiPassbackPackageRows(a As ACU)
        Dim lstOfPkgs As New List(Of DataRow)
        Dim param1 As String = ChrW(&H0)
        Dim param2 As String = ChrW(&H0)
        Dim param3 As String = ChrW(&H0) & ChrW(&H0)

        If Not a.AntiPassbackSettings Is Nothing Then
            Select Case a.AntiPassbackSettings.Mode
                Case AntiPassbackMode.Hard
                    param1 = ChrW(&H0)
                    param2 = ChrW(&H0)
                Case AntiPassbackMode.HardWithSoftInCommsFail
                    param1 = ChrW(&H20) '00100000
                    param2 = ChrW(&H0)
                Case AntiPassbackMode.Soft
                    param1 = ChrW(&H80) '10000000
                    param2 = ChrW(&H0)
                Case AntiPassbackMode.Timed
                    param1 = ChrW(&H40) '01000000
                    param2 = ChrW(a.AntiPassbackSettings.TimedMinutes)
                Case Else
                    param1 = ChrW(&H0) 'doesn't matter
                    param2 = ChrW(&H0) 'doesn't matter
            End Select

            If Not a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup Is Nothing Then
                Mid$(param3, 1, 1) = ChrW(a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup.Number)
            End If

            If Not a.AntiPassbackSettings.ExecutiveGroups.EndingGroup Is Nothing Then
                Mid$(param3, 2, 1) = ChrW(a.AntiPassbackSettings.ExecutiveGroups.EndingGroup.Number)
            End If
        Else
            param1 = ChrW(&H0)
            param2 = ChrW(&H0)
            param3 = ChrW(&H0) & ChrW(&H0)
        End If
        lstOfPkgs.Add(ServerPackage.NewPackageRow(a.Parent.id, a.ID, 0, Nothing, param1, 26, PackageSubType.AcuAntiPassBack, 0, 1))
        lstOfPkgs.Add(ServerPackage.NewPackageRow(a.Parent.id, a.ID, 0, Nothing, param2, 26, PackageSubType.AcuAntiPassBackExceptionTime, 0, 1))
        lstOfPkgs.Add(ServerPackage.NewPackageRow(a.Parent.id, a.ID, 0, Nothing, param3, 26, PackageSubType.AcuAntiPassBackGroups, 0, 2))
        Return lstOfPkgs
    End Function

    ''' <summary>
    ''' With trans, this queues one credential package per distinct credential for each panel with
    ''' anti-passback enabled. For example, 3 transactions over 2 credentials on 2 enabled panels
    ''' give 4 packages. An empty list queues nothing. Without trans, every ACU gets a site-wide
    ''' reset.
    ''' </summary>
    Public Shared Sub CreateResetAntiPassbackPackage(s As Site, Optional trans As List(Of Transaction) = Nothing)
        Dim cred As String
        If trans IsNot Nothing Then
            ' Only Credential_ID is used, so which transaction of each group is kept does not
            ' matter.
            For Each t In trans.GroupBy(Function(tr) tr.Credential_ID).Select(Function(grp) grp.First())
                For Each pnl In s.Panels.Where(Function(p)
                                                   Return p.AntiPassBackEnabled
                                               End Function)
                    cred = "U"
                    ' Here the credential id goes in the position that other calls use for the
                    ' subtype.
                    ServerPackage.NewPackage(s.ID, pnl.ID, 0, Nothing, cred, PackageType.AcuCredentialAntipass, t.Credential_ID.ToString, 0, 0)
                Next
            Next
        Else
            cred = Nothing
            ' The reset goes to every ACU whether or not AntiPassBackEnabled is set.
            For Each pnl In s.Panels
                If TypeOf pnl Is ACU Then
                    ServerPackage.NewPackage(s.ID, pnl.ID, 0, Nothing, cred, PackageType.AcuResetAntiPassback, 0, 0, 32)
                End If

            Next
        End If
    End Sub

#End Region

End Class
