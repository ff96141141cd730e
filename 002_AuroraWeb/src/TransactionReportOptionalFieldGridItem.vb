' Select-list item that also holds an optional field's Guid identifier and its name.
Imports System.Web.Mvc

Public Class TransactionReportOptionalFieldGridItem
    Inherits SelectListItem

    Public Property OptionalFieldID As Guid
    Public Property OptionalFieldName As String

End Class
