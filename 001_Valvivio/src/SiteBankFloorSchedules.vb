''' <summary>
''' The single group has no grouping expression, so its header repeats on every page as column
''' headings.
''' </summary>
Public Class SiteBankFloorSchedules
    Inherits Telerik.Reporting.Report

    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Prints one 0.6 cm row per record; KeepTogether is off, so a row may split across pages.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Floor 5 prints as "# 05", floor 123 as "# 123".
    ''' </summary>
    Friend WithEvents FloorNumber As Telerik.Reporting.TextBox
    Friend WithEvents FloorName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Starts at 13 cm and is 6 cm wide, ending exactly at the 19 cm report width.
    ''' </summary>
    Friend WithEvents BankName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    ''' <summary>
    ''' Rows whose TimeZone_ID text matches either rule take that rule's colour; others stay light
    ''' blue.
    ''' </summary>
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Holds the four captions at the same left offsets as the Detail boxes (0, 1, 7 and 13 cm), so
    ''' columns line up; moving a data box means moving its caption too.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' Zero height and hidden, so it adds no space after the rows.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents BankNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleNameHeader As Telerik.Reporting.TextBox

    ''' <summary>
    ''' InitializeComponent creates every section and text box, so nothing here can be used before
    ''' it runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
		Dim filter1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
		Dim filter2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
		Dim labelsGroup1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
		Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
		Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
		Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
		Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
		Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
		Me.BankNameHeader = New Telerik.Reporting.TextBox()
		Me.FloorNameHeader = New Telerik.Reporting.TextBox()
		Me.FloorNumberHeader = New Telerik.Reporting.TextBox()
		Me.ScheduleNameHeader = New Telerik.Reporting.TextBox()
		Me.Detail = New Telerik.Reporting.DetailSection()
		Me.FloorNumber = New Telerik.Reporting.TextBox()
		Me.FloorName = New Telerik.Reporting.TextBox()
		Me.BankName = New Telerik.Reporting.TextBox()
		Me.ScheduleName = New Telerik.Reporting.TextBox()
		Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
		Me.ReportTitle = New Telerik.Reporting.TextBox()
		Me.TitleLine1 = New Telerik.Reporting.Shape()
		Me.TitleLine2 = New Telerik.Reporting.Shape()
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
		Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
		Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.BankNameHeader, Me.FloorNameHeader, Me.FloorNumberHeader, Me.ScheduleNameHeader})
		Me.GroupHeader.Name = "GroupHeader"
		Me.GroupHeader.PrintOnEveryPage = True
		Me.GroupHeader.Style.BorderColor.[Default] = System.Drawing.SystemColors.Highlight
		Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
		Me.GroupHeader.Style.BorderStyle.[Default] = Telerik.Reporting.Drawing.BorderType.None
		Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.None
		Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
		'
		'BankNameHeader
		'
		Me.BankNameHeader.CanGrow = True
		Me.BankNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.BankNameHeader.Name = "BankNameHeader"
		Me.BankNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.BankNameHeader.StyleName = "Caption"
		Me.BankNameHeader.Value = "= My.Localize(""Bank"")"
		'
		'FloorNameHeader
		'
		Me.FloorNameHeader.CanGrow = True
		Me.FloorNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.FloorNameHeader.Name = "FloorNameHeader"
		Me.FloorNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.FloorNameHeader.StyleName = "Caption"
		Me.FloorNameHeader.Value = "= My.Localize(""Floor"")"
		'
		'FloorNumberHeader
		'
		Me.FloorNumberHeader.CanGrow = True
		Me.FloorNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.FloorNumberHeader.Name = "FloorNumberHeader"
		Me.FloorNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.FloorNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
		Me.FloorNumberHeader.StyleName = "Caption"
		Me.FloorNumberHeader.Value = "#"
		'
		'ScheduleNameHeader
		'
		Me.ScheduleNameHeader.CanGrow = True
		Me.ScheduleNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.9999995231628418R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.ScheduleNameHeader.Name = "ScheduleNameHeader"
		Me.ScheduleNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.ScheduleNameHeader.StyleName = "Caption"
		Me.ScheduleNameHeader.Value = "= My.Localize(""Schedule"")"
		'
		'Detail
		'
		Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
		Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.FloorNumber, Me.FloorName, Me.BankName, Me.ScheduleName})
		Me.Detail.KeepTogether = False
		Me.Detail.Name = "Detail"
		'
		'FloorNumber
		'
		Me.FloorNumber.CanGrow = True
		Me.FloorNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.FloorNumber.Name = "FloorNumber"
		Me.FloorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.FloorNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
		Me.FloorNumber.StyleName = "Data"
		Me.FloorNumber.Value = "= Format('# {0:D2}', Fields.Number)"
		'
		'FloorName
		'
		Me.FloorName.CanGrow = True
		Me.FloorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.FloorName.Name = "FloorName"
		Me.FloorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.FloorName.StyleName = "Data"
		Me.FloorName.Value = "=Fields.Name"
		'
		'BankName
		'
		Me.BankName.CanGrow = True
		Me.BankName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.BankName.Name = "BankName"
		Me.BankName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.BankName.StyleName = "Data"
		Me.BankName.Value = "=Fields.BankName"
		'
		'ScheduleName
		'
		Me.ScheduleName.CanGrow = True
		filter1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000" &
		"-0000-0000-0000846e966e"""))
		filter1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
		filter1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
		filter1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
		filter2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400" &
		"-2400-2400-2400846e966e"""))
		filter2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
		filter2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
		filter2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
		Me.ScheduleName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {filter1, filter2})
		Me.ScheduleName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.ScheduleName.Name = "ScheduleName"
		Me.ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
		Me.ScheduleName.StyleName = "Data"
		Me.ScheduleName.Value = "=My.NotAssigned(Fields.TimeZoneName)"
		'
		'ReportHeader
		'
		Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2R)
		Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
		Me.ReportHeader.Name = "ReportHeader"
		'
		'ReportTitle
		'
		Me.ReportTitle.CanGrow = True
		Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.ReportTitle.Multiline = False
		Me.ReportTitle.Name = "ReportTitle"
		Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
		Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
		Me.ReportTitle.Style.Font.Bold = True
		Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
		Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
		Me.ReportTitle.StyleName = ""
		Me.ReportTitle.Value = "= My.Localize(""FloorSchedules"")"
		'
		'TitleLine1
		'
		Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
		Me.TitleLine1.Name = "TitleLine1"
		Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
		Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
		Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
		'
		'TitleLine2
		'
		Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
		Me.TitleLine2.Name = "TitleLine2"
		Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
		Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
		Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
		Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
		'
		'labelsGroup
		'
		labelsGroup1.GroupFooter = Me.GroupFooter
		labelsGroup1.GroupHeader = Me.GroupHeader
		labelsGroup1.Name = "group"
		Me.Groups.AddRange(New Telerik.Reporting.Group() {labelsGroup1})
		Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
		Me.Name = "SiteBankFloorSchedules"
		Me.PageSettings.Landscape = False
		Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
		Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
		Me.Style.BackgroundColor = System.Drawing.Color.White
		styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
		styleRule1.Style.Color = System.Drawing.Color.Black
		styleRule1.Style.Font.Bold = True
		styleRule1.Style.Font.Italic = False
		styleRule1.Style.Font.Name = "Arial"
		styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20R)
		styleRule1.Style.Font.Strikeout = False
		styleRule1.Style.Font.Underline = False
		styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
		styleRule2.Style.Color = System.Drawing.Color.Black
		styleRule2.Style.Font.Bold = True
		styleRule2.Style.Font.Name = "Arial"
		styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
		styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
		styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
		styleRule3.Style.Font.Name = "Arial"
		styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
		styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
		Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3})
		Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
		CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

	End Sub
End Class
