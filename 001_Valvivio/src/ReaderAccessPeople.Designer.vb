Partial Class ReaderAccessPeople
    Inherits Telerik.Reporting.Report
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents ReportFooter As Telerik.Reporting.ReportFooterSection
    Private Sub InitializeComponent()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim styleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Me.Detail = New Telerik.Reporting.DetailSection
        Me.Credential = New Telerik.Reporting.TextBox
        Me.PersonName = New Telerik.Reporting.TextBox
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection
        Me.ReportTitle = New Telerik.Reporting.TextBox
        Me.ReportFooter = New Telerik.Reporting.ReportFooterSection
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Credential, Me.PersonName})
        Me.Detail.KeepTogether = True
        Me.Detail.Name = "Detail"
        '
        'Credential
        '
        Me.Credential.Action = Nothing
        Me.Credential.CanGrow = True
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.Credential.Style.Font.Name = "Arial"
        Me.Credential.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "= My.CredentialNumber(Fields.Number)"
        '
        'PersonName
        '
        Me.PersonName.Action = Nothing
        Me.PersonName.CanGrow = True
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.PersonName.Style.Font.Name = "Arial"
        Me.PersonName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        Me.PersonName.StyleName = "Data"
        Me.PersonName.Value = "= Fields.PersonName"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.ReportTitle.Style.BackgroundColor = System.Drawing.Color.White
        Me.ReportTitle.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ReportTitle.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ReportTitle.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""People"")"
        '
        'ReportFooter
        '
        Me.ReportFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896)
        Me.ReportFooter.Name = "ReportFooter"
        '
        'ReaderAccessPeople
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail, Me.ReportHeader, Me.ReportFooter})
        Me.Name = "ReaderAccessPeople"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        styleRule1.Style.Color = System.Drawing.Color.Black
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Italic = False
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20)
        styleRule1.Style.Font.Strikeout = False
        styleRule1.Style.Font.Underline = False
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule2.Style.Color = System.Drawing.Color.Black
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule3.Style.Font.Name = "Arial"
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("PageInfo")})
        styleRule4.Style.Font.Name = "Arial"
        styleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11)
        styleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3, styleRule4})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(15)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
