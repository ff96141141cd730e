Imports Telerik.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class TransactionReportPage
    Inherits Page

#Region " PROPERTIES "

#Region " DESIGNER PROPERTIES "

#End Region

#End Region

End Class
