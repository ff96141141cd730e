Partial Class SitePresent3Schedules
    Inherits Telerik.Reporting.Report

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim FilterExpression As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        Dim labelsGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim ReaderID As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ScheduleNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.ScheduleName = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ScheduleNameHeader
        '
        Me.ScheduleNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleNameHeader.Name = "ScheduleNameHeader"
        Me.ScheduleNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleNameHeader.StyleName = "Caption"
        Me.ScheduleNameHeader.Value = "= My.Localize(""Schedule"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleName})
        Me.Detail.Name = "Detail"
        '
        'ScheduleName
        '
        Me.ScheduleName.CanGrow = True
        Me.ScheduleName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleName.Name = "ScheduleName"
        Me.ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ScheduleName.StyleName = "Data"
        Me.ScheduleName.Value = "=Fields.TimeZoneName"
        '
        'FilterExpression
        '
        FilterExpression.LeftValue = "=CStr(Fields.ReaderID)"
        FilterExpression.Operator = Telerik.Reporting.FilterOperator.Equal
        FilterExpression.RightValue = "=Parameters.ReaderID.Value"
        Me.Filters.Add(FilterExpression)
        '
        'labelsGroup
        '
        labelsGroup.GroupFooter = Me.GroupFooter
        labelsGroup.GroupHeader = Me.GroupHeader
        labelsGroup.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labelsGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "SitePresent3Schedules"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReaderID.Name = "ReaderID"
        Me.ReportParameters.Add(ReaderID)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.BackgroundColor = System.Drawing.Color.Empty
        StyleRule1.Style.BorderColor.Default = System.Drawing.Color.Black
        StyleRule1.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        StyleRule1.Style.BorderWidth.Default = Telerik.Reporting.Drawing.Unit.Pixel(1R)
        StyleRule1.Style.Color = System.Drawing.Color.Black
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(8R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleNameHeader As Telerik.Reporting.TextBox
End Class
