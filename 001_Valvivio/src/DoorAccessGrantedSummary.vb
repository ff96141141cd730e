Imports Telerik.Reporting.Drawing
Imports Telerik.Reporting

''' <summary>
''' Rows are grouped by site name. The group header repeats on every page, so the site name and
''' column captions stay visible across page breaks.
''' </summary>
Public Class DoorAccessGrantedSummary
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Declares the sections and text boxes of a Telerik report that lists, for each door, its
    ''' panel name and a total. It has a page header with a title and logo, a header for each site
    ''' group, and a page footer with time, version and page count. InitializeComponent builds every
    ''' item, places it in centimetres and binds the detail boxes to the PanelName, DoorName and
    ''' Totals fields.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    ''' <summary>
    ''' Text comes from My.ReportPages, which receives the engine's PageNumber and PageCount.
    ''' </summary>
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Evaluates NOW() at render time, not at construction.
    ''' </summary>
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents ACUHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents TotalsHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Columns end at 18.2 cm, inside the 19 cm report width. That width fills Letter paper between
    ''' the margins: 21.59 - 1.32 - 1.27 = 19.0 cm.
    ''' </summary>
    Friend WithEvents Totals As Telerik.Reporting.TextBox
    Friend WithEvents Door As Telerik.Reporting.TextBox
    Friend WithEvents ACU As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Its layout value is an empty string, so it prints nothing unless given a value before
    ''' rendering.
    ''' </summary>
    Friend WithEvents ReportPeriod As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox

    Private Sub InitializeComponent()
        Dim reportGroup As Telerik.Reporting.Group
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DoorAccessGrantedSummary))
        reportGroup = New Telerik.Reporting.Group()
        Dim captionStyleRule As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim dataStyleRule As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ACUHeader = New Telerik.Reporting.TextBox()
        Me.DoorHeader = New Telerik.Reporting.TextBox()
        Me.TotalsHeader = New Telerik.Reporting.TextBox()
        Me.ReportPeriod = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Totals = New Telerik.Reporting.TextBox()
        Me.Door = New Telerik.Reporting.TextBox()
        Me.ACU = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.9000000953674316R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ACUHeader, Me.DoorHeader, Me.TotalsHeader, Me.ReportPeriod, Me.SiteName})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ACUHeader
        '
        Me.ACUHeader.CanGrow = True
        Me.ACUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.ACUHeader.Name = "ACUHeader"
        Me.ACUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ACUHeader.StyleName = "Caption"
        Me.ACUHeader.Value = "= My.Localize(""AccessControlUnit"")"
        '
        'DoorHeader
        '
        Me.DoorHeader.CanGrow = True
        Me.DoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.DoorHeader.Name = "DoorHeader"
        Me.DoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DoorHeader.StyleName = "Caption"
        Me.DoorHeader.Value = "= My.Localize(""Door"")"
        '
        'TotalsHeader
        '
        Me.TotalsHeader.CanGrow = True
        Me.TotalsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.TotalsHeader.Name = "TotalsHeader"
        Me.TotalsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TotalsHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.TotalsHeader.StyleName = "Caption"
        Me.TotalsHeader.Value = "= My.Localize(""Totals"")"
        '
        'ReportPeriod
        '
        Me.ReportPeriod.Action = Nothing
        Me.ReportPeriod.CanGrow = True
        Me.ReportPeriod.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportPeriod.Name = "ReportPeriod"
        Me.ReportPeriod.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportPeriod.Style.Color = System.Drawing.Color.Navy
        Me.ReportPeriod.Style.Font.Bold = True
        Me.ReportPeriod.Style.Font.Name = "Arial"
        Me.ReportPeriod.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16R)
        Me.ReportPeriod.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportPeriod.StyleName = ""
        Me.ReportPeriod.Value = ""
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.4000000953674316R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12R)
        Me.SiteName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.SiteName.StyleName = "Caption"
        Me.SiteName.Value = "=Fields.SiteName"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Totals, Me.Door, Me.ACU})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.LineColor = System.Drawing.Color.Black
        '
        'Totals
        '
        Me.Totals.CanGrow = True
        Me.Totals.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Totals.Name = "Totals"
        Me.Totals.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Totals.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.Totals.StyleName = "Data"
        Me.Totals.Value = "=Fields.Totals"
        '
        'Door
        '
        Me.Door.CanGrow = True
        Me.Door.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Door.Name = "Door"
        Me.Door.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Door.StyleName = "Data"
        Me.Door.Value = "= Fields.DoorName"
        '
        'ACU
        '
        Me.ACU.CanGrow = True
        Me.ACU.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACU.Name = "ACU"
        Me.ACU.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ACU.StyleName = "Data"
        Me.ACU.Value = "=Fields.PanelName"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PageFooter.Style.LineColor = System.Drawing.Color.Black
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = ""
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.ReportTime.StyleName = ""
        Me.ReportTime.Value = "=NOW()"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(82R), Telerik.Reporting.Drawing.Unit.Pixel(50R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.ReportImage.Style.Visible = True
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.999897956848145R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.FromArgb(255, 170, 1)
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(18R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""DoorAccessGrantedSummaryReport"")"
        '
        'DoorAccessGrantedSummary
        '
        reportGroup.GroupFooter = Me.GroupFooter
        reportGroup.GroupHeader = Me.GroupHeader
        reportGroup.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.SiteName"))
        reportGroup.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {reportGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter})
        Me.Name = "DoorAccessGrantedSummary"
        Me.PageSettings.ColumnSpacing = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        captionStyleRule.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        captionStyleRule.Style.Font.Bold = True
        captionStyleRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        dataStyleRule.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        dataStyleRule.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9R)
        dataStyleRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {captionStyleRule, dataStyleRule})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    ''' <summary>
    ''' Every section and text box exists only after InitializeComponent runs here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
