Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' A panel's memory as the memory viewer read it: each location with its sixteen bytes. The
''' DataSource is the viewer's MemoryView list; the caller adds the ACUName and BankNumber
''' parameters.
''' </summary>
Partial Public Class MemoryViewReport
    Inherits Telerik.Reporting.Report

    Friend WithEvents Detail As DetailSection
    Friend WithEvents Bytes As TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim Header = Section(Of PageHeaderSection)("PageHeader", 1.8,
                                                    Text("ReportTitle", "= My.Localize(""MemoryViewer"")", 0, 0, 19, "Caption"),
                                                    Text("ACUName", "=Parameters.ACUName.Value", 0, 0.6, 12),
                                                    Text("BankNumber", "= My.Localize(""Bank"") + "" "" + Parameters.BankNumber.Value", 12, 0.6, 7),
                                                    Text("LocationHeader", "= My.Localize(""Location"")", 0, 1.2, 3, "Caption"))
        Bytes = Text("Bytes", String.Empty, 3, 0, 16)
        Bytes.Style.Font.Name = "Courier New"
        Detail = Section(Of DetailSection)("Detail", 0.6, Text("MemLoc", "=Fields.MemLoc", 0, 0, 3), Bytes)
        Name = "MemoryViewReport"
        Items.AddRange(New ReportItemBase() {Header, Detail, PageFooter()})
        Width = Unit.Cm(19)
    End Sub

    ''' <summary>
    ''' Runs once per location: the bytes are shown as the viewer's grid shows them, two hex digits
    ''' each.
    ''' </summary>
    Private Sub Detail_ItemDataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.ItemDataBinding
        Dim detailSection As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If detailSection Is Nothing Then Return

        Dim line As MemoryView = detailSection.DataObject.RawData
        Bytes.Value = String.Join(" ", (From cell In line.Answer Select cell.ToString.PadLeft(2, "0"c)).ToArray)
    End Sub

End Class
