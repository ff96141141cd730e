''' <summary>
''' Site setup report: the report header shows one site's fields, and the group footer stacks the
''' sub-reports. Every sub-report source is created with no document, so each prints nothing until
''' one is assigned.
''' </summary>
Public Class SiteSetup
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' InitializeComponent must run here before anything touches the item fields, because they stay
    ''' Nothing until it builds and places them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the report designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'Required by the Telerik Reporting Designer
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SiteSetup))
        Dim ReportSource2 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource4 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource5 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource3 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource6 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource7 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource10 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource11 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource12 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource8 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource13 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource14 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource15 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource16 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource17 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource18 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource19 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource20 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource9 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource23 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource24 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource25 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim ReportSource26 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim ReportSource28 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource21 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim ReportSource27 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim ReportSource22 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule4 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule5 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule5 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.SubReportUsers = New Telerik.Reporting.SubReport()
        Me.SubReportHolidays = New Telerik.Reporting.SubReport()
        Me.SubReportInputs = New Telerik.Reporting.SubReport()
        Me.SubReportReaders = New Telerik.Reporting.SubReport()
        Me.SubReportDoors = New Telerik.Reporting.SubReport()
        Me.SubReportAuxiliaryOutputs = New Telerik.Reporting.SubReport()
        Me.SubReportInputSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportGroups = New Telerik.Reporting.SubReport()
        Me.SubReportReaderSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportDoorSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportAuxiliaryOutputSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBOutputSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportPresent3 = New Telerik.Reporting.SubReport()
        Me.SubReportFloorSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportGlobalIOs = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBInputs = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBOutputs = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBRules = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBInputSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportPanels = New Telerik.Reporting.SubReport()
        Me.SubReportDoorGALs = New Telerik.Reporting.SubReport()
        Me.SubReportBanks = New Telerik.Reporting.SubReport()
        Me.SubReportFloors = New Telerik.Reporting.SubReport()
        Me.SubReportElevatorGALs = New Telerik.Reporting.SubReport()
        Me.SubReportEPlexDoors = New Telerik.Reporting.SubReport()
        Me.SubReportEPlexDoorSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportEPlexGroupAccessLevels = New Telerik.Reporting.SubReport()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.SiteDescription = New Telerik.Reporting.TextBox()
        Me.SiteImage = New Telerik.Reporting.PictureBox()
        Me.DefaultGroupAccessHeader = New Telerik.Reporting.TextBox()
        Me.PoolingSuspended = New Telerik.Reporting.CheckBox()
        Me.DefaultGroupAccess = New Telerik.Reporting.TextBox()
        Me.ExtendedMemory = New Telerik.Reporting.CheckBox()
        Me.ADAgent = New Telerik.Reporting.CheckBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.TextBox2 = New Telerik.Reporting.TextBox()
        Me.ReportFooter = New Telerik.Reporting.ReportFooterSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(3.2159991264343262R)
        Me.GroupFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SubReportUsers, Me.SubReportHolidays, Me.SubReportInputs, Me.SubReportReaders, Me.SubReportDoors, Me.SubReportAuxiliaryOutputs, Me.SubReportInputSchedules, Me.SubReportGroups, Me.SubReportReaderSchedules, Me.SubReportDoorSchedules, Me.SubReportAuxiliaryOutputSchedules, Me.SubReportIOCBOutputSchedules, Me.SubReportPresent3, Me.SubReportFloorSchedules, Me.SubReportGlobalIOs, Me.SubReportIOCBInputs, Me.SubReportIOCBOutputs, Me.SubReportIOCBRules, Me.SubReportIOCBInputSchedules, Me.SubReportSchedules, Me.SubReportPanels, Me.SubReportDoorGALs, Me.SubReportBanks, Me.SubReportFloors, Me.SubReportElevatorGALs, Me.SubReportEPlexDoors, Me.SubReportEPlexDoorSchedules, Me.SubReportEPlexGroupAccessLevels})
        Me.GroupFooter.KeepTogether = False
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = True
        '
        'SubReportUsers
        '
        Me.SubReportUsers.KeepTogether = False
        Me.SubReportUsers.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SubReportUsers.Name = "SubReportUsers"
        ReportSource2.ReportDocument = Nothing
        Me.SubReportUsers.ReportSource = ReportSource2
        Me.SubReportUsers.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.SubReportUsers.Style.Visible = True
        '
        'SubReportHolidays
        '
        Me.SubReportHolidays.KeepTogether = False
        Me.SubReportHolidays.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(3.1159992218017578R))
        Me.SubReportHolidays.Name = "SubReportHolidays"
        ReportSource4.ReportDocument = Nothing
        Me.SubReportHolidays.ReportSource = ReportSource4
        Me.SubReportHolidays.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportInputs
        '
        Me.SubReportInputs.KeepTogether = False
        Me.SubReportInputs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.0159993171691895R))
        Me.SubReportInputs.Name = "SubReportInputs"
        ReportSource5.ReportDocument = Nothing
        Me.SubReportInputs.ReportSource = ReportSource5
        Me.SubReportInputs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportReaders
        '
        Me.SubReportReaders.KeepTogether = False
        Me.SubReportReaders.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.71599894762039185R))
        Me.SubReportReaders.Name = "SubReportReaders"
        ReportSource3.ReportDocument = Nothing
        Me.SubReportReaders.ReportSource = ReportSource3
        Me.SubReportReaders.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportDoors
        '
        Me.SubReportDoors.KeepTogether = False
        Me.SubReportDoors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896R))
        Me.SubReportDoors.Name = "SubReportDoors"
        ReportSource6.ReportDocument = Nothing
        Me.SubReportDoors.ReportSource = ReportSource6
        Me.SubReportDoors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportAuxiliaryOutputs
        '
        Me.SubReportAuxiliaryOutputs.KeepTogether = False
        Me.SubReportAuxiliaryOutputs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.91599929332733154R))
        Me.SubReportAuxiliaryOutputs.Name = "SubReportAuxiliaryOutputs"
        ReportSource7.ReportDocument = Nothing
        Me.SubReportAuxiliaryOutputs.ReportSource = ReportSource7
        Me.SubReportAuxiliaryOutputs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportInputSchedules
        '
        Me.SubReportInputSchedules.KeepTogether = False
        Me.SubReportInputSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.2159988880157471R))
        Me.SubReportInputSchedules.Name = "SubReportInputSchedules"
        ReportSource10.ReportDocument = Nothing
        Me.SubReportInputSchedules.ReportSource = ReportSource10
        Me.SubReportInputSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportGroups
        '
        Me.SubReportGroups.KeepTogether = False
        Me.SubReportGroups.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.6159987449645996R))
        Me.SubReportGroups.Name = "SubReportGroups"
        ReportSource1.ReportDocument = Nothing
        Me.SubReportGroups.ReportSource = ReportSource1
        Me.SubReportGroups.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportReaderSchedules
        '
        Me.SubReportReaderSchedules.KeepTogether = False
        Me.SubReportReaderSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.0159988403320312R))
        Me.SubReportReaderSchedules.Name = "SubReportReaderSchedules"
        ReportSource11.ReportDocument = Nothing
        Me.SubReportReaderSchedules.ReportSource = ReportSource11
        Me.SubReportReaderSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportDoorSchedules
        '
        Me.SubReportDoorSchedules.KeepTogether = False
        Me.SubReportDoorSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.8159985542297363R))
        Me.SubReportDoorSchedules.Name = "SubReportDoorSchedules"
        ReportSource12.ReportDocument = Nothing
        Me.SubReportDoorSchedules.ReportSource = ReportSource12
        Me.SubReportDoorSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportAuxiliaryOutputSchedules
        '
        Me.SubReportAuxiliaryOutputSchedules.KeepTogether = False
        Me.SubReportAuxiliaryOutputSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.1159987449645996R))
        Me.SubReportAuxiliaryOutputSchedules.Name = "SubReportAuxiliaryOutputSchedules"
        ReportSource8.ReportDocument = Nothing
        Me.SubReportAuxiliaryOutputSchedules.ReportSource = ReportSource8
        Me.SubReportAuxiliaryOutputSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportIOCBOutputSchedules
        '
        Me.SubReportIOCBOutputSchedules.KeepTogether = False
        Me.SubReportIOCBOutputSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.4159989356994629R))
        Me.SubReportIOCBOutputSchedules.Name = "SubReportIOCBOutputSchedules"
        ReportSource13.ReportDocument = Nothing
        Me.SubReportIOCBOutputSchedules.ReportSource = ReportSource13
        Me.SubReportIOCBOutputSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportPresent3
        '
        Me.SubReportPresent3.KeepTogether = False
        Me.SubReportPresent3.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(3.0159993171691895R))
        Me.SubReportPresent3.Name = "SubReportPresent3"
        ReportSource14.ReportDocument = Nothing
        Me.SubReportPresent3.ReportSource = ReportSource14
        Me.SubReportPresent3.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportFloorSchedules
        '
        Me.SubReportFloorSchedules.KeepTogether = False
        Me.SubReportFloorSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.5159988403320312R))
        Me.SubReportFloorSchedules.Name = "SubReportFloorSchedules"
        ReportSource15.ReportDocument = Nothing
        Me.SubReportFloorSchedules.ReportSource = ReportSource15
        Me.SubReportFloorSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportGlobalIOs
        '
        Me.SubReportGlobalIOs.KeepTogether = False
        Me.SubReportGlobalIOs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.4159983396530151R))
        Me.SubReportGlobalIOs.Name = "SubReportGlobalIOs"
        ReportSource16.ReportDocument = Nothing
        Me.SubReportGlobalIOs.ReportSource = ReportSource16
        Me.SubReportGlobalIOs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportIOCBInputs
        '
        Me.SubReportIOCBInputs.KeepTogether = False
        Me.SubReportIOCBInputs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.1159993410110474R))
        Me.SubReportIOCBInputs.Name = "SubReportIOCBInputs"
        ReportSource17.ReportDocument = Nothing
        Me.SubReportIOCBInputs.ReportSource = ReportSource17
        Me.SubReportIOCBInputs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportIOCBOutputs
        '
        Me.SubReportIOCBOutputs.KeepTogether = False
        Me.SubReportIOCBOutputs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2159993648529053R))
        Me.SubReportIOCBOutputs.Name = "SubReportIOCBOutputs"
        ReportSource18.ReportDocument = Nothing
        Me.SubReportIOCBOutputs.ReportSource = ReportSource18
        Me.SubReportIOCBOutputs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.SubReportIOCBOutputs.Style.BackgroundColor = System.Drawing.Color.Empty
        '
        'SubReportIOCBRules
        '
        Me.SubReportIOCBRules.KeepTogether = False
        Me.SubReportIOCBRules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3159992694854736R))
        Me.SubReportIOCBRules.Name = "SubReportIOCBRules"
        ReportSource19.ReportDocument = Nothing
        Me.SubReportIOCBRules.ReportSource = ReportSource19
        Me.SubReportIOCBRules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportIOCBInputSchedules
        '
        Me.SubReportIOCBInputSchedules.KeepTogether = False
        Me.SubReportIOCBInputSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.3159990310668945R))
        Me.SubReportIOCBInputSchedules.Name = "SubReportIOCBInputSchedules"
        ReportSource20.ReportDocument = Nothing
        Me.SubReportIOCBInputSchedules.ReportSource = ReportSource20
        Me.SubReportIOCBInputSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportSchedules
        '
        Me.SubReportSchedules.KeepTogether = False
        Me.SubReportSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.7159992456436157R))
        Me.SubReportSchedules.Name = "SubReportSchedules"
        ReportSource9.ReportDocument = Nothing
        Me.SubReportSchedules.ReportSource = ReportSource9
        Me.SubReportSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportPanels
        '
        Me.SubReportPanels.KeepTogether = False
        Me.SubReportPanels.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.SubReportPanels.Name = "SubReportPanels"
        ReportSource21.ReportDocument = Nothing
        Me.SubReportPanels.ReportSource = ReportSource21
        Me.SubReportPanels.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportDoorGALs
        '
        Me.SubReportDoorGALs.KeepTogether = False
        Me.SubReportDoorGALs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.715998888015747R))
        Me.SubReportDoorGALs.Name = "SubReportDoorGALs"
        ReportSource22.ReportDocument = Nothing
        Me.SubReportDoorGALs.ReportSource = ReportSource22
        Me.SubReportDoorGALs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportBanks
        '
        Me.SubReportBanks.KeepTogether = False
        Me.SubReportBanks.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.5159993171691895R))
        Me.SubReportBanks.Name = "SubReportBanks"
        ReportSource23.ReportDocument = Nothing
        Me.SubReportBanks.ReportSource = ReportSource23
        Me.SubReportBanks.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportFloors
        '
        Me.SubReportFloors.KeepTogether = False
        Me.SubReportFloors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.6159985065460205R))
        Me.SubReportFloors.Name = "SubReportFloors"
        ReportSource24.ReportDocument = Nothing
        Me.SubReportFloors.ReportSource = ReportSource24
        Me.SubReportFloors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportElevatorGALs
        '
        Me.SubReportElevatorGALs.KeepTogether = False
        Me.SubReportElevatorGALs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.8159987926483154R))
        Me.SubReportElevatorGALs.Name = "SubReportElevatorGALs"
        ReportSource25.ReportDocument = Nothing
        Me.SubReportElevatorGALs.ReportSource = ReportSource25
        Me.SubReportElevatorGALs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportEPlexDoors
        '
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        FormattingRule1.Style.Visible = False
        Me.SubReportEPlexDoors.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.SubReportEPlexDoors.KeepTogether = False
        Me.SubReportEPlexDoors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.51599884033203125R))
        Me.SubReportEPlexDoors.Name = "SubReportEPlexDoors"
        ReportSource26.ReportDocument = Nothing
        Me.SubReportEPlexDoors.ReportSource = ReportSource26
        Me.SubReportEPlexDoors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportEPlexDoorSchedules
        '
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        FormattingRule2.Style.Visible = False
        Me.SubReportEPlexDoorSchedules.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule2})
        Me.SubReportEPlexDoorSchedules.KeepTogether = False
        Me.SubReportEPlexDoorSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.9159989356994629R))
        Me.SubReportEPlexDoorSchedules.Name = "SubReportEPlexDoorSchedules"
        ReportSource28.ReportDocument = Nothing
        Me.SubReportEPlexDoorSchedules.ReportSource = ReportSource28
        Me.SubReportEPlexDoorSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportEPlexGroupAccessLevels
        '
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        FormattingRule3.Style.Visible = False
        Me.SubReportEPlexGroupAccessLevels.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule3})
        Me.SubReportEPlexGroupAccessLevels.KeepTogether = False
        Me.SubReportEPlexGroupAccessLevels.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.9159991741180420R))
        Me.SubReportEPlexGroupAccessLevels.Name = "SubReportEPlexGroupAccessLevels"
        ReportSource27.ReportDocument = Nothing
        Me.SubReportEPlexGroupAccessLevels.ReportSource = ReportSource27
        Me.SubReportEPlexGroupAccessLevels.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = False
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R))
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = "Title"
        Me.ReportTitle.Value = "= My.Localize(""SiteSetupReport"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(82.0R), Telerik.Reporting.Drawing.Unit.Pixel(50.0R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.ReportImage.Style.Visible = True
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.PageNumber, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Double
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(6.5540008544921875R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SiteName, Me.SiteDescription, Me.SiteImage, Me.DefaultGroupAccessHeader, Me.PoolingSuspended, Me.DefaultGroupAccess, Me.ExtendedMemory, Me.ADAgent, Me.TextBox1, Me.TextBox2})
        Me.ReportHeader.KeepTogether = False
        Me.ReportHeader.Name = "ReportHeader"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.SiteName.Style.Visible = True
        Me.SiteName.StyleName = ""
        Me.SiteName.Value = "=Fields.Name"
        '
        'SiteDescription
        '
        Me.SiteDescription.CanGrow = True
        Me.SiteDescription.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(4.7000002861022949R))
        Me.SiteDescription.Name = "SiteDescription"
        Me.SiteDescription.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(1.5999997854232788R))
        Me.SiteDescription.Style.Font.Name = "Arial"
        Me.SiteDescription.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.SiteDescription.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.SiteDescription.StyleName = "Data"
        Me.SiteDescription.Value = "=Fields.Description"
        '
        'SiteImage
        '
        Me.SiteImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896R), Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896R))
        Me.SiteImage.MimeType = ""
        Me.SiteImage.Name = "SiteImage"
        Me.SiteImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(6.0R))
        Me.SiteImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.SiteImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.SiteImage.Value = "=Fields.Contents"
        '
        'DefaultGroupAccessHeader
        '
        Me.DefaultGroupAccessHeader.CanGrow = True
        Me.DefaultGroupAccessHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.DefaultGroupAccessHeader.Name = "DefaultGroupAccessHeader"
        Me.DefaultGroupAccessHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.9000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DefaultGroupAccessHeader.StyleName = "Caption"
        Me.DefaultGroupAccessHeader.Value = "= My.Localize(""DefaultGroupAccess"")"
        '
        'PoolingSuspended
        '
        Me.PoolingSuspended.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(4.0R))
        Me.PoolingSuspended.Name = "PoolingSuspended"
        Me.PoolingSuspended.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PoolingSuspended.StyleName = "Caption"
        Me.PoolingSuspended.Text = "= My.Localize(""PollingSuspended"")"
        Me.PoolingSuspended.Value = "= Fields.PollingSuspended"
        '
        'DefaultGroupAccess
        '
        Me.DefaultGroupAccess.CanGrow = True
        FormattingRule4.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.DefaultTimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        FormattingRule4.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        FormattingRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        FormattingRule5.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.DefaultTimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        FormattingRule5.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        FormattingRule5.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule5.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DefaultGroupAccess.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule4, FormattingRule5})
        Me.DefaultGroupAccess.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.DefaultGroupAccess.Name = "DefaultGroupAccess"
        Me.DefaultGroupAccess.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DefaultGroupAccess.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.DefaultGroupAccess.Style.Font.Name = "Arial"
        Me.DefaultGroupAccess.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.DefaultGroupAccess.StyleName = "Data"
        Me.DefaultGroupAccess.Value = "= My.NoAccessTimeZone(Fields.TimeZoneName)"
        '
        'ExtendedMemory
        '
        Me.ExtendedMemory.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(3.3000001907348633R))
        Me.ExtendedMemory.Name = "ExtendedMemory"
        Me.ExtendedMemory.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ExtendedMemory.StyleName = "Caption"
        Me.ExtendedMemory.Text = "= My.Localize(""Enable90000CredentialSupport"")"
        Me.ExtendedMemory.Value = "= Fields.ExtendedMemory"
        '
        'ADAgent
        '
        Me.ADAgent.Bindings.AddRange(New Telerik.Reporting.Binding() {New Telerik.Reporting.Binding("Visible", "= My.ADLicense()")})
        Me.ADAgent.CanShrink = True
        Me.ADAgent.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.ADAgent.Name = "ADAgent"
        Me.ADAgent.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ADAgent.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.ADAgent.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ADAgent.Style.Visible = True
        Me.ADAgent.StyleName = "Caption"
        Me.ADAgent.Text = "= My.Localize(""ADAgent"")"
        Me.ADAgent.Value = "= Fields.ADAgent"
        '
        'TextBox1
        '
        Me.TextBox1.CanGrow = True
        Me.TextBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.000208854675293R), Telerik.Reporting.Drawing.Unit.Cm(1.8999998569488525R))
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TextBox1.Style.Color = System.Drawing.Color.Black
        Me.TextBox1.Style.Font.Name = "Arial"
        Me.TextBox1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.TextBox1.StyleName = "Data"
        Me.TextBox1.Value = "= My.SiteResetAntiPassback(Fields.ResetAntipassbackTime)"
        '
        'TextBox2
        '
        Me.TextBox2.CanGrow = True
        Me.TextBox2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.1000003814697266R), Telerik.Reporting.Drawing.Unit.Cm(1.8999998569488525R))
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.9000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TextBox2.StyleName = "Caption"
        Me.TextBox2.Value = "= My.Localize(""ResetAntiPassback"")"
        '
        'ReportFooter
        '
        Me.ReportFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R)
        Me.ReportFooter.Name = "ReportFooter"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R)
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'labelsGroup
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Name = "labelsGroup"
        '
        'SiteSetup
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.PageFooter, Me.ReportHeader, Me.ReportFooter, Me.Detail})
        Me.Name = "SiteSetup"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(1, Byte), Integer))
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Italic = False
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        StyleRule1.Style.Font.Strikeout = False
        StyleRule1.Style.Font.Underline = False
        StyleRule1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule2.Style.Color = System.Drawing.Color.Black
        StyleRule2.Style.Font.Bold = True
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule3.Style.Font.Name = "Arial"
        StyleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("PageInfo")})
        StyleRule4.Style.Font.Name = "Arial"
        StyleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        StyleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule5.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("SubReportTitle")})
        StyleRule5.Style.Color = System.Drawing.Color.Navy
        StyleRule5.Style.Font.Bold = True
        StyleRule5.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        StyleRule5.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3, StyleRule4, StyleRule5})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    ''' <summary>
    ''' The header is 6.554 cm tall so that it fits SiteImage (top 0.3 cm, height 6.0) and
    ''' SiteDescription (top 4.7 cm, height 1.6), both ending at 6.3 cm.
    ''' </summary>
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    ''' <summary>
    ''' CanGrow lets a long Fields.Name push the items below it down instead of being clipped.
    ''' </summary>
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents ReportFooter As Telerik.Reporting.ReportFooterSection
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents SiteDescription As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The page footer holds ReportTime, AuroraVersion and PageNumber at x = 0, 7 and 14 cm, each 5
    ''' cm wide, so together they span the 19 cm report width.
    ''' </summary>
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    ''' <summary>
    ''' Sub-reports print in order of their top position, not the order declared here. Each is 0.1
    ''' cm tall, so the last one (Holidays at 3.116 cm) ends at 3.216 cm, which is the footer
    ''' height.
    ''' </summary>
    Friend WithEvents SubReportHolidays As Telerik.Reporting.SubReport
    Friend WithEvents SubReportInputs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportReaders As Telerik.Reporting.SubReport
    Friend WithEvents SubReportDoors As Telerik.Reporting.SubReport
    Friend WithEvents SubReportAuxiliaryOutputs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportInputSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportGroups As Telerik.Reporting.SubReport
    Friend WithEvents SubReportReaderSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportDoorSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportAuxiliaryOutputSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBOutputSchedules As Telerik.Reporting.SubReport
    ''' <summary>
    ''' At 3.016 cm it is second to last, directly above Holidays.
    ''' </summary>
    Friend WithEvents SubReportPresent3 As Telerik.Reporting.SubReport
    Friend WithEvents SubReportFloorSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportGlobalIOs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBInputs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBOutputs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBRules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBInputSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportSchedules As Telerik.Reporting.SubReport
    ''' <summary>
    ''' At top 0 cm this one prints first, followed by Panels at 0.2, Doors at 0.3, EPlexDoors at
    ''' 0.516 and Readers at 0.716.
    ''' </summary>
    Friend WithEvents SubReportUsers As Telerik.Reporting.SubReport
    Friend WithEvents SubReportPanels As Telerik.Reporting.SubReport
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    ''' <summary>
    ''' My.ReportPages gets both the current page number and the page count, and the text is
    ''' right-aligned against the 19 cm edge.
    ''' </summary>
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
    ''' <summary>
    ''' The picture comes from Fields.Contents with no MIME type set, and it is scaled
    ''' proportionally into a 4.5 x 6 cm box.
    ''' </summary>
    Friend WithEvents SiteImage As Telerik.Reporting.PictureBox
    Friend WithEvents PoolingSuspended As Telerik.Reporting.CheckBox
    Friend WithEvents SubReportDoorGALs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportBanks As Telerik.Reporting.SubReport
    Friend WithEvents SubReportFloors As Telerik.Reporting.SubReport
    Friend WithEvents SubReportElevatorGALs As Telerik.Reporting.SubReport
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ExtendedMemory As Telerik.Reporting.CheckBox
    ''' <summary>
    ''' Shown only when My.ADLicense() is true.
    ''' </summary>
    Friend WithEvents ADAgent As Telerik.Reporting.CheckBox
    ''' <summary>
    ''' This caption runs from x = 5.1 cm to 11.0 cm, where the DefaultGroupAccess value begins on
    ''' the same 1.2 cm row.
    ''' </summary>
    Friend WithEvents DefaultGroupAccessHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Two fixed DefaultTimeZone_ID values get their own colour. Any other ID keeps the default
    ''' colour.
    ''' </summary>
    Friend WithEvents DefaultGroupAccess As Telerik.Reporting.TextBox
    ''' <summary>
    ''' This value, from My.SiteResetAntiPassback(Fields.ResetAntipassbackTime), sits at x = 11.0 cm
    ''' on the 1.9 cm row, beside its caption TextBox2.
    ''' </summary>
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox2 As Telerik.Reporting.TextBox
    ''' <summary>
    ''' These three are hidden whenever My.EPlexVisible() returns False.
    ''' </summary>
    Friend WithEvents SubReportEPlexDoors As Telerik.Reporting.SubReport
    ''' <summary>
    ''' Each of the three has its own FormattingRule with the same filter, so changing the condition
    ''' means editing all three rules.
    ''' </summary>
    Friend WithEvents SubReportEPlexDoorSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportEPlexGroupAccessLevels As Telerik.Reporting.SubReport
End Class
