Option Strict Off
''' <summary>
''' Lists only the rows whose Type equals the integer IOCBType parameter, under headings repeated on
''' every page.
''' </summary>
Public Class SiteIOCBs
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' InitializeComponent adds a filter comparing Fields.Type with Parameters.IOCBType, so callers
    ''' supply that integer for the rows they want listed.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Holds the four column captions in a 0.6 cm band with a solid blue bottom border.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents IOCBNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents IOCBNameHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Spans 8.8 to 11.5 cm and is centred, while the right-aligned Timer values sit at 9 to 10.5
    ''' cm.
    ''' </summary>
    Friend WithEvents TimerHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACUNameHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Hidden and zero-height, so the group adds nothing after the rows.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    ''' <summary>
    ''' The group has no grouping expression, so all filtered rows fall under one header.
    ''' </summary>
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Formatted as "# {0:D2}", so board 5 prints as "# 05".
    ''' </summary>
    Friend WithEvents IOCBNumber As Telerik.Reporting.TextBox
    Friend WithEvents IOCBName As Telerik.Reporting.TextBox
    Friend WithEvents Timer As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Prints Fields.PanelName under the localized ACU caption.
    ''' </summary>
    Friend WithEvents ACUName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' With TitleLine2, 0.16 cm below it, this draws a 19 cm double rule under the title.
    ''' </summary>
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim SiteIOCBs_Title As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim SiteIOCBs_Caption As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim SiteIOCBs_Data As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim labelGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim IOCBType As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.IOCBNumberHeader = New Telerik.Reporting.TextBox()
        Me.IOCBNameHeader = New Telerik.Reporting.TextBox()
        Me.TimerHeader = New Telerik.Reporting.TextBox()
        Me.ACUNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.IOCBNumber = New Telerik.Reporting.TextBox()
        Me.IOCBName = New Telerik.Reporting.TextBox()
        Me.Timer = New Telerik.Reporting.TextBox()
        Me.ACUName = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.IOCBNumberHeader, Me.IOCBNameHeader, Me.TimerHeader, Me.ACUNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'IOCBNumberHeader
        '
        Me.IOCBNumberHeader.CanGrow = True
        Me.IOCBNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IOCBNumberHeader.Name = "IOCBNumberHeader"
        Me.IOCBNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.IOCBNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.IOCBNumberHeader.StyleName = "Caption"
        Me.IOCBNumberHeader.Value = "#"
        '
        'IOCBNameHeader
        '
        Me.IOCBNameHeader.CanGrow = True
        Me.IOCBNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IOCBNameHeader.Name = "IOCBNameHeader"
        Me.IOCBNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.80000019073486R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.IOCBNameHeader.StyleName = "Caption"
        Me.IOCBNameHeader.Value = "= My.Localize(""Name"")"
        '
        'TimerHeader
        '
        Me.TimerHeader.CanGrow = True
        Me.TimerHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.80000019073486R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TimerHeader.Name = "TimerHeader"
        Me.TimerHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.70000004768372R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.TimerHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TimerHeader.StyleName = "Caption"
        Me.TimerHeader.Value = "= My.Localize(""Timer"")"
        '
        'ACUNameHeader
        '
        Me.ACUNameHeader.CanGrow = True
        Me.ACUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUNameHeader.Name = "ACUNameHeader"
        Me.ACUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.ACUNameHeader.StyleName = "Caption"
        Me.ACUNameHeader.Value = "= My.Localize(""ACU"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.IOCBNumber, Me.IOCBName, Me.Timer, Me.ACUName})
        Me.Detail.Name = "Detail"
        '
        'IOCBNumber
        '
        Me.IOCBNumber.CanGrow = True
        Me.IOCBNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IOCBNumber.Name = "IOCBNumber"
        Me.IOCBNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.IOCBNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.IOCBNumber.StyleName = "Data"
        Me.IOCBNumber.Value = "= Format('# {0:D2}', Fields.Number)"
        '
        'IOCBName
        '
        Me.IOCBName.CanGrow = True
        Me.IOCBName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IOCBName.Name = "IOCBName"
        Me.IOCBName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.IOCBName.StyleName = "Data"
        Me.IOCBName.Value = "=Fields.Name"
        '
        'Timer
        '
        Me.Timer.CanGrow = True
        Me.Timer.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Timer.Name = "Timer"
        Me.Timer.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.Timer.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.Timer.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Timer.StyleName = "Data"
        Me.Timer.Value = "= Fields.Timer"
        '
        'ACUName
        '
        Me.ACUName.CanGrow = True
        Me.ACUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUName.Name = "ACUName"
        Me.ACUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.ACUName.StyleName = "Data"
        Me.ACUName.Value = "=Fields.PanelName"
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
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.600000023841858R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""IOCBInputs"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.20000004768372R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.129999995231628R))
        Me.TitleLine1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.36000001430511R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.129999995231628R))
        Me.TitleLine2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        '
        'SiteIOCBs
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.Equal, "=Parameters.IOCBType"))
        labelGroup.GroupFooter = Me.GroupFooter
        labelGroup.GroupHeader = Me.GroupHeader
        labelGroup.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labelGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteIOCBs"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        IOCBType.Name = "IOCBType"
        IOCBType.Type = Telerik.Reporting.ReportParameterType.[Integer]
        Me.ReportParameters.Add(IOCBType)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        SiteIOCBs_Title.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        SiteIOCBs_Title.Style.Color = System.Drawing.Color.Black
        SiteIOCBs_Title.Style.Font.Bold = True
        SiteIOCBs_Title.Style.Font.Italic = False
        SiteIOCBs_Title.Style.Font.Name = "Arial"
        SiteIOCBs_Title.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20R)
        SiteIOCBs_Title.Style.Font.Strikeout = False
        SiteIOCBs_Title.Style.Font.Underline = False
        SiteIOCBs_Caption.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        SiteIOCBs_Caption.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.None
        SiteIOCBs_Caption.Style.Color = System.Drawing.Color.Black
        SiteIOCBs_Caption.Style.Font.Bold = True
        SiteIOCBs_Caption.Style.Font.Name = "Arial"
        SiteIOCBs_Caption.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        SiteIOCBs_Caption.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        SiteIOCBs_Data.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        SiteIOCBs_Data.Style.Font.Name = "Arial"
        SiteIOCBs_Data.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        SiteIOCBs_Data.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {SiteIOCBs_Title, SiteIOCBs_Caption, SiteIOCBs_Data})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

End Class
