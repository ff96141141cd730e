Partial Class SiteElevatorGALFloors
    Inherits Telerik.Reporting.Report

    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim ReportGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.FloorName = New Telerik.Reporting.TextBox()
        Me.BankName = New Telerik.Reporting.TextBox()
        Me.FloorNumber = New Telerik.Reporting.TextBox()
        Me.ScheduleName = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.BankNameHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleNameHeader = New Telerik.Reporting.TextBox()
        Me.FloorNameHeader = New Telerik.Reporting.TextBox()
        Me.FloorNumberHeader = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.Visible = False
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.FloorName, Me.BankName, Me.FloorNumber, Me.ScheduleName})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        Me.Detail.Style.Visible = True
        '
        'FloorName
        '
        Me.FloorName.CanGrow = True
        Me.FloorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.FloorName.Name = "FloorName"
        Me.FloorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorName.StyleName = "Data"
        Me.FloorName.Value = "= Fields.Name"
        '
        'BankName
        '
        Me.BankName.CanGrow = True
        Me.BankName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.BankName.Name = "BankName"
        Me.BankName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BankName.StyleName = "Data"
        Me.BankName.Value = "= Fields.BankName"
        '
        'FloorNumber
        '
        Me.FloorNumber.CanGrow = True
        Me.FloorNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.FloorNumber.Name = "FloorNumber"
        Me.FloorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.FloorNumber.StyleName = "Data"
        Me.FloorNumber.Value = "= Format('# {0:D2}', Fields.Number)"
        '
        'ScheduleName
        '
        Me.ScheduleName.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        FormattingRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        FormattingRule2.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
        FormattingRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ScheduleName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1, FormattingRule2})
        Me.ScheduleName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleName.Name = "ScheduleName"
        Me.ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(136, 183, 224)
        Me.ScheduleName.Style.Font.Name = "Arial"
        Me.ScheduleName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ScheduleName.StyleName = "Data"
        Me.ScheduleName.Value = "= My.NoAccessTimeZone(Fields.TimeZoneName)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.BankNameHeader, Me.ScheduleNameHeader, Me.FloorNameHeader, Me.FloorNumberHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ReportHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'BankNameHeader
        '
        Me.BankNameHeader.CanGrow = True
        Me.BankNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.BankNameHeader.Name = "BankNameHeader"
        Me.BankNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BankNameHeader.StyleName = "Caption"
        Me.BankNameHeader.Value = "= My.Localize(""Bank"")"
        '
        'ScheduleNameHeader
        '
        Me.ScheduleNameHeader.CanGrow = True
        Me.ScheduleNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleNameHeader.Name = "ScheduleNameHeader"
        Me.ScheduleNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ScheduleNameHeader.StyleName = "Caption"
        Me.ScheduleNameHeader.Value = "= My.Localize(""Schedule"")"
        '
        'FloorNameHeader
        '
        Me.FloorNameHeader.CanGrow = True
        Me.FloorNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.FloorNameHeader.Name = "FloorNameHeader"
        Me.FloorNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorNameHeader.StyleName = "Caption"
        Me.FloorNameHeader.Value = "= My.Localize(""Floor"")"
        '
        'FloorNumberHeader
        '
        Me.FloorNumberHeader.CanGrow = True
        Me.FloorNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.FloorNumberHeader.Name = "FloorNumberHeader"
        Me.FloorNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.FloorNumberHeader.StyleName = "Caption"
        Me.FloorNumberHeader.Value = "#"
        '
        'SiteElevatorGALFloors
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.GroupID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.GroupID.Value"))
        ReportGroup.GroupFooter = Me.GroupFooter
        ReportGroup.GroupHeader = Me.GroupHeader
        ReportGroup.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {ReportGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteElevatorGALFloors"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReportParameter1.Name = "GroupID"
        Me.ReportParameters.Add(ReportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Style.Visible = True
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(18.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents FloorName As Telerik.Reporting.TextBox
    Friend WithEvents BankName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents BankNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNumber As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
End Class
