Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' The contacts of a transaction's response instruction, nested in TransactionResponseComments:
''' each contact's name and, in OptionFieldsSubReport (a ContactOptionalFields report the caller
''' sets), the contact's optional fields. DataSource is the instruction's Contacts list.
''' </summary>
Partial Public Class ResponseContacts
    Inherits Telerik.Reporting.Report

    Friend WithEvents OptionFieldsSubReport As SubReport
    Friend WithEvents Detail As DetailSection

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        OptionFieldsSubReport = New SubReport With {.Name = "OptionFieldsSubReport", .Location = New PointU(Unit.Cm(1), Unit.Cm(0.6)), .Size = New SizeU(Unit.Cm(16), Unit.Cm(0.6))}
        Dim Header = Section(Of ReportHeaderSection)("ContactsHeader", 0.6, Text("ContactsHeader", "= My.Localize(""Contacts"")", 0, 0, 17, "Caption"))
        Detail = Section(Of DetailSection)("Detail", 1.2, Text("ContactName", "=Fields.Person.Name", 0, 0, 17), OptionFieldsSubReport)
        Name = "ResponseContacts"
        Items.AddRange(New ReportItemBase() {Header, Detail})
        Width = Unit.Cm(17)
    End Sub

End Class
