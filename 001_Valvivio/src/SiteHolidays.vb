''' <summary>
''' Defines a Telerik report that lists holidays. The report header shows a localized title above a
''' double rule. The group header shows localized column captions and repeats on every page. The
''' detail section prints one row per record with date, name, type and recurrence mode.
''' InitializeComponent builds and places every item, and the constructor runs it.
''' </summary>
Public Class SiteHolidays
    Inherits Telerik.Reporting.Report
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' Has zero height and is hidden, so the group adds only the caption row.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Columns line up with the caption row: x at 0, 5, 11 and 13 cm, widths 5+6+2+6 = 19 cm, the
    ''' report width. Move both rows together.
    ''' </summary>
    Friend WithEvents HolidayDate As Telerik.Reporting.TextBox
    Friend WithEvents HolidayName As Telerik.Reporting.TextBox
    Friend WithEvents RecurrenceMode As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows the stored type number plus one.
    ''' </summary>
    Friend WithEvents HolidayType As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Lines sit 1.2 and 1.36 cm down, 19 cm wide, giving a double rule under the title.
    ''' </summary>
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents HolidayNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents HolidayTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents HolidayDateHeader As Telerik.Reporting.TextBox
    Friend WithEvents RecurrenceModeHeader As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SiteHolidays))
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.HolidayNameHeader = New Telerik.Reporting.TextBox()
        Me.HolidayTypeHeader = New Telerik.Reporting.TextBox()
        Me.HolidayDateHeader = New Telerik.Reporting.TextBox()
        Me.RecurrenceModeHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.HolidayDate = New Telerik.Reporting.TextBox()
        Me.HolidayName = New Telerik.Reporting.TextBox()
        Me.RecurrenceMode = New Telerik.Reporting.TextBox()
        Me.HolidayType = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.HolidayNameHeader, Me.HolidayTypeHeader, Me.HolidayDateHeader, Me.RecurrenceModeHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = true
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'HolidayNameHeader
        '
        Me.HolidayNameHeader.CanGrow = true
        Me.HolidayNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.HolidayNameHeader.Name = "HolidayNameHeader"
        Me.HolidayNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.HolidayNameHeader.Style.Font.Bold = True
        Me.HolidayNameHeader.Style.Font.Name = "Arial"
        Me.HolidayNameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.HolidayNameHeader.StyleName = "Caption"
        Me.HolidayNameHeader.Value = "= My.Localize(""Name"")"
        '
        'HolidayTypeHeader
        '
        Me.HolidayTypeHeader.CanGrow = true
        Me.HolidayTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.HolidayTypeHeader.Name = "HolidayTypeHeader"
        Me.HolidayTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.HolidayTypeHeader.Style.Font.Bold = True
        Me.HolidayTypeHeader.Style.Font.Name = "Arial"
        Me.HolidayTypeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.HolidayTypeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.HolidayTypeHeader.StyleName = "Caption"
        Me.HolidayTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'HolidayDateHeader
        '
        Me.HolidayDateHeader.CanGrow = true
        Me.HolidayDateHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.HolidayDateHeader.Name = "HolidayDateHeader"
        Me.HolidayDateHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.HolidayDateHeader.Style.Font.Bold = True
        Me.HolidayDateHeader.Style.Font.Name = "Arial"
        Me.HolidayDateHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.HolidayDateHeader.StyleName = "Caption"
        Me.HolidayDateHeader.Value = "= My.Localize(""Date1"")"
        '
        'RecurrenceModeHeader
        '
        Me.RecurrenceModeHeader.CanGrow = true
        Me.RecurrenceModeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.RecurrenceModeHeader.Name = "RecurrenceModeHeader"
        Me.RecurrenceModeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.RecurrenceModeHeader.Style.Font.Bold = True
        Me.RecurrenceModeHeader.Style.Font.Name = "Arial"
        Me.RecurrenceModeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.RecurrenceModeHeader.StyleName = "Caption"
        Me.RecurrenceModeHeader.Value = "= My.Localize(""RecurrenceMode"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.50291663408279419R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.HolidayDate, Me.HolidayName, Me.RecurrenceMode, Me.HolidayType})
        Me.Detail.Name = "Detail"
        '
        'HolidayDate
        '
        Me.HolidayDate.CanGrow = true
        Me.HolidayDate.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.HolidayDate.Name = "HolidayDate"
        Me.HolidayDate.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.HolidayDate.Style.Font.Name = "Arial"
        Me.HolidayDate.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.HolidayDate.StyleName = "Data"
        Me.HolidayDate.Value = resources.GetString("HolidayDate.Value")
        '
        'HolidayName
        '
        Me.HolidayName.CanGrow = true
        Me.HolidayName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.HolidayName.Name = "HolidayName"
        Me.HolidayName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.HolidayName.Style.Font.Name = "Arial"
        Me.HolidayName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.HolidayName.StyleName = "Data"
        Me.HolidayName.Value = "=Fields.Name"
        '
        'RecurrenceMode
        '
        Me.RecurrenceMode.CanGrow = true
        Me.RecurrenceMode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.RecurrenceMode.Name = "RecurrenceMode"
        Me.RecurrenceMode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.RecurrenceMode.Style.Font.Name = "Arial"
        Me.RecurrenceMode.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.RecurrenceMode.StyleName = "Data"
        Me.RecurrenceMode.Value = "= My.HolidayRecurrenceMode(Fields.RecurrenceMode)"
        '
        'HolidayType
        '
        Me.HolidayType.CanGrow = true
        Me.HolidayType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.HolidayType.Name = "HolidayType"
        Me.HolidayType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.HolidayType.Style.Font.Name = "Arial"
        Me.HolidayType.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.HolidayType.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.HolidayType.StyleName = "Data"
        Me.HolidayType.Value = "=CInt(Fields.HolidayType) + 1"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = false
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Holidays"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'group1
        '
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "labelsGroup"
        '
        'SiteHolidays
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteHolidays"
        Me.PageSettings.Landscape = false
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Color = System.Drawing.Color.Black
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
