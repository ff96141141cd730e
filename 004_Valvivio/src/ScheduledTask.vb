Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' A job the agent runs on chosen weekdays at a time of day: a database backup (with its clean-up
''' and purges) or a transaction report mailed to an address. The agent's run record is kept in
''' ScheduledTaskLastRun.
''' </summary>
Public Class ScheduledTask
    Inherits UniqueBase

    ''' <summary>
    ''' True after any setter, the new-task constructor or Delete; Save writes nothing while it is
    ''' False. AcceptChanges and RejectChanges clear it.
    ''' </summary>
    Protected _wasModified As Boolean

    ''' <summary>
    ''' The audit record written by the last Save(transaction) and not yet accepted. It is accepted
    ''' or rejected together with the task, and a later save replaces it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly RunTimeEventArgs As New PropertyChangedEventArgs("RunTime")
    Protected Shared ReadOnly RunDaysEventArgs As New PropertyChangedEventArgs("RunDays")
    Protected Shared ReadOnly EmailEventArgs As New PropertyChangedEventArgs("Email")
    Protected Shared ReadOnly TransactionReportIDEventArgs As New PropertyChangedEventArgs("TransactionReportID")
    Protected Shared ReadOnly ReportFormatEventArgs As New PropertyChangedEventArgs("ReportFormat")
    Protected Shared ReadOnly DeleteDaysEventArgs As New PropertyChangedEventArgs("DeleteDays")
    Protected Shared ReadOnly PurgeEventsDaysEventArgs As New PropertyChangedEventArgs("PurgeEventsDays")
    Protected Shared ReadOnly PurgeLogsDaysEventArgs As New PropertyChangedEventArgs("PurgeLogsDays")
    Protected Shared ReadOnly PurgeVisitsDaysEventArgs As New PropertyChangedEventArgs("PurgeVisitsDays")
    Protected Shared ReadOnly CompressDatabaseEventArgs As New PropertyChangedEventArgs("CompressDatabase")

#Region "Constructors"

    ''' <summary>
    ''' Wraps a loaded row; _wasModified stays False, so an untouched task is not written again.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>
    ''' A new task of the given type, run every day at 02:00, with no clean-up or purges.
    ''' </summary>
    Friend Sub New(ByVal type As ScheduleType)
        ' Creates a new row and fills every column the getters would otherwise default.
        MyBase.New(DAL.ScheduledTask.Create())
        _row("Type") = type
        _row("Name") = Utils.GetEnumResource(type.ToString)
        ' RunTime is stored as minutes since midnight: 2 hours become 120.
        _row("RunTime") = CInt(New TimeSpan(2, 0, 0).TotalMinutes)
        ' AllDays is &H7F, the seven low bits, so every weekday from Sunday to Saturday is
        ' selected.
        _row("RunDays") = AllDays
        _row("ReportFormat") = ReportFormat.pdf
        _row("DeleteDays") = 0
        _row("PurgeEventsDays") = DateRange.Disabled
        _row("PurgeLogsDays") = DateRange.Disabled
        _row("PurgeVisitsDays") = DateRange.Disabled
        _row("CompressDatabase") = False
        ' Marks the new task modified, so its first Save writes it even if nothing else is set.
        _wasModified = True
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' RunDays holds one bit per weekday, Sunday the lowest (1 &lt;&lt; DayOfWeek).
    ''' </summary>
    Friend Const AllDays As Integer = &H7F

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name() As String
        Get
            ' Unlike Email, an unset name reads as an empty string, not Nothing.
            Return If(IsDBNull(_row("Name")), String.Empty, CStr(_row("Name")))
        End Get
        Set(ByVal value As String)
            SetValue("Name", Name, value, NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Set only by the new-task constructor and read straight from the row; with no setter it never
    ''' enters the property history.
    ''' </summary>
    Public ReadOnly Property Type() As ScheduleType
        Get
            Return CType(_row("Type"), ScheduleType)
        End Get
    End Property

    ''' <summary>
    ''' The time of day the task runs, to the minute.
    ''' </summary>
    Public Property RunTime() As TimeSpan
        Get
            ' Stored minutes become a TimeSpan: 90 reads as 01:30, and DBNull reads as midnight.
            Return TimeSpan.FromMinutes(If(IsDBNull(_row("RunTime")), 0, CInt(_row("RunTime"))))
        End Get
        Set(ByVal value As TimeSpan)
            ' Floor drops seconds, and Mod wraps past one day. For example, 25:30:40 is 1530.67
            ' minutes, floored to 1530; 1530 Mod 1440 is 90, stored as 01:30.
            SetValue("RunTime", RunTime, CInt(Math.Floor(value.TotalMinutes)) Mod (24 * 60), RunTimeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The weekdays the task runs on, one bit per day (see RunsOn).
    ''' </summary>
    Public Property RunDays() As Integer
        Get
            ' An unset column reads as 0, which Validate rejects as no day selected.
            Return If(IsDBNull(_row("RunDays")), 0, CInt(_row("RunDays")))
        End Get
        Set(ByVal value As Integer)
            ' Only the seven weekday bits are kept. For example, 130 (&H82) becomes 2, Monday
            ' only.
            SetValue("RunDays", RunDays, value And AllDays, RunDaysEventArgs)
        End Set
    End Property

    Public Function RunsOn(ByVal day As DayOfWeek) As Boolean
        ' DayOfWeek runs from Sunday = 0 to Saturday = 6, so Wednesday tests bit 8. With RunDays =
        ' 10 (Monday and Wednesday), 10 And 8 is nonzero, giving True.
        Return (RunDays And (1 << CInt(day))) <> 0
    End Function

    ''' <summary>
    ''' Goes through the RunDays setter, so each change is recorded in the history and raises
    ''' PropertyChanged. For example, clearing Monday from 127 gives 127 And Not 2 = 125.
    ''' </summary>
    Public Sub SetRunsOn(ByVal day As DayOfWeek, ByVal runs As Boolean)
        If runs Then
            RunDays = RunDays Or (1 << CInt(day))
        Else
            RunDays = RunDays And Not (1 << CInt(day))
        End If
    End Sub

    ''' <summary>
    ''' Where the confirmation (backup) or the report goes; several addresses are separated by
    ''' commas or semicolons.
    ''' </summary>
    Public Property Email() As String
        Get
            ' An unset column reads as Nothing.
            Return If(IsDBNull(_row("Email")), Nothing, CStr(_row("Email")))
        End Get
        Set(ByVal value As String)
            ' The check throws at once, before the history or the row is touched. Nothing and an
            ' empty string skip it and are stored as DBNull, so both read back as Nothing.
            If Not String.IsNullOrEmpty(value) AndAlso Not Utils.ValidateEmailAddresses(value) Then Throw New ValidationException(Utils.GetDataValidationResource("DataTypeEmail"))
            SetValue("Email", Email, If(String.IsNullOrEmpty(value), CObj(DBNull.Value), value), EmailEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The transaction report a report task mails.
    ''' </summary>
    Public Property TransactionReportID() As Guid
        Get
            ' DBNull reads as Guid.Empty, and the setter stores Guid.Empty as DBNull, so the two
            ' match on a round trip.
            Return If(IsDBNull(_row("TransactionReport_ID")), Guid.Empty, CType(_row("TransactionReport_ID"), Guid))
        End Get
        Set(ByVal value As Guid)
            SetValue("TransactionReport_ID", TransactionReportID, If(value = Guid.Empty, CObj(DBNull.Value), value), TransactionReportIDEventArgs)
        End Set
    End Property

    Public Property ReportFormat() As ReportFormat
        Get
            ' An unset column reads as pdf, the same default the new-task constructor writes.
            Return If(IsDBNull(_row("ReportFormat")), ReportFormat.pdf, CType(_row("ReportFormat"), ReportFormat))
        End Get
        Set(ByVal value As ReportFormat)
            SetValue("ReportFormat", ReportFormat, value, ReportFormatEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Backup files older than this many days are deleted after each scheduled backup; 0 keeps
    ''' them all.
    ''' </summary>
    Public Property DeleteDays() As Integer
        Get
            ' An unset column reads as 0, which keeps every backup.
            Return If(IsDBNull(_row("DeleteDays")), 0, CInt(_row("DeleteDays")))
        End Get
        Set(ByVal value As Integer)
            SetValue("DeleteDays", DeleteDays, value, DeleteDaysEventArgs)
        End Set
    End Property

    Public Property PurgeEventsDays() As DateRange
        Get
            ' An unset column reads as Disabled, matching the constructor's default; the two other
            ' purge properties behave the same.
            Return If(IsDBNull(_row("PurgeEventsDays")), DateRange.Disabled, CType(_row("PurgeEventsDays"), DateRange))
        End Get
        Set(ByVal value As DateRange)
            SetValue("PurgeEventsDays", PurgeEventsDays, value, PurgeEventsDaysEventArgs)
        End Set
    End Property

    Public Property PurgeLogsDays() As DateRange
        Get
            Return If(IsDBNull(_row("PurgeLogsDays")), DateRange.Disabled, CType(_row("PurgeLogsDays"), DateRange))
        End Get
        Set(ByVal value As DateRange)
            SetValue("PurgeLogsDays", PurgeLogsDays, value, PurgeLogsDaysEventArgs)
        End Set
    End Property

    Public Property PurgeVisitsDays() As DateRange
        Get
            Return If(IsDBNull(_row("PurgeVisitsDays")), DateRange.Disabled, CType(_row("PurgeVisitsDays"), DateRange))
        End Get
        Set(ByVal value As DateRange)
            SetValue("PurgeVisitsDays", PurgeVisitsDays, value, PurgeVisitsDaysEventArgs)
        End Set
    End Property

    Public Property CompressDatabase() As Boolean
        Get
            ' AndAlso stops before CBool on DBNull, so an unset column reads as False.
            Return Not IsDBNull(_row("CompressDatabase")) AndAlso CBool(_row("CompressDatabase"))
        End Get
        Set(ByVal value As Boolean)
            SetValue("CompressDatabase", CompressDatabase, value, CompressDatabaseEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The task's own flag replaces the base rule for WasModified, so only setters, the constructor
    ''' and Delete make it True.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Records the old value and writes the new one to the column.
    ''' </summary>
    Private Sub SetValue(ByVal column As String, ByVal oldValue As Object, ByVal value As Object, ByVal e As PropertyChangedEventArgs)
        ' The history is keyed by property name, not by column. TransactionReportID is logged
        ' under that name although its column is TransactionReport_ID. Callers pass the old value
        ' read before the write.
        _propertyHistory.Add(e.PropertyName, oldValue, Me, False, "", True, Nothing)
        _row(column) = value
        OnPropertyChanged(e)
        _wasModified = True
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' The result is whether the whole list is empty, so errors the caller already put in the list
    ''' also make it False. A list given as Nothing is replaced locally, and the caller then sees
    ''' only the Boolean.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        ' A deleted task is not checked; only the errors already in the list decide the result.
        If _row.RowState = DataRowState.Deleted Then Return validationErrors.Count = 0

        ' The base adds its own errors to the list. Its return value is ignored because the count
        ' below decides.
        MyBase.Validate(validationErrors)
        ' A task with no weekday would never run, so it is reported against RunDays.
        If RunDays = 0 Then
            validationErrors.Add(New ValvivioValidationError(Me, {"RunDays"}, Utils.GetResource("PleaseSelectDayForScheduledTask")))
        End If
        Return validationErrors.Count = 0
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the task in a transaction of its own. Throws ValvivioValidationException for an
    ''' invalid task, ValvivioConcurrencyException when it was changed elsewhere meanwhile and
    ''' ValvivioDatabaseConnectionLostException when the database cannot be reached.
    ''' </summary>
    Public Sub Save()
        ' The reachability check comes before the modified check, so even an unchanged task throws
        ' while the database is unreachable.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Throw New ValvivioDatabaseConnectionLostException
        If Not _wasModified Then Exit Sub

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            ' A failed open throws instead of returning silently, so callers always learn the task
            ' was not written.
            If Not DAL.Common.OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    ' The inner Save validates, writes the row and its audit record, but neither
                    ' commits nor accepts.
                    Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch
                    ' Any other failure is rolled back and rethrown as it is.
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' Accepted only after the commit. After a failure the task stays modified and its audit
        ' record stays pending, which the next save replaces.
        AcceptChanges()
    End Sub

    ''' <summary>
    ''' Writes within a caller's transaction and leaves committing and AcceptChanges to that caller.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If Not _wasModified Then Exit Sub

        Dim transactionType As SystemTransactionType
        ' A new task's row may still be Detached as well as Added; both count as Created.
        If _row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        ' A deleted task skips validation and PreSave; only the removal is written.
        If _row.RowState <> DataRowState.Deleted Then
            ' The shared list is cleared first, because Validate counts every entry in it and
            ' errors from an earlier try would otherwise block this save.
            If _validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)
            _validationErrors.Clear()
            If Not Validate(_validationErrors) Then Throw New ValvivioValidationException(_validationErrors)
            PreSave()
        End If

        DAL.ScheduledTask.Save(_row, transaction)

        ' An audit record from an earlier save that was never accepted, such as one whose
        ' transaction rolled back, is rejected first, so at most one stays pending.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Nothing)
        ' Written in the same transaction as the task, so the two commit or roll back together.
        _savedSystemTransaction.Save(transaction)
    End Sub

    ''' <summary>
    ''' Sets the flag so the following Save writes the removal; ScheduledTaskList.RemoveItem calls
    ''' Delete and then Save.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        MyBase.Delete()
        _wasModified = True
    End Sub

    ''' <summary>
    ''' Runs after a commit: the audit record is accepted with the row and the flag is cleared.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Restores the row, drops the pending audit record, then raises every event so bound views
    ''' show the restored values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Raises all eleven property events after the base ones.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        For Each e As PropertyChangedEventArgs In {NameEventArgs, RunTimeEventArgs, RunDaysEventArgs, EmailEventArgs, TransactionReportIDEventArgs, ReportFormatEventArgs,
                                                  DeleteDaysEventArgs, PurgeEventsDaysEventArgs, PurgeLogsDaysEventArgs, PurgeVisitsDaysEventArgs, CompressDatabaseEventArgs}
            OnPropertyChanged(e)
        Next
    End Sub

    ''' <summary>
    ''' Reading a column of a deleted DataRow without naming a version throws, which is why the
    ''' Original version is read in that case.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' A deleted task, logged as it is deleted, is named as it was loaded.
        Return If(_row.RowState = DataRowState.Deleted, _row("Name", DataRowVersion.Original).ToString, Name)
    End Function

#End Region

End Class
