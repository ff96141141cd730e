Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' The emergency contacts of a transaction's response instruction, nested in
''' TransactionResponseComments. DataSource is the instruction's EmergencyContacts list.
''' </summary>
Partial Public Class EmergencyContacts
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' The detail section repeats once per contact in DataSource, with Number beside Details, below
    ''' a header shown once.
    ''' </summary>
    Friend WithEvents Detail As DetailSection

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim Header = Section(Of ReportHeaderSection)("EmergencyContactsHeader", 0.6, Text("EmergencyContactsHeader", "= My.Localize(""EmergencyContacts"")", 0, 0, 17, "Caption"))
        Detail = Section(Of DetailSection)("Detail", 0.6,
                                           Text("Number", "=Fields.Number", 0, 0, 2),
                                           Text("Details", "=Fields.Details", 2, 0, 15))
        Name = "EmergencyContacts"
        Items.AddRange(New ReportItemBase() {Header, Detail})
        Width = Unit.Cm(17)
    End Sub

End Class
