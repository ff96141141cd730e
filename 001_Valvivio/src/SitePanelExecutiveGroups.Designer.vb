Partial Class SitePanelExecutiveGroups
    Inherits Telerik.Reporting.Report
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents GroupNumber As Telerik.Reporting.TextBox
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ExecutiveAccessGroupsHeader As Telerik.Reporting.TextBox
    Private Sub InitializeComponent()
        Dim filter1 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.GroupNumber = New Telerik.Reporting.TextBox()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ExecutiveAccessGroupsHeader = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.PageHeader.Name = "PageHeader"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000020265579224R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupNumber, Me.GroupName})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'GroupNumber
        '
        Me.GroupNumber.CanGrow = True
        Me.GroupNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GroupNumber.Name = "GroupNumber"
        Me.GroupNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupNumber.StyleName = "Data"
        Me.GroupNumber.Value = "= Format('# {0:D3}', Fields.Number)"
        '
        'GroupName
        '
        Me.GroupName.CanGrow = True
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(10.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupName.StyleName = "Data"
        Me.GroupName.Value = "=Fields.Name"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.80000007152557373R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ExecutiveAccessGroupsHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ReportHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ExecutiveAccessGroupsHeader
        '
        Me.ExecutiveAccessGroupsHeader.CanGrow = True
        Me.ExecutiveAccessGroupsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.20000004768371582R))
        Me.ExecutiveAccessGroupsHeader.Name = "ExecutiveAccessGroupsHeader"
        Me.ExecutiveAccessGroupsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.ExecutiveAccessGroupsHeader.StyleName = "Caption"
        Me.ExecutiveAccessGroupsHeader.Value = "= My.Localize(""ExecutiveAccessGroups"")"
        '
        'SitePanelExecutiveGroups
        '
        filter1.Expression = "= CStr(Fields.PanelID)"
        filter1.Operator = Telerik.Reporting.FilterOperator.Equal
        filter1.Value = "=Parameters.PanelID.Value"
        Me.Filters.Add(filter1)
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageHeader, Me.Detail, Me.ReportHeader})
        Me.Name = "SitePanelExecutiveGroups"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "PanelID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        styleRule1.Style.Color = System.Drawing.Color.Navy
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule3.Style.Font.Bold = True
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(12.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
