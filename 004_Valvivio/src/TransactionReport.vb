Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.IO
Imports System.Security
Imports System.Text

''' <summary>
''' A stored transaction report: a name, the period, the options of the layout and the filters
''' (sites, transaction types, people, credentials, devices, schedules) kept as
''' TransactionReportFilter rows. It runs on screen, as CSV, or headless as PDF for the scheduled
''' tasks of the background agent.
''' </summary>
Public Class TransactionReport
    Inherits UniqueBase

    ''' <summary>
    ''' Shared event args are reused on every change of these properties, so raising them allocates
    ''' nothing; SetFlag builds a fresh one for each flag change instead.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly FromDateEventArgs As New PropertyChangedEventArgs("FromDate")
    Protected Shared ReadOnly ToDateEventArgs As New PropertyChangedEventArgs("ToDate")
    Protected Shared ReadOnly AllPeopleEventArgs As New PropertyChangedEventArgs("AllPeople")
    Protected Shared ReadOnly AllCredentialsEventArgs As New PropertyChangedEventArgs("AllCredentials")
    Protected Shared ReadOnly AllDevicesEventArgs As New PropertyChangedEventArgs("AllDevices")
    Protected Shared ReadOnly AllSchedulesEventArgs As New PropertyChangedEventArgs("AllSchedules")

    ''' <summary>
    ''' The filter kinds that name a device.
    ''' </summary>
    Private Shared ReadOnly DeviceFilterTypes() As Enums.ReportFilterType = {
        Enums.ReportFilterType.Panel, Enums.ReportFilterType.Door, Enums.ReportFilterType.Reader, Enums.ReportFilterType.AuxiliaryOutput,
        Enums.ReportFilterType.Input, Enums.ReportFilterType.IOCB, Enums.ReportFilterType.Floor, Enums.ReportFilterType.Partition,
        Enums.ReportFilterType.Zone, Enums.ReportFilterType.Area, Enums.ReportFilterType.EPlexDoor}

    ''' <summary>
    ''' Stays Nothing for a loaded report until Filters is first read; a new report and
    ''' RejectChanges both touch it.
    ''' </summary>
    Private _filters As ObservableCollection(Of TransactionReportFilter)
    ''' <summary>
    ''' Filters removed from the collection that already had stored rows; they stay here so Save can
    ''' write their deletion and AcceptChanges or RejectChanges can settle them.
    ''' </summary>
    Private ReadOnly _deletedFilters As New List(Of TransactionReportFilter)

    ''' <summary>
    ''' Wraps an existing row; the filters are not loaded here but on the first read of Filters.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>
    ''' A new report of today's events, with the report settings printed.
    ''' </summary>
    Public Sub New()
        ' The row comes from the DAL and is filled here before any property reads it, since
        ' FromDate and ToDate cast their columns with CDate and would fail on DBNull.
        MyBase.New(DAL.TransactionReports.Create())
        _row("FromDate") = Date.Today
        ' One second before tomorrow's midnight, so the period covers the whole of today, from
        ' 00:00:00 through 23:59:59.
        _row("ToDate") = Date.Today.AddDays(1).AddSeconds(-1)
        For Each column As String In {"IncludeGraph", "PrintMiddleName", "IncludeCategory", "SelectedTimeOnly"}
            _row(column) = False
        Next
        _row("IncludeReportSettings") = True
        ' A new report has no stored filters, so it starts with an empty collection rather than
        ' querying the filter table.
        _filters = New ObservableCollection(Of TransactionReportFilter)
        AddHandler _filters.CollectionChanged, AddressOf FiltersChanged
    End Sub

#Region "Properties"

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredName")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")>
    Public Property Name() As String
        Get
            ' A DBNull column reads as Nothing, which the Required rule above then reports.
            Return If(IsDBNull(_row("Name")), Nothing, _row("Name").ToString)
        End Get
        Set(ByVal value As String)
            ' The previous value goes to _propertyHistory before the row changes.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            ' Nothing is stored as DBNull so the column stays empty rather than holding a string.
            _row("Name") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The start of the period, local time.
    ''' </summary>
    Public Property FromDate() As Date
        Get
            Return CDate(_row("FromDate"))
        End Get
        Set(ByVal value As Date)
            _propertyHistory.Add("FromDate", FromDate, Me, False, "", True, Nothing)
            _row("FromDate") = value
            OnPropertyChanged(FromDateEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The end of the period, local time.
    ''' </summary>
    Public Property ToDate() As Date
        Get
            Return CDate(_row("ToDate"))
        End Get
        Set(ByVal value As Date)
            _propertyHistory.Add("ToDate", ToDate, Me, False, "", True, Nothing)
            _row("ToDate") = value
            OnPropertyChanged(ToDateEventArgs)
        End Set
    End Property

    Public Property IncludeGraph() As Boolean
        Get
            Return Flag("IncludeGraph")
        End Get
        Set(ByVal value As Boolean)
            SetFlag("IncludeGraph", value)
        End Set
    End Property

    Public Property IncludeReportSettings() As Boolean
        Get
            Return Flag("IncludeReportSettings")
        End Get
        Set(ByVal value As Boolean)
            SetFlag("IncludeReportSettings", value)
        End Set
    End Property

    Public Property PrintMiddleName() As Boolean
        Get
            Return Flag("PrintMiddleName")
        End Get
        Set(ByVal value As Boolean)
            SetFlag("PrintMiddleName", value)
        End Set
    End Property

    Public Property IncludeCategory() As Boolean
        Get
            Return Flag("IncludeCategory")
        End Get
        Set(ByVal value As Boolean)
            SetFlag("IncludeCategory", value)
        End Set
    End Property

    ''' <summary>
    ''' True: only the time of day between FromDate's and ToDate's times counts, on every day of
    ''' the period.
    ''' </summary>
    Public Property SelectedTimeOnly() As Boolean
        Get
            Return Flag("SelectedTimeOnly")
        End Get
        Set(ByVal value As Boolean)
            SetFlag("SelectedTimeOnly", value)
        End Set
    End Property

    ''' <summary>
    ''' All the report's filters. A filter added is stored with the next save; one removed is
    ''' deleted then.
    ''' </summary>
    Public ReadOnly Property Filters() As ObservableCollection(Of TransactionReportFilter)
        Get
            ' Lazy load: the filter rows for this report are fetched into the shared table once,
            ' then wrapped.
            If _filters Is Nothing Then
                DAL.TransactionReportFilter.Populate(ID)
                ' The shared table holds filters of every loaded report, so rows are matched on
                ' this report's ID, and rows already marked deleted are skipped.
                _filters = New ObservableCollection(Of TransactionReportFilter)(
                    From row As DataRow In DAL.Common.ds.Tables("TransactionReportFilter")
                    Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("TransactionReport_ID"), ID)
                    Select New TransactionReportFilter(row))
                ' Subscribed only after the collection is filled, so loading raises no change
                ' events and deletes nothing.
                AddHandler _filters.CollectionChanged, AddressOf FiltersChanged
            End If
            Return _filters
        End Get
    End Property

    Public ReadOnly Property SiteFilters() As IEnumerable(Of TransactionReportFilter)
        Get
            ' Only site filters carrying a Filter_ID count; Validate relies on this list being
            ' non-empty.
            Return FiltersOf(Enums.ReportFilterType.Site)
        End Get
    End Property

    Public ReadOnly Property ScheduleFilters() As IEnumerable(Of TransactionReportFilter)
        Get
            Return FiltersOf(Enums.ReportFilterType.TimeZone)
        End Get
    End Property

    ''' <summary>
    ''' True while the report names no person, so every person counts (the report's query leaves
    ''' out a kind it has no filters of); setting True drops the report's person filters. The same
    ''' holds for credentials, devices and schedules below.
    ''' </summary>
    Public Property AllPeople() As Boolean
        Get
            ' Any filter of the kind counts here, with or without Filter_ID, unlike FiltersOf and
            ' IDsOf.
            Return Not HasFilters(Enums.ReportFilterType.Person)
        End Get
        Set(ByVal value As Boolean)
            ' Setting False does nothing; the flag turns False only once a person filter is added.
            If value Then RemoveFilters(Enums.ReportFilterType.Person)
        End Set
    End Property

    Public Property AllCredentials() As Boolean
        Get
            Return Not HasFilters(Enums.ReportFilterType.Credential)
        End Get
        Set(ByVal value As Boolean)
            If value Then RemoveFilters(Enums.ReportFilterType.Credential)
        End Set
    End Property

    Public Property AllDevices() As Boolean
        Get
            ' Any of the device kinds listed in DeviceFilterTypes makes this False; setting True
            ' drops them all at once.
            Return Not HasFilters(DeviceFilterTypes)
        End Get
        Set(ByVal value As Boolean)
            If value Then RemoveFilters(DeviceFilterTypes)
        End Set
    End Property

    Public Property AllSchedules() As Boolean
        Get
            Return Not HasFilters(Enums.ReportFilterType.TimeZone)
        End Get
        Set(ByVal value As Boolean)
            If value Then RemoveFilters(Enums.ReportFilterType.TimeZone)
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' Only filters already loaded are checked; an unloaded collection cannot hold changes.
            ' Pending deletions alone also count as a modification.
            Return MyBase.WasModified OrElse _deletedFilters.Count > 0 OrElse (_filters IsNot Nothing AndAlso _filters.Any(Function(x) x.WasModified))
        End Get
    End Property

#End Region

#Region "Filters"

    ''' <summary>
    ''' Adds a filter of the given kind: the ID of a site, person, device... or, for the
    ''' Transaction kind, a transaction type.
    ''' </summary>
    Public Function AddFilter(ByVal filterType As Enums.ReportFilterType, ByVal filterID As Guid?, ByVal transactionType As Integer?) As TransactionReportFilter
        ' Built with this report's ID; the constructor also adds the row to the shared filter
        ' table, and Filters.Add raises FiltersChanged, which refreshes the All... flags.
        Dim filter As New TransactionReportFilter(ID, filterType, filterID, transactionType)
        Filters.Add(filter)
        Return filter
    End Function

    Private Function FiltersOf(ByVal filterType As Enums.ReportFilterType) As IEnumerable(Of TransactionReportFilter)
        ' ToList makes a snapshot, so later changes to Filters do not alter a list already handed
        ' out.
        Return Filters.Where(Function(x) x.FilterType = filterType AndAlso x.Filter_ID.HasValue).ToList()
    End Function

    Private Function IDsOf(ParamArray filterTypes() As Enums.ReportFilterType) As List(Of Guid)
        ' Gathers the Filter_ID values of every filter whose kind is among those given; a
        ' transaction type filter with no Filter_ID is left out.
        Return (From filter In Filters Where filterTypes.Contains(filter.FilterType) AndAlso filter.Filter_ID.HasValue Select filter.Filter_ID.Value).ToList()
    End Function

    Private Function HasFilters(ParamArray filterTypes() As Enums.ReportFilterType) As Boolean
        Return Filters.Any(Function(x) filterTypes.Contains(x.FilterType))
    End Function

    Private Sub RemoveFilters(ParamArray filterTypes() As Enums.ReportFilterType)
        ' ToList copies the matches first, since removing from the collection while enumerating it
        ' would throw.
        For Each filter As TransactionReportFilter In Filters.Where(Function(x) filterTypes.Contains(x.FilterType)).ToList()
            Filters.Remove(filter)
        Next
    End Sub

    Private Sub FiltersChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        ' Any add or remove may change which kinds have filters, so all four All... flags are
        ' announced each time.
        OnPropertyChanged(AllPeopleEventArgs)
        OnPropertyChanged(AllCredentialsEventArgs)
        OnPropertyChanged(AllDevicesEventArgs)
        OnPropertyChanged(AllSchedulesEventArgs)
        ' Adds carry no OldItems. A Clear raises Reset with no OldItems either, so filters must be
        ' removed one at a time, as RemoveFilters does, for their rows to be handled.
        If e.OldItems Is Nothing Then Return
        For Each filter As TransactionReportFilter In e.OldItems
            ' A filter never stored is only rolled back; a stored one is marked deleted and kept
            ' in _deletedFilters, because it is no longer in _filters where Save looks.
            If filter.IsNew Then
                filter.RejectChanges()
            Else
                filter.Delete()
                _deletedFilters.Add(filter)
            End If
        Next
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Besides the rules of the properties: a report names at least one site and one transaction
    ''' type.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' A caller may pass Nothing; a local list is then used and only the Boolean result reaches
        ' the caller.
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        ' The caller's list may already hold errors, so success means nothing new was added: with
        ' 2 errors in and a missing site, the count becomes 3, not 2, and the result is False.
        Dim countBefore As Integer = validationErrors.Count

        MyBase.Validate(validationErrors)

        If SiteFilters.Count = 0 Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"SiteFilters"}, Utils.GetResource("PleaseSelectSite")))
        End If
        ' A transaction type filter is one whose TransactionType has a value; the Filter_ID is not
        ' checked here.
        If Not Filters.Any(Function(x) x.TransactionType.HasValue) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Filters"}, Utils.GetDataValidationResource("OneTransactionFilter")))
        End If

        Return validationErrors.Count = countBefore
    End Function

#End Region

#Region "Running"

    ''' <summary>
    ''' The report's data: the transactions of the period that pass its filters. headless is the
    ''' background agent's run, which has no signed-in user to check for CanRunReports.
    ''' </summary>
    Private Function GetData(ByVal headless As Boolean, ByRef reportSettings As String) As DataSet
        ' An interactive run checks the current thread principal for the role; a headless run
        ' skips the check.
        If Not headless AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports") Then Throw New SecurityException()

        Dim validationErrors As New List(Of ValvivioValidationError)
        ' The report is validated on every run, so a report without a site or a transaction type
        ' never reaches the query.
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)

        Dim transactionTypes As List(Of Enums.TransactionType) =
            (From filter In Filters Where filter.TransactionType.HasValue Select CType(filter.TransactionType.Value, Enums.TransactionType)).ToList()

        ' Each list is empty when the report has no filters of that kind. The device IDs are
        ' passed once as a combined list and again per kind. MakeReport shows reportSettings after
        ' this call, so it takes whatever text the query call leaves in it.
        Dim data As DataSet = DAL.CreateReport.Transactions(
            IDsOf(Enums.ReportFilterType.Site), FromDate, ToDate, transactionTypes, IDsOf(Enums.ReportFilterType.TimeZone),
            IDsOf(Enums.ReportFilterType.Person), IDsOf(Enums.ReportFilterType.Credential),
            IDsOf(Enums.ReportFilterType.Panel, Enums.ReportFilterType.Door, Enums.ReportFilterType.Reader, Enums.ReportFilterType.AuxiliaryOutput,
                  Enums.ReportFilterType.Input, Enums.ReportFilterType.IOCB, Enums.ReportFilterType.Floor, Enums.ReportFilterType.Partition,
                  Enums.ReportFilterType.Zone, Enums.ReportFilterType.Area, Enums.ReportFilterType.EPlexDoor),
            IDsOf(Enums.ReportFilterType.Panel), IDsOf(Enums.ReportFilterType.Door), IDsOf(Enums.ReportFilterType.Reader),
            IDsOf(Enums.ReportFilterType.AuxiliaryOutput), IDsOf(Enums.ReportFilterType.Input), IDsOf(Enums.ReportFilterType.IOCB),
            IDsOf(Enums.ReportFilterType.Floor), IDsOf(Enums.ReportFilterType.Partition), IDsOf(Enums.ReportFilterType.Zone),
            IDsOf(Enums.ReportFilterType.Area), IDsOf(Enums.ReportFilterType.CommonOptionalField),
            IncludeGraph, IncludeReportSettings, PrintMiddleName, reportSettings, IncludeCategory, SelectedTimeOnly)

        ' A Nothing result is treated as a lost database connection.
        If data Is Nothing Then Throw New ValvivioDatabaseConnectionLostException()
        Return data
    End Function

    ''' <summary>
    ''' The report laid out for the viewer: a line for each event under the column labels, the
    ''' optional fields the table holds, and the counts per transaction type in the graph.
    ''' </summary>
    Public Function MakeReport(Optional ByVal headless As Boolean = False) As TransactionReportGenerator
        Dim reportSettings As String = String.Empty
        Dim report As New TransactionReportGenerator
        ' GetData throws on a missing role, a validation failure or a lost connection, so no
        ' generator is returned in those cases.
        Dim data As DataSet = GetData(headless, reportSettings)
        Dim transactions As DataTable = data.Tables("Transactions")
        report.DataSource = transactions
        ' The counts come only with the graph ticked and events found.
        If data.Tables.Contains("TransactionCounter") Then
            ' The counter table feeds the graph, which stays hidden when the query returns no such
            ' table.
            report.Graph1.DataSource = data.Tables("TransactionCounter")
            report.Graph1.Visible = True
        End If
        For Each header As Telerik.Reporting.TextBox In {report.SiteHeader, report.ACUHeader, report.PersonHeader, report.CredentialHeader}
            header.Visible = True
        Next
        ' The optional field boxes are shown only when the query's table includes those columns.
        report.OptionalField1TextBox.Visible = transactions.Columns.Contains("OptionalField1")
        report.OptionalField2TextBox.Visible = transactions.Columns.Contains("OptionalField2")
        report.ReportSettingsHeader.Visible = IncludeReportSettings
        report.ReportSettings.Visible = IncludeReportSettings
        ' Set even when hidden, so the value is always the text GetData produced.
        report.ReportSettings.Value = reportSettings
        Return report
    End Function

    ''' <summary>
    ''' The report's rows as one table; Nothing when no transaction passes the filters.
    ''' </summary>
    Public Function MakeCsvReport(ByVal headless As Boolean) As DataTable
        Dim reportSettings As String = String.Empty
        Dim data As DataSet = GetData(headless, reportSettings)
        ' Takes the last table of the set rather than looking one up by name.
        Dim transactions As DataTable = data.Tables(data.Tables.Count - 1)
        ' Nothing, not an empty table, marks a run with no rows; RunCsvReport then returns an
        ' empty stream.
        If transactions.Rows.Count = 0 Then Return Nothing
        Return transactions
    End Function

    ''' <summary>
    ''' The report as CSV (a header line, then one quoted line per transaction), positioned at 0.
    ''' </summary>
    Public Function RunCsvReport(ByVal headless As Boolean) As MemoryStream
        Dim stream As New MemoryStream()
        Dim transactions As DataTable = MakeCsvReport(headless)
        ' The writer is flushed but not disposed, since disposing it would also close the stream
        ' returned to the caller.
        Dim writer As New StreamWriter(stream, Encoding.UTF8)

        If transactions IsNot Nothing Then
            ' The header line quotes the column names the same way as the values, in table column
            ' order.
            writer.WriteLine(String.Join(",", transactions.Columns.Cast(Of DataColumn)().Select(Function(x) Quote(x.ColumnName))))
            For Each row As DataRow In transactions.Rows
                ' Convert.ToString turns a DBNull cell into an empty string, so every cell is
                ' quoted text; a row holding 5 and DBNull writes "5","".
                writer.WriteLine(String.Join(",", row.ItemArray.Select(Function(x) Quote(Convert.ToString(x)))))
            Next
        End If

        writer.Flush()
        ' Rewound so the caller reads from the first byte.
        stream.Position = 0
        Return stream
    End Function

    ''' <summary>
    ''' The report rendered as PDF, positioned at 0.
    ''' </summary>
    Public Function RunPDFReport(ByVal headless As Boolean) As MemoryStream
        Dim source As New Telerik.Reporting.InstanceReportSource()
        source.ReportDocument = MakeReport(headless)

        ' The PDF is rendered fully in memory by the Telerik processor; the bytes then back the
        ' returned stream.
        Dim result As Telerik.Reporting.Processing.RenderingResult = New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", source, Nothing)
        Dim stream As New MemoryStream(result.DocumentBytes)
        stream.Position = 0
        Return stream
    End Function

    Private Shared Function Quote(ByVal value As String) As String
        ' CSV quoting: inner quotes are doubled and the whole value wrapped, so He said "hi"
        ' becomes "He said ""hi""".
        Return """" & value.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' The stored report with this ID, loaded first; Nothing when there is none.
    ''' </summary>
    Public Shared Function GetReport(ByVal reportID As Guid) As TransactionReport
        ' Loads the stored reports into the shared table before looking up the row by ID.
        DAL.TransactionReports.Populate()
        Dim row As DataRow = DAL.TransactionReports.Find(reportID)
        ' A row marked deleted but not yet saved is treated as absent.
        If row Is Nothing OrElse row.RowState = DataRowState.Deleted Then Return Nothing
        Return New TransactionReport(row)
    End Function

    ''' <summary>
    ''' True when scheduled tasks run the report; their names are added to taskNames, one a line.
    ''' </summary>
    Public Function IsScheduled(ByVal taskNames As StringBuilder) As Boolean
        ' A report never saved cannot be named by a task, so no query is made.
        If IsNew Then Return False
        Dim names As List(Of String) = DAL.TransactionReports.GetScheduledTaskNames(ID)
        For Each name As String In names
            taskNames.AppendLine(name)
        Next
        ' The names are appended before the result is known, so taskNames may receive lines even
        ' when the caller only needs the Boolean.
        Return names.Count > 0
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the report and its filters; needs the CanRunReports role.
    ''' </summary>
    Public Sub Save()
        If Not Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports") Then Throw New SecurityException()

        Dim validationErrors As New List(Of ValvivioValidationError)
        ' Validation runs before the connection check, so invalid data always raises an exception.
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)
        ' With no reachable database, Save returns without writing and without an exception; the
        ' changes stay pending.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        ' PreSave runs before the connection opens.
        PreSave()
        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    ' The report row and all its filter changes go through one transaction, so
                    ' they commit or roll back together.
                    Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    ' A concurrency clash is rolled back and surfaced as the application's own
                    ' exception type; other exceptions leave the using blocks, which dispose the
                    ' transaction.
                    Throw New ValvivioConcurrencyException()
                End Try
            End Using
        End Using

        ' Reached only after a commit; the early returns above skip it, so the rows keep their
        ' pending state.
        AcceptChanges()
    End Sub

    ''' <summary>
    ''' The report row and its filters; a deleted report takes its filters with it.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        ' A detached row was never added to the table, so there is nothing to write.
        If _row.RowState = DataRowState.Detached Then Return

        If _row.RowState = DataRowState.Deleted Then
            ' Filter rows go first by report ID before the report row itself is deleted; the order
            ' is reversed for a live report below.
            DAL.TransactionReportFilter.Delete(ID, transaction)
            DAL.TransactionReports.Save(_row, transaction)
            Return
        End If

        DAL.TransactionReports.Save(_row, transaction)
        ' Pending deletions and the loaded filters are written alike; a filter with no change is
        ' skipped. An unloaded collection adds nothing.
        For Each filter As TransactionReportFilter In _deletedFilters.Concat(If(_filters, Enumerable.Empty(Of TransactionReportFilter)()))
            If filter.WasModified Then filter.Save(transaction)
        Next
    End Sub

    Friend Overrides Sub AcceptChanges()
        ' For a deleted report the collection is dropped first, so only the pending deletions are
        ' accepted in the loop below and the next Filters read reloads from the table.
        If _row.RowState = DataRowState.Deleted Then _filters = Nothing
        For Each filter As TransactionReportFilter In _deletedFilters.Concat(If(_filters, Enumerable.Empty(Of TransactionReportFilter)()))
            filter.AcceptChanges()
        Next
        ' Cleared so the same deletions are not written again by the next save.
        _deletedFilters.Clear()
        MyBase.AcceptChanges()
    End Sub

    Public Overrides Sub RejectChanges()
        ' Filters both removed and still listed roll back their rows.
        For Each filter As TransactionReportFilter In _deletedFilters.Concat(If(_filters, Enumerable.Empty(Of TransactionReportFilter)()))
            filter.RejectChanges()
        Next
        _deletedFilters.Clear()
        If _filters IsNot Nothing Then
            ' Unsubscribed before the collection is dropped, so the old collection can no longer
            ' raise changes into this report; the next Filters read rebuilds it from the table.
            RemoveHandler _filters.CollectionChanged, AddressOf FiltersChanged
            _filters = Nothing
        End If
        MyBase.RejectChanges()
        ' Called after the base rollback so listeners read the restored values.
        RaisePropertyChangedEvents()
    End Sub

#End Region

    Private Function Flag(ByVal column As String) As Boolean
        ' DBNull reads as False, so a row missing a flag value behaves as an unticked option.
        Return Not IsDBNull(_row(column)) AndAlso CBool(_row(column))
    End Function

    Private Sub SetFlag(ByVal column As String, ByVal value As Boolean)
        ' The old value is read through Flag, so a DBNull column is recorded as False.
        _propertyHistory.Add(column, Flag(column), Me, False, "", True, Nothing)
        _row(column) = value
        OnPropertyChanged(New PropertyChangedEventArgs(column))
    End Sub

    Public Overrides Function ToString() As String
        ' Can be Nothing while the report has no name.
        Return Name
    End Function

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        ' Name and the dates are announced again on top of whatever the base class raises.
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(FromDateEventArgs)
        OnPropertyChanged(ToDateEventArgs)
    End Sub

End Class
