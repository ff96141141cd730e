' Select-list item that also carries untyped DataRow records for a device and a time zone.
Imports System.Web.Mvc

Public Class TransactionReportDeviceGridItem
    Inherits SelectListItem

    Public Property Device As DataRow
    Public Property TimeZone As DataRow

End Class
