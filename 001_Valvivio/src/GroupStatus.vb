Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
''' <summary>
''' The 19 cm width fills a Letter page (21.59 cm) minus its 1.32 and 1.27 cm side margins, so any
''' wider item would overflow the printable area.
''' </summary>
Public Class GroupStatus
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Repeats per data row, 2.2 cm tall, with SiteName above SubReportDetails, which sits 1 cm in
    ''' and 1.3 cm down.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    ''' <summary>
    ''' GroupHeader and GroupFooter are both zero height, so their group draws no visible band of
    ''' its own.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' Starts with no report document, and KeepTogether is off so a long sub-report may split
    ''' across pages.
    ''' </summary>
    Friend WithEvents SubReportDetails As Telerik.Reporting.SubReport
    ''' <summary>
    ''' Loaded as a PNG from the class's embedded resources and stretched into an 82 by 50 pixel
    ''' box.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportFooter As Telerik.Reporting.ReportFooterSection
    Friend WithEvents ReportSettingsHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Starts with an empty value beneath its localized heading in the report footer.
    ''' </summary>
    Friend WithEvents ReportSettings As Telerik.Reporting.TextBox

    ''' <summary>
    ''' All item fields are created and laid out once InitializeComponent returns.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim SubReportStatusReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GroupStatus))
        Dim Group2 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.SubReportDetails = New Telerik.Reporting.SubReport()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportFooter = New Telerik.Reporting.ReportFooterSection()
        Me.ReportSettingsHeader = New Telerik.Reporting.TextBox()
        Me.ReportSettings = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupHeader.Name = "GroupHeader"
        '
        'SubReportDetails
        '
        Me.SubReportDetails.KeepTogether = False
        Me.SubReportDetails.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R))
        Me.SubReportDetails.Name = "SubReportDetails"
        SubReportStatusReportSource1.ReportDocument = Nothing
        Me.SubReportDetails.ReportSource = SubReportStatusReportSource1
        Me.SubReportDetails.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(2.2000000476837158R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SubReportDetails, Me.SiteName})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.LineColor = System.Drawing.Color.Black
        '
        'SiteName
        '
        Me.SiteName.Action = Nothing
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.SiteName.StyleName = ""
        Me.SiteName.Value = "=Fields.SiteName"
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
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""GroupStatusReport"")"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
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
        'ReportFooter
        '
        Me.ReportFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportSettingsHeader, Me.ReportSettings})
        Me.ReportFooter.Name = "ReportFooter"
        '
        'ReportSettingsHeader
        '
        Me.ReportSettingsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportSettingsHeader.Name = "ReportSettingsHeader"
        Me.ReportSettingsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportSettingsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ReportSettingsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ReportSettingsHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.Font.Bold = True
        Me.ReportSettingsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.ReportSettingsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportSettingsHeader.Value = "= My.Localize(""ReportSettings"")"
        '
        'ReportSettings
        '
        Me.ReportSettings.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R))
        Me.ReportSettings.Name = "ReportSettings"
        Me.ReportSettings.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportSettings.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.ReportSettings.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.ReportSettings.Value = ""
        '
        'Group2
        '
        Group2.GroupFooter = Me.GroupFooter
        Group2.GroupHeader = Me.GroupHeader
        Group2.Name = "Group1"
        '
        'GroupStatus
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group2})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter, Me.ReportFooter})
        Me.Name = "GroupStatus"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
