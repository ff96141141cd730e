''' <summary>
''' Header and detail boxes share x offsets 0, 6, 10, 14 and 17 cm, and widths 6+4+4+3+2 fill the 19
''' cm report width.
''' </summary>
Public Class SiteUsers
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Its group has no grouping expression, so this header covers all rows and repeats the
    ''' captions on every page.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' Zero height and hidden, so the group prints nothing after the rows.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents DetailSection As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Filled from both Identity_Name and Identity_Type through My.UserName, not from a single
    ''' field.
    ''' </summary>
    Friend WithEvents UserName As Telerik.Reporting.TextBox
    Friend WithEvents Surname As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shown green; a formatting rule turns it red when IsActive equals "False".
    ''' </summary>
    Friend WithEvents Active As Telerik.Reporting.TextBox
    Friend WithEvents GivenName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Printed once at the top; the title box sits at 0.6 cm, and the two 19 cm lines at 1.2 and
    ''' 1.36 cm draw a double rule under it.
    ''' </summary>
    Friend WithEvents ReportHeaderSection As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents SurnameHeader As Telerik.Reporting.TextBox
    Friend WithEvents GivenNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents NameHeader As Telerik.Reporting.TextBox
    Friend WithEvents StatusHeader As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents UserTypeHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows Role passed through My.UserType, in the 3 cm column at 14 cm.
    ''' </summary>
    Friend WithEvents UserType As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape

    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.SurnameHeader = New Telerik.Reporting.TextBox()
        Me.GivenNameHeader = New Telerik.Reporting.TextBox()
        Me.NameHeader = New Telerik.Reporting.TextBox()
        Me.StatusHeader = New Telerik.Reporting.TextBox()
        Me.UserTypeHeader = New Telerik.Reporting.TextBox()
        Me.DetailSection = New Telerik.Reporting.DetailSection()
        Me.UserName = New Telerik.Reporting.TextBox()
        Me.Surname = New Telerik.Reporting.TextBox()
        Me.Active = New Telerik.Reporting.TextBox()
        Me.GivenName = New Telerik.Reporting.TextBox()
        Me.UserType = New Telerik.Reporting.TextBox()
        Me.ReportHeaderSection = New Telerik.Reporting.ReportHeaderSection()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = false
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SurnameHeader, Me.GivenNameHeader, Me.NameHeader, Me.StatusHeader, Me.UserTypeHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = true
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderColor.Left = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'SurnameHeader
        '
        Me.SurnameHeader.CanGrow = true
        Me.SurnameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SurnameHeader.Name = "SurnameHeader"
        Me.SurnameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SurnameHeader.Style.Font.Bold = true
        Me.SurnameHeader.Style.Font.Name = "Arial"
        Me.SurnameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.SurnameHeader.StyleName = "Caption"
        Me.SurnameHeader.Value = "= My.Localize(""Surname"")"
        '
        'GivenNameHeader
        '
        Me.GivenNameHeader.CanGrow = true
        Me.GivenNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GivenNameHeader.Name = "GivenNameHeader"
        Me.GivenNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GivenNameHeader.Style.Font.Bold = true
        Me.GivenNameHeader.Style.Font.Name = "Arial"
        Me.GivenNameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.GivenNameHeader.StyleName = "Caption"
        Me.GivenNameHeader.Value = "= My.Localize(""GivenName"")"
        '
        'NameHeader
        '
        Me.NameHeader.CanGrow = true
        Me.NameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.NameHeader.Name = "NameHeader"
        Me.NameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.NameHeader.Style.Font.Bold = true
        Me.NameHeader.Style.Font.Name = "Arial"
        Me.NameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.NameHeader.StyleName = "Caption"
        Me.NameHeader.Value = "= My.Localize(""Name"")"
        '
        'StatusHeader
        '
        Me.StatusHeader.CanGrow = true
        Me.StatusHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.StatusHeader.Name = "StatusHeader"
        Me.StatusHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.StatusHeader.Style.Font.Bold = true
        Me.StatusHeader.Style.Font.Name = "Arial"
        Me.StatusHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.StatusHeader.StyleName = "Caption"
        Me.StatusHeader.Value = "= My.Localize(""Status"")"
        '
        'UserTypeHeader
        '
        Me.UserTypeHeader.CanGrow = true
        Me.UserTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.UserTypeHeader.Name = "UserTypeHeader"
        Me.UserTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.UserTypeHeader.Style.Font.Bold = true
        Me.UserTypeHeader.Style.Font.Name = "Arial"
        Me.UserTypeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.UserTypeHeader.StyleName = "Caption"
        Me.UserTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'DetailSection
        '
        Me.DetailSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.DetailSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.UserName, Me.Surname, Me.Active, Me.GivenName, Me.UserType})
        Me.DetailSection.Name = "DetailSection"
        '
        'UserName
        '
        Me.UserName.CanGrow = true
        Me.UserName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.UserName.Name = "UserName"
        Me.UserName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.UserName.StyleName = "Data"
        Me.UserName.Value = "=My.UserName(Fields.Identity_Name, Fields.Identity_Type)"
        '
        'Surname
        '
        Me.Surname.CanGrow = true
        Me.Surname.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Surname.Name = "Surname"
        Me.Surname.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Surname.StyleName = "Data"
        Me.Surname.Value = "=Fields.Surname"
        '
        'Active
        '
        Me.Active.CanGrow = true
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249,Byte),Integer), CType(CType(1,Byte),Integer), CType(CType(1,Byte),Integer))
        Me.Active.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.Active.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Active.Name = "Active"
        Me.Active.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Active.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140,Byte),Integer), CType(CType(181,Byte),Integer), CType(CType(116,Byte),Integer))
        Me.Active.StyleName = "Data"
        Me.Active.Value = "= My.ActiveInactive(Fields.IsActive)"
        '
        'GivenName
        '
        Me.GivenName.CanGrow = true
        Me.GivenName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GivenName.Name = "GivenName"
        Me.GivenName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GivenName.StyleName = "Data"
        Me.GivenName.Value = "=Fields.GivenName"
        '
        'UserType
        '
        Me.UserType.CanGrow = true
        Me.UserType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.UserType.Name = "UserType"
        Me.UserType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.UserType.StyleName = "Data"
        Me.UserType.Value = "= My.UserType(Fields.Role)"
        '
        'ReportHeaderSection
        '
        Me.ReportHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine2, Me.TitleLine1, Me.ReportTitle})
        Me.ReportHeaderSection.Name = "ReportHeaderSection"
        Me.ReportHeaderSection.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = true
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Multiline = false
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = true
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Users"")"
        '
        'group1
        '
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "labelsGroup"
        '
        'SiteUsers
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.DetailSection, Me.ReportHeaderSection})
        Me.Name = "SiteUsers"
        Me.PageSettings.Landscape = false
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        styleRule1.Style.Color = System.Drawing.Color.Navy
        styleRule1.Style.Font.Bold = true
        styleRule1.Style.Font.Italic = false
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        styleRule1.Style.Font.Strikeout = false
        styleRule1.Style.Font.Underline = false
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule2.Style.Color = System.Drawing.Color.Black
        styleRule2.Style.Font.Bold = true
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule3.Style.Font.Name = "Arial"
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Builds the sections, the group and the Caption and Data style rules the text boxes name.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
