''' <summary>
''' Columns sit at 0, 5, 10 and 15 cm within the 19 cm width; each header caption shares its data
''' box's position and width, so move both together.
''' </summary>
Public Class HolidaySummaryDetails
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' InitializeComponent builds the whole layout; the sub-report starts with an
    ''' InstanceReportSource whose ReportDocument is Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ScheduleHeader = New Telerik.Reporting.TextBox()
        Me.DoorHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleStatusHeader = New Telerik.Reporting.TextBox()
        Me.ACUHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Schedule = New Telerik.Reporting.TextBox()
        Me.Door = New Telerik.Reporting.TextBox()
        Me.ACU = New Telerik.Reporting.TextBox()
        Me.SubReportSchedules = New Telerik.Reporting.SubReport()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6499999761581421R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleHeader, Me.DoorHeader, Me.ScheduleStatusHeader, Me.ACUHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Double
        Me.GroupHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ScheduleHeader
        '
        Me.ScheduleHeader.CanGrow = True
        Me.ScheduleHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleHeader.Name = "ScheduleHeader"
        Me.ScheduleHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleHeader.StyleName = "Caption"
        Me.ScheduleHeader.Value = "= My.Localize(""Schedule"")"
        '
        'DoorHeader
        '
        Me.DoorHeader.CanGrow = True
        Me.DoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DoorHeader.Name = "DoorHeader"
        Me.DoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DoorHeader.StyleName = "Caption"
        Me.DoorHeader.Value = "= My.Localize(""Door"")"
        '
        'ScheduleStatusHeader
        '
        Me.ScheduleStatusHeader.CanGrow = True
        Me.ScheduleStatusHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleStatusHeader.Name = "ScheduleStatusHeader"
        Me.ScheduleStatusHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleStatusHeader.StyleName = "Caption"
        Me.ScheduleStatusHeader.Value = "= My.Localize(""Status"")"
        '
        'ACUHeader
        '
        Me.ACUHeader.CanGrow = True
        Me.ACUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUHeader.Name = "ACUHeader"
        Me.ACUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ACUHeader.StyleName = "Caption"
        Me.ACUHeader.Value = "= My.Localize(""ACU"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Schedule, Me.Door, Me.ACU, Me.SubReportSchedules})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'Schedule
        '
        Me.Schedule.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        FormattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.Schedule.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1, FormattingRule2})
        Me.Schedule.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Schedule.Name = "Schedule"
        Me.Schedule.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Schedule.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Schedule.StyleName = "Data"
        Me.Schedule.Value = "=My.NotAssigned(Fields.TimeZoneName)"
        '
        'Door
        '
        Me.Door.CanGrow = True
        Me.Door.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Door.Name = "Door"
        Me.Door.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Door.StyleName = "Data"
        Me.Door.Value = "=Fields.DoorName"
        '
        'ACU
        '
        Me.ACU.CanGrow = True
        Me.ACU.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACU.Name = "ACU"
        Me.ACU.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ACU.StyleName = "Data"
        Me.ACU.Value = "= Fields.PanelName"
        '
        'SubReportSchedules
        '
        Me.SubReportSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.SubReportSchedules.Name = "SubReportSchedules"
        InstanceReportSource1.ReportDocument = Nothing
        Me.SubReportSchedules.ReportSource = InstanceReportSource1
        Me.SubReportSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SubReportSchedules.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'labelsGroup
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "HolidaySummaryDetails"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReportParameter1.Name = "HolidayID"
        Me.ReportParameters.Add(ReportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Shows the TimeZoneName field through My.NotAssigned, and two conditional rules change its
    ''' colour when TimeZoneID equals either fixed identifier.
    ''' </summary>
    Friend WithEvents Schedule As Telerik.Reporting.TextBox
    Friend WithEvents Door As Telerik.Reporting.TextBox
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ScheduleHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleStatusHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACUHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACU As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Fills the 15 cm Status column, 4 cm wide, matching ScheduleStatusHeader.
    ''' </summary>
    Friend WithEvents SubReportSchedules As Telerik.Reporting.SubReport
End Class
