''' <summary>
''' Rows need fields PersonName, Number, PersonActive and CredentialActive; a False flag colours
''' that cell red.
''' </summary>
Public Class CredentialUnusedSince
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Each data row is 0.6 cm tall: PersonName fills the left 9.5 cm and Credential the right 9.5
    ''' cm, together matching the 19 cm report width.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    ''' <summary>
    ''' Zero height, so the group adds no space after its rows.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    ''' <summary>
    ''' Repeated on every page; ReportPeriod and ReportSites start empty, so they print blank unless
    ''' set before rendering.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' Loaded as a PNG from the class resources and stretched to 82 by 50 pixels in the page
    ''' header.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PersonHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows the record's Number passed through My.CredentialNumber rather than the raw field.
    ''' </summary>
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportPeriod As Telerik.Reporting.TextBox
    Friend WithEvents ReportSites As Telerik.Reporting.TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim formattingrule5 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingrule6 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim reportGroup As Telerik.Reporting.Group
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CredentialUnusedSince))
        reportGroup = New Telerik.Reporting.Group()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PersonHeader = New Telerik.Reporting.TextBox()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.ReportPeriod = New Telerik.Reporting.TextBox()
        Me.ReportSites = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.PersonName = New Telerik.Reporting.TextBox()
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
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.9000000953674316R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonHeader, Me.CredentialHeader, Me.ReportPeriod, Me.ReportSites})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'PersonHeader
        '
        Me.PersonHeader.CanGrow = True
        Me.PersonHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.PersonHeader.Name = "PersonHeader"
        Me.PersonHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.PersonHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Dashed
        Me.PersonHeader.StyleName = "Caption"
        Me.PersonHeader.Value = "= My.Localize(""PersonName"")"
        '
        'CredentialHeader
        '
        Me.CredentialHeader.CanGrow = True
        Me.CredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CredentialHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Dashed
        Me.CredentialHeader.StyleName = "Caption"
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'ReportPeriod
        '
        Me.ReportPeriod.Action = Nothing
        Me.ReportPeriod.CanGrow = True
        Me.ReportPeriod.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportPeriod.Name = "ReportPeriod"
        Me.ReportPeriod.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportPeriod.Style.Color = System.Drawing.Color.Navy
        Me.ReportPeriod.Style.Font.Bold = True
        Me.ReportPeriod.Style.Font.Name = "Arial"
        Me.ReportPeriod.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.ReportPeriod.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportPeriod.StyleName = ""
        Me.ReportPeriod.Value = ""
        '
        'ReportSites
        '
        Me.ReportSites.CanGrow = True
        Me.ReportSites.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.4000000953674316R))
        Me.ReportSites.Name = "ReportSites"
        Me.ReportSites.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportSites.Style.Color = System.Drawing.Color.Navy
        Me.ReportSites.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.ReportSites.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ReportSites.StyleName = "Caption"
        Me.ReportSites.Value = ""
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Credential, Me.PersonName})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.LineColor = System.Drawing.Color.Black
        '
        'Credential
        '
        Me.Credential.CanGrow = True
        formattingrule5.Filters.Add(New Telerik.Reporting.Filter("=Fields.CredentialActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        formattingrule5.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.Credential.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingrule5})
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "= My.CredentialNumber(Fields.Number)"
        '
        'PersonName
        '
        Me.PersonName.CanGrow = True
        formattingrule6.Filters.Add(New Telerik.Reporting.Filter("=Fields.PersonActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        formattingrule6.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.PersonName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingrule6})
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonName.StyleName = "Data"
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Dashed
        Me.PageFooter.Style.LineColor = System.Drawing.Color.Black
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = ""
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.StyleName = ""
        Me.ReportTime.Value = "=NOW()"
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
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(82.0R), Telerik.Reporting.Drawing.Unit.Pixel(50.0R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Style.Visible = True
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.999897956848145R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(18.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""CredentialUnusedSinceReport"")"
        '
        'reportGroup
        '
        reportGroup.GroupFooter = Me.GroupFooter
        reportGroup.GroupHeader = Me.GroupHeader
        reportGroup.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {reportGroup})
        '
        'CredentialUnusedSince
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter})
        Me.Name = "CredentialUnusedSince"
        Me.PageSettings.ColumnSpacing = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule3.Style.Font.Bold = True
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        styleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule3, styleRule4})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
