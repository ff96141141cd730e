''' <summary>
''' Rows are grouped by the string form of TimeZoneID, and two fixed ID strings recolour the group's
''' name, so changing how the ID converts to text affects both grouping and colouring. Holiday
''' captions and times are hidden whenever Fields.Type is not 0.
''' </summary>
Public Class SiteSchedules
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Ten columns, each 1.5 cm wide, start at 3.5 cm. The last one ends at 3.5 + 10 × 1.5 = 18.5
    ''' cm, inside the 19 cm report width.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim styleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule4 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule5 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule6 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule7 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule8 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule9 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule10 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim formattingRule11 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule
        Dim nameGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group
        Me.GroupFooterSection = New Telerik.Reporting.GroupFooterSection
        Me.GroupHeaderSection = New Telerik.Reporting.GroupHeaderSection
        Me.ScheduleName = New Telerik.Reporting.TextBox
        Me.MonHeader = New Telerik.Reporting.TextBox
        Me.SunHeader = New Telerik.Reporting.TextBox
        Me.TueHeader = New Telerik.Reporting.TextBox
        Me.WedHeader = New Telerik.Reporting.TextBox
        Me.ThuHeader = New Telerik.Reporting.TextBox
        Me.FridayHeader = New Telerik.Reporting.TextBox
        Me.SatHeader = New Telerik.Reporting.TextBox
        Me.H1Header = New Telerik.Reporting.TextBox
        Me.H2Header = New Telerik.Reporting.TextBox
        Me.H3Header = New Telerik.Reporting.TextBox
        Me.OperationMode = New Telerik.Reporting.TextBox
        Me.Detail = New Telerik.Reporting.DetailSection
        Me.StartTimeHeader = New Telerik.Reporting.TextBox
        Me.EndTimeHeader = New Telerik.Reporting.TextBox
        Me.H2End = New Telerik.Reporting.TextBox
        Me.H2Start = New Telerik.Reporting.TextBox
        Me.H1End = New Telerik.Reporting.TextBox
        Me.H1Start = New Telerik.Reporting.TextBox
        Me.SunEnd = New Telerik.Reporting.TextBox
        Me.SunStart = New Telerik.Reporting.TextBox
        Me.H3End = New Telerik.Reporting.TextBox
        Me.H3Start = New Telerik.Reporting.TextBox
        Me.SatEnd = New Telerik.Reporting.TextBox
        Me.SatStart = New Telerik.Reporting.TextBox
        Me.FridayEnd = New Telerik.Reporting.TextBox
        Me.FridayStart = New Telerik.Reporting.TextBox
        Me.ThuEnd = New Telerik.Reporting.TextBox
        Me.ThuStart = New Telerik.Reporting.TextBox
        Me.WedEnd = New Telerik.Reporting.TextBox
        Me.WedStart = New Telerik.Reporting.TextBox
        Me.TueEnd = New Telerik.Reporting.TextBox
        Me.TueStart = New Telerik.Reporting.TextBox
        Me.MonEnd = New Telerik.Reporting.TextBox
        Me.MonStart = New Telerik.Reporting.TextBox
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection
        Me.TitleLine2 = New Telerik.Reporting.Shape
        Me.ReportTitle = New Telerik.Reporting.TextBox
        Me.TitleLine1 = New Telerik.Reporting.Shape
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooterSection
        '
        Me.GroupFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooterSection.Name = "GroupFooterSection"
        Me.GroupFooterSection.Style.Visible = False
        '
        'GroupHeaderSection
        '
        Me.GroupHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(2.1000001430511475R)
        Me.GroupHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleName, Me.MonHeader, Me.SunHeader, Me.TueHeader, Me.WedHeader, Me.ThuHeader, Me.FridayHeader, Me.SatHeader, Me.H1Header, Me.H2Header, Me.H3Header, Me.OperationMode})
        Me.GroupHeaderSection.Name = "GroupHeaderSection"
        Me.GroupHeaderSection.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeaderSection.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeaderSection.Style.BorderWidth.Bottom = Telerik.Reporting.Drawing.Unit.Point(1.0R)
        '
        'ScheduleName
        '
        Me.ScheduleName.CanGrow = True
        formattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        formattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        formattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        formattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.ScheduleName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1, formattingRule2})
        Me.ScheduleName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.19999979436397552R))
        Me.ScheduleName.Name = "ScheduleName"
        Me.ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ScheduleName.Style.Font.Bold = True
        Me.ScheduleName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ScheduleName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.ScheduleName.StyleName = ""
        Me.ScheduleName.Value = "= Fields.TimeZoneName"
        '
        'MonHeader
        '
        Me.MonHeader.CanGrow = True
        Me.MonHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.499999761581421R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.MonHeader.Name = "MonHeader"
        Me.MonHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.MonHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.MonHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.MonHeader.StyleName = "Caption"
        Me.MonHeader.Value = "= My.Localize(""MondayAbbr"")"
        '
        'SunHeader
        '
        Me.SunHeader.CanGrow = True
        Me.SunHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.500003814697266R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.SunHeader.Name = "SunHeader"
        Me.SunHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SunHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.SunHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SunHeader.StyleName = "Caption"
        Me.SunHeader.Value = "= My.Localize(""SundayAbbr"")"
        '
        'TueHeader
        '
        Me.TueHeader.CanGrow = True
        Me.TueHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.TueHeader.Name = "TueHeader"
        Me.TueHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TueHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.TueHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TueHeader.StyleName = "Caption"
        Me.TueHeader.Value = "= My.Localize(""TuesdayAbbr"")"
        '
        'WedHeader
        '
        Me.WedHeader.CanGrow = True
        Me.WedHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.WedHeader.Name = "WedHeader"
        Me.WedHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.WedHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.WedHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.WedHeader.StyleName = "Caption"
        Me.WedHeader.Value = "= My.Localize(""WednesdayAbbr"")"
        '
        'ThuHeader
        '
        Me.ThuHeader.CanGrow = True
        Me.ThuHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.ThuHeader.Name = "ThuHeader"
        Me.ThuHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ThuHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ThuHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ThuHeader.StyleName = "Caption"
        Me.ThuHeader.Value = "= My.Localize(""ThursdayAbbr"")"
        '
        'FridayHeader
        '
        Me.FridayHeader.CanGrow = True
        Me.FridayHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.50000286102295R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.FridayHeader.Name = "FridayHeader"
        Me.FridayHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FridayHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.FridayHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.FridayHeader.StyleName = "Caption"
        Me.FridayHeader.Value = "= My.Localize(""FridayAbbr"")"
        '
        'SatHeader
        '
        Me.SatHeader.CanGrow = True
        Me.SatHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.00000286102295R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.SatHeader.Name = "SatHeader"
        Me.SatHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SatHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.SatHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SatHeader.StyleName = "Caption"
        Me.SatHeader.Value = "= My.Localize(""SaturdayAbbr"")"
        '
        'H1Header
        '
        Me.H1Header.CanGrow = True
        formattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule3.Style.Visible = False
        Me.H1Header.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule3})
        Me.H1Header.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.H1Header.Name = "H1Header"
        Me.H1Header.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H1Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H1Header.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H1Header.Style.Visible = True
        Me.H1Header.StyleName = "Caption"
        Me.H1Header.Value = "H1"
        '
        'H2Header
        '
        Me.H2Header.CanGrow = True
        formattingRule4.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule4.Style.Visible = False
        Me.H2Header.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule4})
        Me.H2Header.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.50000286102295R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.H2Header.Name = "H2Header"
        Me.H2Header.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H2Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H2Header.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H2Header.StyleName = "Caption"
        Me.H2Header.Value = "H2"
        '
        'H3Header
        '
        Me.H3Header.CanGrow = True
        formattingRule5.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule5.Style.Visible = False
        Me.H3Header.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule5})
        Me.H3Header.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.000003814697266R), Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R))
        Me.H3Header.Name = "H3Header"
        Me.H3Header.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H3Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H3Header.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H3Header.StyleName = "Caption"
        Me.H3Header.Value = "H3"
        '
        'OperationMode
        '
        Me.OperationMode.CanGrow = True
        Me.OperationMode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R), Telerik.Reporting.Drawing.Unit.Cm(0.800000011920929R))
        Me.OperationMode.Name = "OperationMode"
        Me.OperationMode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OperationMode.StyleName = "Data"
        Me.OperationMode.Value = "= My.ScheduleType(Fields.Type)"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.StartTimeHeader, Me.EndTimeHeader, Me.H2End, Me.H2Start, Me.H1End, Me.H1Start, Me.SunEnd, Me.SunStart, Me.H3End, Me.H3Start, Me.SatEnd, Me.SatStart, Me.FridayEnd, Me.FridayStart, Me.ThuEnd, Me.ThuStart, Me.WedEnd, Me.WedStart, Me.TueEnd, Me.TueStart, Me.MonEnd, Me.MonStart})
        Me.Detail.Name = "Detail"
        '
        'StartTimeHeader
        '
        Me.StartTimeHeader.CanGrow = True
        Me.StartTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.StartTimeHeader.Name = "StartTimeHeader"
        Me.StartTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.StartTimeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.StartTimeHeader.StyleName = "Caption"
        Me.StartTimeHeader.Value = "= My.Localize(""StartTime"")"
        '
        'EndTimeHeader
        '
        Me.EndTimeHeader.CanGrow = True
        Me.EndTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.EndTimeHeader.Name = "EndTimeHeader"
        Me.EndTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.EndTimeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EndTimeHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EndTimeHeader.StyleName = "Caption"
        Me.EndTimeHeader.Value = "= My.Localize(""EndTimeShort"")"
        '
        'H2End
        '
        Me.H2End.CanGrow = True
        formattingRule6.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule6.Style.Visible = False
        Me.H2End.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule6})
        Me.H2End.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.50000286102295R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H2End.Name = "H2End"
        Me.H2End.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H2End.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H2End.StyleName = "Data"
        Me.H2End.Value = "= My.FormatTime(Fields.Holiday2Stop.Hour, Fields.Holiday2Stop.Minute)"
        '
        'H2Start
        '
        Me.H2Start.CanGrow = True
        formattingRule7.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule7.Style.Visible = False
        Me.H2Start.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule7})
        Me.H2Start.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.50000286102295R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H2Start.Name = "H2Start"
        Me.H2Start.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H2Start.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H2Start.StyleName = "Data"
        Me.H2Start.Value = "= My.FormatTime(Fields.Holiday2Start.Hour, Fields.Holiday2Start.Minute)"
        '
        'H1End
        '
        Me.H1End.CanGrow = True
        formattingRule8.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule8.Style.Visible = False
        Me.H1End.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule8})
        Me.H1End.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H1End.Name = "H1End"
        Me.H1End.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H1End.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H1End.StyleName = "Data"
        Me.H1End.Value = "= My.FormatTime(Fields.Holiday1Stop.Hour, Fields.Holiday1Stop.Minute)"
        '
        'H1Start
        '
        Me.H1Start.CanGrow = True
        formattingRule9.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule9.Style.Visible = False
        Me.H1Start.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule9})
        Me.H1Start.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H1Start.Name = "H1Start"
        Me.H1Start.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H1Start.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H1Start.StyleName = "Data"
        Me.H1Start.Value = "=My.FormatTime(Fields.Holiday1Start.Hour, Fields.Holiday1Start.Minute)"
        '
        'SunEnd
        '
        Me.SunEnd.CanGrow = True
        Me.SunEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.500003814697266R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SunEnd.Name = "SunEnd"
        Me.SunEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SunEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SunEnd.StyleName = "Data"
        Me.SunEnd.Value = "= My.FormatTime(Fields.SundayStop.Hour, Fields.SundayStop.Minute)"
        '
        'SunStart
        '
        Me.SunStart.CanGrow = True
        Me.SunStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.500003814697266R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SunStart.Name = "SunStart"
        Me.SunStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SunStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SunStart.StyleName = "Data"
        Me.SunStart.Value = "= My.FormatTime(Fields.SundayStart.Hour, Fields.SundayStart.Minute)"
        '
        'H3End
        '
        Me.H3End.CanGrow = True
        formattingRule10.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule10.Style.Visible = False
        Me.H3End.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule10})
        Me.H3End.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.000003814697266R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H3End.Name = "H3End"
        Me.H3End.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H3End.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H3End.StyleName = "Data"
        Me.H3End.Value = "= My.FormatTime(Fields.Holiday3Stop.Hour, Fields.Holiday3Stop.Minute)"
        '
        'H3Start
        '
        Me.H3Start.CanGrow = True
        formattingRule11.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        formattingRule11.Style.Visible = False
        Me.H3Start.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule11})
        Me.H3Start.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.000003814697266R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H3Start.Name = "H3Start"
        Me.H3Start.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H3Start.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H3Start.StyleName = "Data"
        Me.H3Start.Value = "= My.FormatTime(Fields.Holiday3Start.Hour, Fields.Holiday3Start.Minute)"
        '
        'SatEnd
        '
        Me.SatEnd.CanGrow = True
        Me.SatEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.00000286102295R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SatEnd.Name = "SatEnd"
        Me.SatEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SatEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SatEnd.StyleName = "Data"
        Me.SatEnd.Value = "= My.FormatTime(Fields.SaturdayStop.Hour, Fields.SaturdayStop.Minute)"
        '
        'SatStart
        '
        Me.SatStart.CanGrow = True
        Me.SatStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.00000286102295R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SatStart.Name = "SatStart"
        Me.SatStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SatStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SatStart.StyleName = "Data"
        Me.SatStart.Value = "= My.FormatTime(Fields.SaturdayStart.Hour, Fields.SaturdayStart.Minute)"
        '
        'FridayEnd
        '
        Me.FridayEnd.CanGrow = True
        Me.FridayEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.50000286102295R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FridayEnd.Name = "FridayEnd"
        Me.FridayEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FridayEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.FridayEnd.StyleName = "Data"
        Me.FridayEnd.Value = "= My.FormatTime(Fields.FridayStop.Hour, Fields.FridayStop.Minute)"
        '
        'FridayStart
        '
        Me.FridayStart.CanGrow = True
        Me.FridayStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.50000286102295R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FridayStart.Name = "FridayStart"
        Me.FridayStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FridayStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.FridayStart.StyleName = "Data"
        Me.FridayStart.Value = "= My.FormatTime(Fields.FridayStart.Hour, Fields.FridayStart.Minute)"
        '
        'ThuEnd
        '
        Me.ThuEnd.CanGrow = True
        Me.ThuEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ThuEnd.Name = "ThuEnd"
        Me.ThuEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ThuEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ThuEnd.StyleName = "Data"
        Me.ThuEnd.Value = "= My.FormatTime(Fields.ThursdayStop.Hour, Fields.ThursdayStop.Minute)"
        '
        'ThuStart
        '
        Me.ThuStart.CanGrow = True
        Me.ThuStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ThuStart.Name = "ThuStart"
        Me.ThuStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ThuStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ThuStart.StyleName = "Data"
        Me.ThuStart.Value = "= My.FormatTime(Fields.ThursdayStart.Hour, Fields.ThursdayStart.Minute)"
        '
        'WedEnd
        '
        Me.WedEnd.CanGrow = True
        Me.WedEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.499999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.WedEnd.Name = "WedEnd"
        Me.WedEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.WedEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.WedEnd.StyleName = "Data"
        Me.WedEnd.Value = "= My.FormatTime(Fields.WednesdayStop.Hour, Fields.WednesdayStop.Minute)"
        '
        'WedStart
        '
        Me.WedStart.CanGrow = True
        Me.WedStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.499999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.WedStart.Name = "WedStart"
        Me.WedStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.WedStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.WedStart.StyleName = "Data"
        Me.WedStart.Value = "= My.FormatTime(Fields.WednesdayStart.Hour, Fields.WednesdayStart.Minute)"
        '
        'TueEnd
        '
        Me.TueEnd.CanGrow = True
        Me.TueEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TueEnd.Name = "TueEnd"
        Me.TueEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TueEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TueEnd.StyleName = "Data"
        Me.TueEnd.Value = "= My.FormatTime(Fields.TuesdayStop.Hour,Fields.TuesdayStop.Minute)"
        '
        'TueStart
        '
        Me.TueStart.CanGrow = True
        Me.TueStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TueStart.Name = "TueStart"
        Me.TueStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TueStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TueStart.StyleName = "Data"
        Me.TueStart.Value = "= My.FormatTime(Fields.TuesdayStart.Hour, Fields.TuesdayStart.Minute)"
        '
        'MonEnd
        '
        Me.MonEnd.CanGrow = True
        Me.MonEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.499999761581421R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.MonEnd.Name = "MonEnd"
        Me.MonEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.MonEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.MonEnd.StyleName = "Data"
        Me.MonEnd.Value = "= My.FormatTime(Fields.MondayStop.Hour,Fields.MondayStop.Minute)"
        '
        'MonStart
        '
        Me.MonStart.CanGrow = True
        Me.MonStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.499999761581421R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.MonStart.Name = "MonStart"
        Me.MonStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.MonStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.MonStart.StyleName = "Data"
        Me.MonStart.Value = "= My.FormatTime(Fields.MondayStart.Hour,Fields.MondayStart.Minute)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.5R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine2, Me.ReportTitle, Me.TitleLine1})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Schedules"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'SiteSchedules
        '
        nameGroup.GroupFooter = Me.GroupFooterSection
        nameGroup.GroupHeader = Me.GroupHeaderSection
        nameGroup.Groupings.Add(New Telerik.Reporting.Grouping("= CStr(Fields.TimeZoneID)"))
        nameGroup.Name = "nameGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {nameGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeaderSection, Me.GroupFooterSection, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteSchedules"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        styleRule1.Style.Color = System.Drawing.Color.Navy
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Italic = False
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        styleRule1.Style.Font.Strikeout = False
        styleRule1.Style.Font.Underline = False
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule2.Style.BorderColor.Default = System.Drawing.Color.Navy
        styleRule2.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Dashed
        styleRule2.Style.Color = System.Drawing.Color.Black
        styleRule2.Style.Font.Bold = True
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule3.Style.Font.Name = "Arial"
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("PageInfo")})
        styleRule4.Style.Font.Name = "Arial"
        styleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        styleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3, styleRule4})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents TimeZoneIDGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Two 0.6 cm rows fit in this 1.4 cm section: start times at 0 cm and end times at 0.6 cm,
    ''' leaving 0.2 cm below.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Row captions start at 0.5 cm and are 3 cm wide, so they end at 3.5 cm, where the Monday
    ''' column begins.
    ''' </summary>
    Friend WithEvents StartTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents EndTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents H2End As Telerik.Reporting.TextBox
    Friend WithEvents H2Start As Telerik.Reporting.TextBox
    Friend WithEvents H1End As Telerik.Reporting.TextBox
    Friend WithEvents H1Start As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Sunday sits at 12.5 cm, after Saturday, so the week reads Monday to Sunday from left to
    ''' right.
    ''' </summary>
    Friend WithEvents SunEnd As Telerik.Reporting.TextBox
    Friend WithEvents SunStart As Telerik.Reporting.TextBox
    Friend WithEvents H3End As Telerik.Reporting.TextBox
    Friend WithEvents H3Start As Telerik.Reporting.TextBox
    Friend WithEvents SatEnd As Telerik.Reporting.TextBox
    Friend WithEvents SatStart As Telerik.Reporting.TextBox
    Friend WithEvents FridayEnd As Telerik.Reporting.TextBox
    Friend WithEvents FridayStart As Telerik.Reporting.TextBox
    Friend WithEvents ThuEnd As Telerik.Reporting.TextBox
    Friend WithEvents ThuStart As Telerik.Reporting.TextBox
    Friend WithEvents WedEnd As Telerik.Reporting.TextBox
    Friend WithEvents WedStart As Telerik.Reporting.TextBox
    Friend WithEvents TueEnd As Telerik.Reporting.TextBox
    Friend WithEvents TueStart As Telerik.Reporting.TextBox
    Friend WithEvents MonEnd As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Each time cell passes only the Hour and Minute of its field to My.FormatTime, so every time
    ''' field must expose both.
    ''' </summary>
    Friend WithEvents MonStart As Telerik.Reporting.TextBox
    ''' <summary>
    ''' This footer has zero height and is hidden, so groups add no space after their rows.
    ''' </summary>
    Friend WithEvents GroupFooterSection As Telerik.Reporting.GroupFooterSection
    Friend WithEvents H3Header As Telerik.Reporting.TextBox
    Friend WithEvents H2Header As Telerik.Reporting.TextBox
    Friend WithEvents H1Header As Telerik.Reporting.TextBox
    Friend WithEvents SatHeader As Telerik.Reporting.TextBox
    Friend WithEvents FridayHeader As Telerik.Reporting.TextBox
    Friend WithEvents ThuHeader As Telerik.Reporting.TextBox
    Friend WithEvents WedHeader As Telerik.Reporting.TextBox
    Friend WithEvents TueHeader As Telerik.Reporting.TextBox
    Friend WithEvents SunHeader As Telerik.Reporting.TextBox
    Friend WithEvents MonHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The text is TimeZoneName while grouping uses TimeZoneID, so two IDs that share a name print
    ''' as separate groups.
    ''' </summary>
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The 2.1 cm height matches the lowest items: day captions run from 1.5 to 2.1 cm, below the
    ''' name and OperationMode rows.
    ''' </summary>
    Friend WithEvents GroupHeaderSection As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' The title spans 0.6 to 1.2 cm, and the two rules at 1.2 and 1.36 cm are each 0.13 cm tall,
    ''' so they end at 1.49 cm, inside this 1.5 cm section.
    ''' </summary>
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    ''' <summary>
    ''' Reads the same Fields.Type that hides the holiday columns, and the box spans 0.5 to 12 cm.
    ''' </summary>
    Friend WithEvents OperationMode As Telerik.Reporting.TextBox
End Class
