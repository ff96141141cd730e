Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Media
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

''' <summary>
''' Lists the groups of one reader: only rows whose ReaderID, as text, equals the ReaderID parameter
''' are printed. Range prints Type plus one, so Type 0 shows 1. Number is zero-padded, so 7 shows "#
''' 007".
''' </summary>
Public Class SitePresent3Groups
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Two Telerik reports are built the same way: each constructor calls InitializeComponent,
    ''' which sets up sections, a ReaderID filter, page settings and the Caption and Data styles
    ''' between BeginInit and EndInit. Rows reach the detail section only when ReaderID, converted
    ''' to text, equals the ReaderID parameter, so ReaderID 12 is matched against the parameter
    ''' value "12". A hidden zero-height footer and a caption header frame the rows.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub InitializeComponent()
        Dim labelsGroup1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim Reporting_Parameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.GroupNameHeader = New Telerik.Reporting.TextBox()
        Me.GroupRangeHeader = New Telerik.Reporting.TextBox()
        Me.ReaderNumberHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.GroupRange = New Telerik.Reporting.TextBox()
        Me.ReaderNumber = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupNameHeader, Me.GroupRangeHeader, Me.ReaderNumberHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'GroupNameHeader
        '
        Me.GroupNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupNameHeader.Name = "GroupNameHeader"
        Me.GroupNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupNameHeader.StyleName = "Caption"
        Me.GroupNameHeader.Value = "= My.Localize(""Group"")"
        '
        'GroupRangeHeader
        '
        Me.GroupRangeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupRangeHeader.Name = "GroupRangeHeader"
        Me.GroupRangeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupRangeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.GroupRangeHeader.StyleName = "Caption"
        Me.GroupRangeHeader.Value = "= My.Localize(""Range"")"
        '
        'ReaderNumberHeader
        '
        Me.ReaderNumberHeader.CanGrow = True
        Me.ReaderNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReaderNumberHeader.Name = "ReaderNumberHeader"
        Me.ReaderNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReaderNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReaderNumberHeader.StyleName = "Caption"
        Me.ReaderNumberHeader.Value = "#"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.GroupRange, Me.ReaderNumber})
        Me.Detail.Name = "Detail"
        '
        'GroupName
        '
        Me.GroupName.CanGrow = True
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupName.StyleName = "Data"
        Me.GroupName.Value = "=Fields.Name"
        '
        'GroupRange
        '
        Me.GroupRange.CanGrow = True
        Me.GroupRange.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupRange.Name = "GroupRange"
        Me.GroupRange.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupRange.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.GroupRange.StyleName = "Data"
        Me.GroupRange.Value = "=CInt(Fields.Type)+1"
        '
        'ReaderNumber
        '
        Me.ReaderNumber.CanGrow = True
        Me.ReaderNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ReaderNumber.Name = "ReaderNumber"
        Me.ReaderNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReaderNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ReaderNumber.StyleName = "Data"
        Me.ReaderNumber.Value = "= Format('# {0:D3}', Fields.Number)"
        '
        'labelsGroup1
        '
        Me.Filters.Add((New Telerik.Reporting.Filter("=CStr(Fields.ReaderID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.ReaderID.Value")))
        labelsGroup1.GroupFooter = Me.GroupFooter
        labelsGroup1.GroupHeader = Me.GroupHeader
        labelsGroup1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labelsGroup1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "SitePresent3Groups"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Unit.Cm(0R), Unit.Cm(0R), Unit.Cm(0R), Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Reporting_Parameter1.Name = "ReaderID"
        Me.ReportParameters.Add(Reporting_Parameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.BackgroundColor = System.Drawing.Color.Empty
        styleRule1.Style.BorderColor.Default = System.Drawing.Color.Black
        styleRule1.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        styleRule1.Style.BorderWidth.Default = Telerik.Reporting.Drawing.Unit.Pixel(1R)
        styleRule1.Style.Color = System.Drawing.Color.Black
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(11.5R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Holds the caption boxes and is reprinted on every page, so the columns keep their labels
    ''' across page breaks.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Columns sit at 0 cm (1.5 wide), 1.5 cm (8 wide) and 9.5 cm (2 wide), ending at 11.5 cm, the
    ''' report width; each header box uses its column's offset.
    ''' </summary>
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents GroupNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents GroupRangeHeader As Telerik.Reporting.TextBox
    Friend WithEvents GroupRange As Telerik.Reporting.TextBox
    Friend WithEvents ReaderNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReaderNumber As Telerik.Reporting.TextBox
End Class
''' <summary>
''' Lists one reader's partitions with the same ReaderID filter. The caption header repeats on every
''' page.
''' </summary>
Public Class SitePresent3Partitions
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub InitializeComponent()
        Dim labelsGroup1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim Reporting_Parameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ICUNameHeader = New Telerik.Reporting.TextBox()
        Me.PartitionNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.ICUName = New Telerik.Reporting.TextBox()
        Me.PartitionName = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ICUNameHeader, Me.PartitionNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'ICUNameHeader
        '
        Me.ICUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ICUNameHeader.Name = "ICUNameHeader"
        Me.ICUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ICUNameHeader.StyleName = "Caption"
        Me.ICUNameHeader.Value = "= My.Localize(""ACU"")"
        '
        'PartitionNameHeader
        '
        Me.PartitionNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PartitionNameHeader.Name = "PartitionNameHeader"
        Me.PartitionNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PartitionNameHeader.StyleName = "Caption"
        Me.PartitionNameHeader.Value = "= My.Localize(""IntrusionPartition"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ICUName, Me.PartitionName})
        Me.Detail.Name = "Detail"
        '
        'ICUName
        '
        Me.ICUName.CanGrow = True
        Me.ICUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ICUName.Name = "ICUName"
        Me.ICUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ICUName.StyleName = "Data"
        Me.ICUName.Value = "=Fields.IntrusionPanelName"
        '
        'PartitionName
        '
        Me.PartitionName.CanGrow = True
        Me.PartitionName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PartitionName.Name = "PartitionName"
        Me.PartitionName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PartitionName.StyleName = "Data"
        Me.PartitionName.Value = "=Fields.PartitionName"
        '
        'labelsGroup1
        '
        Me.Filters.Add((New Telerik.Reporting.Filter("=CStr(Fields.ReaderID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.ReaderID.Value")))
        labelsGroup1.GroupFooter = Me.GroupFooter
        labelsGroup1.GroupHeader = Me.GroupHeader
        labelsGroup1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labelsGroup1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "SitePresent3Partitions"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Unit.Cm(0R), Unit.Cm(0R), Unit.Cm(0R), Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Reporting_Parameter1.Name = "ReaderID"
        Me.ReportParameters.Add(Reporting_Parameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.BackgroundColor = System.Drawing.Color.Empty
        styleRule1.Style.BorderColor.Default = System.Drawing.Color.Black
        styleRule1.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        styleRule1.Style.BorderWidth.Default = Telerik.Reporting.Drawing.Unit.Pixel(1R)
        styleRule1.Style.Color = System.Drawing.Color.Black
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(12R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' PartitionName sits at 0 cm and ICUName at 6 cm, each 6 cm wide, filling the 12 cm report
    ''' width; the header boxes use the same offsets.
    ''' </summary>
    Friend WithEvents ICUName As Telerik.Reporting.TextBox
    Friend WithEvents PartitionName As Telerik.Reporting.TextBox
    Friend WithEvents ICUNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents PartitionNameHeader As Telerik.Reporting.TextBox
End Class
