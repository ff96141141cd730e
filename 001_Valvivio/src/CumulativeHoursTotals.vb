''' <summary>
''' Shows only data rows whose PersonID equals the PersonID parameter.
''' </summary>
Public Class CumulativeHoursTotals
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Builds the layout, the PersonID row filter and both report parameters.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim PersonID1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim PersonName1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.PersonTotal = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000008344650269R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonTotal})
        Me.Detail.Name = "Detail"
        '
        'PersonTotal
        '
        Me.PersonTotal.CanGrow = True
        Me.PersonTotal.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonTotal.Name = "PersonTotal"
        Me.PersonTotal.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonTotal.Style.Color = System.Drawing.Color.Navy
        Me.PersonTotal.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        Me.PersonTotal.StyleName = "Caption"
        Me.PersonTotal.Value = "= My.PersonTotalTime(Parameters.PersonName.Value, Fields.TotalTime)"
        '
        'CumulativeHoursTotals
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=Fields.PersonID", Telerik.Reporting.FilterOperator.Equal, "=Parameters.PersonID.Value"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail})
        Me.Name = "CumulativeHoursTotals"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        PersonID1.Name = "PersonID"
        PersonName1.Name = "PersonName"
        Me.ReportParameters.Add(PersonID1)
        Me.ReportParameters.Add(PersonName1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule2.Style.Font.Bold = True
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule2, StyleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(18R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Shows My.PersonTotalTime applied to the PersonName parameter and each row's TotalTime.
    ''' </summary>
    Friend WithEvents PersonTotal As Telerik.Reporting.TextBox
End Class
