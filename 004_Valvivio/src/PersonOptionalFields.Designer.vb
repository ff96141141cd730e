Partial Class PersonOptionalFields
    Inherits Telerik.Reporting.Report
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents OptionalFieldName As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldValue As Telerik.Reporting.TextBox
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Private Sub InitializeComponent()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.OptionalFieldName = New Telerik.Reporting.TextBox()
        Me.OptionalFieldValue = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0)
        Me.GroupHeader.Name = "GroupHeader"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.OptionalFieldName, Me.OptionalFieldValue})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8R)
        '
        'OptionalFieldName
        '
        Me.OptionalFieldName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.00010012308484874666R), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.OptionalFieldName.Name = "OptionalFieldName"
        Me.OptionalFieldName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.OptionalFieldName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldName.Value = "=Fields.Name"
        '
        'OptionalFieldValue
        '
        Me.OptionalFieldValue.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.OptionalFieldValue.Name = "OptionalFieldValue"
        Me.OptionalFieldValue.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.OptionalFieldValue.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldValue.Value = "=Fields.Value"
        '
        'PersonOptionalFields
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.Person_ID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.Person_ID.Val" &
                "ue"))
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "group"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "PersonOptionalFields"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "Person_ID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(13R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
