''' <summary>
''' One filter of a transaction report: a site, person, device, time zone... (Filter_ID, of the
''' kind FilterType) or, without Filter_ID, a transaction type the report shows.
''' </summary>
Public Class TransactionReportFilter
    Inherits UniqueBase

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Friend Sub New(ByVal reportID As Guid, ByVal filterType As Enums.ReportFilterType, ByVal filterID As Guid?, ByVal transactionType As Integer?)
        MyBase.New(DAL.TransactionReportFilter.Create())
        _row("TransactionReport_ID") = reportID
        _row("FilterType") = filterType
        _row("Filter_ID") = If(filterID.HasValue, CObj(filterID.Value), DBNull.Value)
        _row("TransactionType") = If(transactionType.HasValue, CObj(transactionType.Value), DBNull.Value)
        DAL.TransactionReportFilter.Add(_row)
    End Sub

    Public ReadOnly Property ReportID() As Guid
        Get
            Return CType(_row("TransactionReport_ID"), Guid)
        End Get
    End Property

    Public ReadOnly Property FilterType() As Enums.ReportFilterType
        Get
            Return CType(CInt(_row("FilterType")), Enums.ReportFilterType)
        End Get
    End Property

    ''' <summary>
    ''' The filtered site, person, device...; Nothing for a transaction type filter.
    ''' </summary>
    Public ReadOnly Property Filter_ID() As Guid?
        Get
            If IsDBNull(_row("Filter_ID")) Then Return Nothing
            Return CType(_row("Filter_ID"), Guid)
        End Get
    End Property

    Public ReadOnly Property TransactionType() As Integer?
        Get
            If IsDBNull(_row("TransactionType")) Then Return Nothing
            Return CInt(_row("TransactionType"))
        End Get
    End Property

    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        PreSave()
        DAL.TransactionReportFilter.Save(_row, transaction)
    End Sub

End Class
