Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' The optional fields of one response contact, nested in ResponseContacts. DataSource is a list
''' of TransactionResponseReportContacts; the rows shown are those of the PersonID parameter the
''' caller passes.
''' </summary>
Partial Public Class ContactOptionalFields
    Inherits Telerik.Reporting.Report

    Friend WithEvents Detail As DetailSection

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Detail = Section(Of DetailSection)("Detail", 0.6,
                                           Text("OptionalFieldName", "=Fields.OptionalFieldName", 0, 0, 6),
                                           Text("OptionalFieldValue", "=Fields.OptionalFieldValue", 6, 0, 10))
        Filters.Add(New Filter("=CStr(Fields.PersonID)", FilterOperator.Equal, "=Parameters.PersonID.Value"))
        Name = "ContactOptionalFields"
        Items.Add(Detail)
        Width = Unit.Cm(16)
    End Sub

End Class
