''' <summary>
''' Groups rows by ReaderID; SiteID and CredentialID filters compare string forms.
''' </summary>
Public Class PersonReaderAccessCYVORIALs
    Inherits Telerik.Reporting.Report
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    ''' <summary>
    ''' Placed in the group header, so it prints once for each ReaderID group; My.ReaderName
    ''' receives both the ReaderName and Direction fields.
    ''' </summary>
    Friend WithEvents ReaderName As Telerik.Reporting.TextBox
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Colour changes depend on two fixed TimeZoneID values.
    ''' </summary>
    Friend WithEvents TimeZoneName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Its report source starts with no document, so nothing renders here until one is assigned.
    ''' </summary>
    Friend WithEvents SubReportSchedules As Telerik.Reporting.SubReport
    Private Sub InitializeComponent()
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim instanceReportSource4 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim group4 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter5 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim reportParameter6 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ReaderName = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.TimeZoneName = New Telerik.Reporting.TextBox()
        Me.SubReportSchedules = New Telerik.Reporting.SubReport()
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
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReaderName})
        Me.GroupHeader.Name = "GroupHeader"
        '
        'ReaderName
        '
        Me.ReaderName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ReaderName.Name = "ReaderName"
        Me.ReaderName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderName.Style.Font.Bold = True
        Me.ReaderName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReaderName.Value = "= My.ReaderName(Fields.ReaderName, Fields.Direction)"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.TimeZoneName, Me.SubReportSchedules})
        Me.Detail.Name = "Detail"
        '
        'GroupName
        '
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupName.Value = "= Fields.GroupName"
        '
        'TimeZoneName
        '
        Me.TimeZoneName.CanGrow = True
        formattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        formattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        formattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        formattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.TimeZoneName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1, formattingRule2})
        Me.TimeZoneName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TimeZoneName.Name = "TimeZoneName"
        Me.TimeZoneName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TimeZoneName.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.TimeZoneName.Style.Font.Bold = False
        Me.TimeZoneName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.TimeZoneName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TimeZoneName.StyleName = ""
        Me.TimeZoneName.Value = "= My.NoAccessTimeZone(Fields.TimeZoneName)"
        '
        'SubReportSchedules
        '
        Me.SubReportSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.80000001192092896R))
        Me.SubReportSchedules.Name = "SubReportSchedules"
        instanceReportSource4.ReportDocument = Nothing
        Me.SubReportSchedules.ReportSource = instanceReportSource4
        Me.SubReportSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'PersonReaderAccessCYVORIALs
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.SiteID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.SiteID.Value"))
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.CredentialID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.CredentialID.Value"))
        '
        'group4
        '
        group4.GroupFooter = GroupFooter
        group4.GroupHeader = GroupHeader
        group4.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.ReaderID"))
        group4.Name = "GroupReader"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group4})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "PersonReaderAccessCYVORIALs"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter5.Name = "SiteID"
        reportParameter6.Name = "CredentialID"
        Me.ReportParameters.Add(reportParameter5)
        Me.ReportParameters.Add(reportParameter6)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(17.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

End Class
