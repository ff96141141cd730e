' Wraps one data row describing a per-site alarm watch and exposes its columns as validated,
' change-notifying properties. Each setter validates through data annotations, records the old
' value in the property history, writes the row and raises PropertyChanged. Panel and Input are
' resolved lazily from their stored IDs: Panel against the parent site's panels, Input against the
' resolved panel's inputs. The public Save validates, opens a connection and transaction, and
' calls Save(transaction), which writes readers, the row and an audit record built from the
' history; on success it accepts changes and refreshes. Refresh sets _inRefreshMode so that
' reloading readers does not mark the object as modified.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Linq.Expressions
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.Security
Imports System.ServiceProcess

Public Class AlarmWatch
    Inherits UniqueBase

#Region "Event Argument Objects"

    ''' <summary>
    ''' Created once and shared, then reused by every setter and by RaisePropertyChangedEvents; each
    ''' name must match its property name exactly or bound listeners will not react.
    ''' </summary>
    Protected Shared ReadOnly DelayEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Delay")
    Protected Shared ReadOnly EmailEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Email")
    Protected Shared ReadOnly DirectionEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Direction")
    Protected Shared ReadOnly ActiveOnlyEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("ActiveOnly")
    Protected Shared ReadOnly PanelEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Panel")
    Protected Shared ReadOnly InputEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Input")
    Protected Shared ReadOnly NotUsedReaderEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("NotUsedReader")
    Protected Shared ReadOnly IncludeReportSettingsEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("IncludeReportSettings")
#End Region

    ''' <summary>
    ''' Stays Nothing until Readers is first read, so Save, AcceptChanges, Refresh and RejectChanges
    ''' skip reader work for objects whose readers were never touched.
    ''' </summary>
    Private _readers As ReaderList
    ''' <summary>
    ''' Cached result of the Panel lookup; the getter drops it whenever Panel_ID is DBNull.
    ''' </summary>
    Private _panel As ACU
    Private _input As Input
    ''' <summary>
    ''' Audit record written inside the last transaction; it is kept until AcceptChanges accepts it,
    ''' or until a later save or RejectChanges rejects it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Private _wasModified As Boolean
    ''' <summary>
    ''' True only while Refresh runs, so collection changes caused by reloading are not counted as
    ''' user edits.
    ''' </summary>
    Private _inRefreshMode As Boolean

    'parent
    Private Parent As Site

    ''' <summary>
    ''' Each context is built once for this instance and names a single member, so
    ''' Validator.ValidateProperty checks only that property's attributes.
    ''' </summary>
    Private DirectionValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Direction"}
    Private EmailValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}
    Private DelayValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Delay"}
    Private ActiveOnlyValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ActiveOnly"}
    Private PanelValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Panel"}
    Private InputValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Input"}
    Private NotUsedReaderValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "NotUsedReader"}
    Private IncludeReportSettingsValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IncludeReportSettings"}

#Region "Properties"

    ''' <summary>
    ''' Range is inclusive, so 0 through 10 pass; for example 11 makes ValidateProperty throw before
    ''' history or row are touched.
    ''' </summary>
    <Range(0, 10, ErrorMessageResourceName:="SelectValidDelay", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Required(ErrorMessageResourceName:="RequiredDelay", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Delay() As Integer
        Get
            ' A deleted row's current values cannot be read in ADO.NET, so a deleted watch reports
            ' 0 instead.
            Return If(_row.RowState <> DataRowState.Deleted, _row.Item("Delay"), 0)
        End Get
        Set(ByVal value As Integer)

            ' Validation runs first, so a rejected value leaves both the history and the row
            ' unchanged.
            Validator.ValidateProperty(value, DelayValidationContext)
            ' The old value is read through the getter before the row is overwritten; reversing
            ' these two steps would record the new value as the old one.
            _propertyHistory.Add("Delay", Delay, Me, False, "Delay", True, Nothing)

            _row.Item("Delay") = value

            OnPropertyChanged(DelayEventArgs)
        End Set
    End Property

    Public Property Email() As String
        Get
            ' A DBNull column is surfaced as Nothing, so callers never see DBNull.
            Return If(TypeOf _row.Item("Email") Is System.DBNull, Nothing, _row.Item("Email"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, EmailValidationContext)
            ' A blank address is accepted only while no panel is set; with a panel it throws, so a
            ' panel must be cleared before its email can be cleared.
            If String.IsNullOrWhiteSpace(value) OrElse value Is Nothing Then

                If Panel Is Nothing Then
                    _propertyHistory.Add("Email", Email, Me, False, "", True, Nothing)
                    _row.Item("Email") = DBNull.Value
                Else
                    Throw New ValidationException(Utils.GetResource("ProvideValidEmails"))
                End If
            Else
                ' A non-blank value is checked as a whole by Utils.ValidateEmailAddresses; a false
                ' result throws before history or row change.
                If Not Utils.ValidateEmailAddresses(value) Then
                    Throw New ValidationException(Utils.GetResource("ProvideValidEmails"))
                End If
                _propertyHistory.Add("Email", Email, Me, False, "", True, Nothing)
                _row.Item("Email") = value
            End If


            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredDirection", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Direction() As Enums.AlarmWatchDirection
        Get
            ' A deleted row reports All, because its stored value can no longer be read.
            If _row.RowState <> DataRowState.Deleted AndAlso _row IsNot Nothing Then
                ' The stored integer is converted to the enum on return.
                Return CType(_row.Item("Direction"), Integer)
            Else
                Return Enums.AlarmWatchDirection.All
            End If
        End Get
        Set(ByVal value As Enums.AlarmWatchDirection)
            Validator.ValidateProperty(value, DirectionValidationContext)
            _propertyHistory.Add("Direction", Direction, Me, False, "", True, Nothing)

            _row.Item("Direction") = value

            OnPropertyChanged(DirectionEventArgs)
        End Set
    End Property

    Public Property ActiveOnly() As Boolean
        Get
            Return _row.Item("ActiveOnly")
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, ActiveOnlyValidationContext)
            _propertyHistory.Add("ActiveOnly", ActiveOnly, Me, False, "Active People Only", True, Nothing)

            _row.Item("ActiveOnly") = value

            OnPropertyChanged(ActiveOnlyEventArgs)
        End Set
    End Property

    Public Property NotUsedReader() As Boolean
        Get
            Return _row.Item("NotUsedReader")
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, NotUsedReaderValidationContext)
            _propertyHistory.Add("NotUsedReader", NotUsedReader, Me, False, "Have Not Used Readers", True, Nothing)

            _row.Item("NotUsedReader") = value

            OnPropertyChanged(NotUsedReaderEventArgs)
        End Set
    End Property

    Public Property IncludeReportSettings() As Boolean
        Get
            Return _row.Item("IncludeReportSettings")
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, IncludeReportSettingsValidationContext)
            _propertyHistory.Add("IncludeReportSettings", IncludeReportSettings, Me, False, "Include Report Settings", True, Nothing)

            _row.Item("IncludeReportSettings") = value

            OnPropertyChanged(IncludeReportSettingsEventArgs)
        End Set
    End Property

    Public Property Panel() As ACU
        Get
            ' Looks the panel up only when the cache is empty, Panel_ID is set and the site has a
            ' panel list; IDs are compared with Equals against the raw column value, and a miss
            ' leaves the cache Nothing so the next read retries.
            If _panel Is Nothing AndAlso Not IsDBNull(_row.Item("Panel_ID")) AndAlso Parent.Panels IsNot Nothing Then
                _panel = CType(Parent.Panels.ToList().Find(Function(a) Equals(a.ID, _row.Item("Panel_ID"))), ACU)
            End If
            ' When the column is DBNull the cache is discarded, so a row reset to null is not
            ' hidden by an earlier cached panel.
            If IsDBNull(_row.Item("Panel_ID")) Then
                _panel = Nothing
            End If
            Return _panel
        End Get
        Set(ByVal Value As ACU)
            ' Assigning a different panel keeps the current Input; only assigning Nothing clears
            ' it.
            If Value IsNot Nothing Then
                Validator.ValidateProperty(Value, PanelValidationContext)
                _propertyHistory.Add("Panel", Panel, Me, False, "", True, Nothing)
                _row.Item("Panel_ID") = Value.ID

                _panel = Value
            Else
                _propertyHistory.Add("Panel", Panel, Me, False, "", True, Nothing)
                _row.Item("Panel_ID") = DBNull.Value
                ' Clearing goes through the Input setter, so Input gets its own history entry and
                ' its PropertyChanged event is raised before Panel's.
                Input = Nothing
            End If

            OnPropertyChanged(PanelEventArgs)
        End Set
    End Property

    Public Property Input() As Input
        Get
            ' The input is found only among the current Panel's inputs, so it stays Nothing
            ' whenever the panel cannot be resolved.
            If _input Is Nothing AndAlso Not IsDBNull(_row.Item("Input_ID")) AndAlso Panel IsNot Nothing AndAlso Panel.Inputs IsNot Nothing Then
                _input = Panel.Inputs.ToList().Find(Function(i) Equals(i.ID, _row.Item("Input_ID")))
            End If
            If IsDBNull(_row.Item("Input_ID")) Then
                _input = Nothing
            End If
            Return _input
        End Get
        Set(ByVal Value As Input)
            If Value IsNot Nothing Then
                Validator.ValidateProperty(Value, InputValidationContext)
                _propertyHistory.Add("Input", Input, Me, False, "", True, Nothing)
                _row.Item("Input_ID") = Value.ID

                _input = Value
            Else
                _propertyHistory.Add("Input", Input, Me, False, "", True, Nothing)
                _row.Item("Input_ID") = DBNull.Value
            End If

            OnPropertyChanged(InputEventArgs)
        End Set
    End Property

    Public ReadOnly Property Readers() As ReaderList
        Get
            ' The list is created at most once, for the parent site, and its CollectionChanged
            ' handler marks this object modified; a deleted row with no list yet returns Nothing.
            If _row.RowState <> DataRowState.Deleted AndAlso _readers Is Nothing Then

                _readers = New ReaderList(Parent)

                AddHandler _readers.CollectionChanged, AddressOf ChildCollectionChangedHandler


            End If

            Return _readers
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Returns the error text for one property name, with an empty string meaning valid; names
    ''' outside the six listed go to the base class.
    ''' </summary>
    Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty


            'Run validation attributes
            Select Case propertyName
                Case "Delay", "Email", "Direction", "ActiveOnly", "Panel", "Input"
                    Try
                        Dim validationResults As List(Of ValidationResult) = New List(Of ValidationResult)
                        ' A fresh context is built for each call instead of the shared per-member
                        ' fields.
                        Dim ctx As ValidationContext = New ValidationContext(Me, Nothing, Nothing)
                        ctx.MemberName = propertyName

                        ' CallByName reads the value late-bound by name, so each name in the Case
                        ' list must match a property name exactly.
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), ctx, validationResults)
                        ' Several messages are joined with a newline after each one.
                        If validationResults.Count > 0 Then
                            Dim sb As StringBuilder = New StringBuilder()
                            For Each vr As ValidationResult In validationResults
                                sb.AppendLine(vr.ErrorMessage)
                            Next
                            result = sb.ToString
                        End If

                    Catch e As ArgumentException
                        'Ignore if attribute null
                    End Try

                    ' Attribute errors take precedence, so the cross-field rules below run only
                    ' when the attributes pass.
                    If Not String.IsNullOrEmpty(result) Then
                        Return result
                    End If

                    Select Case propertyName
                        Case "Input"
                            ' An input is required once a panel is chosen. This reads the stored
                            ' Panel_ID and Input_ID, not the cached fields.
                            If Not IsDBNull(_row.Item("Panel_ID")) AndAlso IsDBNull(_row.Item("Input_ID")) Then
                                result = Utils.GetResource("RequiredInput")
                            End If
                        Case "Email"
                            ' With a panel set and no email, the ProvideValidEmails message is
                            ' returned, matching the rule the Email setter enforces.
                            If Panel IsNot Nothing And Email = Nothing Then
                                result = Utils.GetResource("ProvideValidEmails")
                            End If
                    End Select
                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' In this class only the reader-collection handler sets this flag; property setters record
    ''' history but leave it unchanged.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property


    'Constructor required when 
    'when instantiating the row from an already existing datarow
    Protected Friend Sub New(ByVal row As DataRow, ByVal site As Site)
        ' Wraps an existing row; Parent supplies the panel list and the site ID used in later
        ' lookups and saves.
        MyBase.New(row, site)
        Parent = site
    End Sub
    Protected Friend Sub New(ByVal site As Site)
        ' A new row is created for the site; Direction is stored as 0, ActiveOnly defaults to on,
        ' and Delay, NotUsedReader and IncludeReportSettings default to off.
        MyBase.New(DAL.AlarmWatch.Create(site.ID))
        Parent = site
        _row.Item("Delay") = 0
        _row.Item("Direction") = 0
        _row.Item("ActiveOnly") = 1
        _row.Item("NotUsedReader") = 0
        _row.Item("IncludeReportSettings") = 0
    End Sub

    Public Overloads Sub Save()
        Dim success As Boolean = False

        ' The existing error list is reused when present, so references callers already hold see
        ' the new results.
        If _validationErrors IsNot Nothing Then
            _validationErrors.Clear()
        Else
            _validationErrors = New List(Of ValvivioValidationError)
        End If

        ' Validation failure throws before any database work starts.
        If Not Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        ' While the database is flagged unreachable, Save returns without saving or raising an
        ' error, and pending changes stay in the row.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using conn = DAL.Common.GetNewConnection
                    conn.Open()
                    Using tn As DbTransaction = conn.BeginTransaction
                        Try

                            ' success becomes True only after Commit returns, so a failure at any
                            ' point skips the accept and refresh steps below.
                            Save(tn)
                            tn.Commit()
                            success = True
                        Catch ex As DBConcurrencyException
                            tn.Rollback()
                            Throw New ValvivioConcurrencyException()

                        Catch ex2 As NoLicensesAvailableException
                            tn.Rollback()
                            Throw ex2
                        Catch sqlex As SqlException
                            tn.Rollback()
                            ' SQL Server errors 2627 and 2601 (duplicate key) and 547 (constraint
                            ' conflict) are reported as concurrency conflicts; any other SQL error
                            ' is logged and wrapped in a generic save error.
                            If sqlex.Number = 2627 Or sqlex.Number = 2601 Or sqlex.Number = 547 Then
                                Throw New ValvivioConcurrencyException()
                            Else
                                ErrorManagement.LogError(sqlex.ToString)
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), sqlex)
                            End If
                        Catch exe As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, exe.ToString, exe.StackTrace))
                            tn.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), exe)
                        End Try

                    End Using

                End Using
            Catch sqlex As SqlException
                ErrorManagement.LogError(sqlex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try
        End If


        ' Only after a successful commit is the row accepted and the site's data reloaded.
        If success Then
            'notify object that it has been updated
            AcceptChanges()
            Refresh()
            _wasModified = False
        End If
    End Sub

    ''' <summary>
    ''' Runs inside the caller's transaction and neither commits nor accepts, so it can be part of a
    ''' larger save; the order is readers, then the row, then the audit record.
    ''' </summary>
    Friend Overloads Sub Save(ByVal transaction As DbTransaction)

        MyBase.PreSave()

        Dim transactionType As Enums.SystemTransactionType = Nothing
        ' The row state is read before anything is saved: a Detached row counts as Created, a
        ' Deleted row as Deleted, and any other state as Updated.
        If _row.RowState = DataRowState.Detached Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        If _readers IsNot Nothing Then
            _readers.Save(transaction)
        End If

        ' Add is called before Save whatever the row state.
        DAL.AlarmWatch.Add(_row)
        DAL.AlarmWatch.Save(_row, transaction)

        ' Any audit record from an earlier attempt that was never accepted is rejected before a
        ' new one is built, so a retried save does not leave two records.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If
        ' An audit record is written only when the history has entries, with this object as its
        ' only affected item.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Parent, "", "")
            _savedSystemTransaction.Save(transaction)
        End If

    End Sub

    ''' <summary>
    ''' Called after commit: it accepts the row and readers, clears the history and accepts the
    ''' audit record, leaving no pending state.
    ''' </summary>
    Friend Overloads Sub AcceptChanges()

        DAL.AlarmWatch.AcceptChanges(_row)

        If _readers IsNot Nothing Then
            _readers.AcceptChanges()
        End If

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False

    End Sub

    Public Overloads Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal IsNew As Boolean = False)
        If DAL.DbExtensions.DatabaseState.CanConnect Then

            _inRefreshMode = True

            ' The row version is captured before Populate so CheckForChanges can tell whether the
            ' reload brought a newer version.
            Dim rowVersion As Long = OriginalRowVersion

            ' Repopulates every alarm watch of the parent site, not only this row, passing
            ' keepChanges through.
            DAL.AlarmWatch.Populate(Parent.ID, keepChanges, Nothing)


            If _readers IsNot Nothing Then
                ' An unmodified object passes Nothing as the reader filter; a modified one passes
                ' a list holding only the site ID.
                _readers.Refresh(keepChanges, If(Not WasModified, Nothing, New List(Of Guid)({Parent.ID})))
            End If


            CheckForChanges(rowVersion)
            _inRefreshMode = False

            ' When IsNew is True the modified flag is cleared after the reload, so a newly created
            ' watch starts unmodified.
            If IsNew Then _wasModified = False
        End If
    End Sub

    Public Overrides Sub RejectChanges()

        ' The base reject runs only when the row has pending changes; a Detached new row and an
        ' Unchanged row skip it, and then all property events fire so bound views re-read the
        ' values.
        If _row.RowState <> DataRowState.Detached And _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            RaisePropertyChangedEvents()
        End If

        If _readers IsNot Nothing Then
            _readers.RejectChanges()
        End If

        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    ''' <summary>
    ''' When Nothing is passed, a new local list is filled that the caller cannot see, so only the
    ''' Boolean result reports the outcome.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean

        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        Else
            validationErrors.Clear()
        End If

        MyBase.Validate(validationErrors)

        Dim result As String
        ' Cross-field checks reuse the Item indexer; for example a set Panel_ID with a null
        ' Input_ID adds a RequiredInput error under Input.
        result = Me.Item("Input")
        If Not String.IsNullOrEmpty(result) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"Input"}, result, Utils.GetResource("Input")))
        End If

        result = Me.Item("Email")
        If Not String.IsNullOrEmpty(result) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"Email"}, result, Utils.GetResource("Email")))
        End If

        Return validationErrors.Count = 0
    End Function

    Public Function MakeReport() As AlarmWatchReportGenerator

        'check roles
        If Not ValvivioPrincipal.IsInAllRoles({"CanRunReports", "View-AlarmWatch"}) Then
            Throw New SecurityException
        End If

        'Construct the list of readers
        Dim readerIDs As List(Of Guid) = (From r As Reader In Readers Select r.ID).ToList
        ' A watch with no readers cannot produce a report, so an empty list throws with the
        ' PleaseSelectReaders message.
        If readerIDs.Count = 0 Then
            Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectReaders"))
        End If

        Dim errorMessage As String = String.Empty

        Dim ds As DataSet = New DataSet
        ' Guid.Empty stands for no panel, and below for no input, in the report query.
        Dim panelID As Guid = Guid.Empty
        If Panel IsNot Nothing Then
            panelID = Panel.ID
        End If
        Dim inputID As Guid = Guid.Empty
        If Input IsNot Nothing Then
            inputID = Input.ID
        End If

        Dim lastDate As Date
        Dim firstDate As Date

        Dim report As New AlarmWatchReportGenerator With {.DataSource = DAL.CreateReport.AlarmWatch(Parent.ID, panelID, inputID, readerIDs, NotUsedReader, firstDate, lastDate, Direction, ActiveOnly, ApplicationSettings.AppSettings.MiddleNameEnabled, False, errorMessage)}

        ' When enabled, the header text lists site, date range, direction, both flags and the
        ' selected readers, one per line.
        If IncludeReportSettings Then

            Dim settings As StringBuilder = New StringBuilder
            settings.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Site"), Parent.Name))
            settings.AppendLine(String.Format("{0}: {1} {2} {3}", Utils.GetResource("DateRange"), firstDate, Utils.GetResource("To1").ToLower, lastDate))
            settings.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Direction"), Utils.GetEnumResource(Direction)))
            settings.Append(String.Format("{0}: ", Utils.GetResource("ActivePeopleOnly")))
            If ActiveOnly Then
                settings.AppendLine(Utils.GetResource("Selected"))
            Else
                settings.AppendLine(Utils.GetResource("NotSelected"))
            End If
            settings.Append(String.Format("{0}: ", Utils.GetResource("NotSelectedReader")))
            If NotUsedReader Then
                settings.AppendLine(Utils.GetResource("Selected"))
            Else
                settings.AppendLine(Utils.GetResource("NotSelected"))
            End If
            ' Readers are joined by their ToString values, separated by commas.
            settings.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedReaders"), String.Join(", ", Readers)))


            report.ReportSettingsHeader.Visible = True
            report.ReportSettings.Visible = True
            report.ReportSettings.Value = settings.ToString
        Else
            report.ReportSettingsHeader.Visible = False
            report.ReportSettings.Visible = False
        End If

        Return report

    End Function

    Protected Friend Overrides Sub Delete()

        ' The row is only handed to the data layer here; readers and audit records are not
        ' touched.
        DAL.AlarmWatch.Delete(_row)

    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Events are raised only when the reloaded original version is positive and larger than
        ' the version captured before the reload; for example 120 before and 125 after raises
        ' them, while 0 after never does.
        If OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If

    End Sub

    Private Sub ItemWasChanged(ByVal sender As Object)
        If _inRefreshMode = False Then
            _wasModified = True
        End If

    End Sub

    ''' <summary>
    ''' Attached in the Readers getter; any change to the reader list outside a refresh marks the
    ''' watch modified.
    ''' </summary>
    Private Sub ChildCollectionChangedHandler(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If _inRefreshMode = False Then
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Raises all eight property events so bound views re-read every value after a reject or a
    ''' detected newer version.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()

        OnPropertyChanged(DelayEventArgs)
        OnPropertyChanged(EmailEventArgs)
        OnPropertyChanged(DirectionEventArgs)
        OnPropertyChanged(ActiveOnlyEventArgs)
        OnPropertyChanged(PanelEventArgs)
        OnPropertyChanged(InputEventArgs)
        OnPropertyChanged(NotUsedReaderEventArgs)
        OnPropertyChanged(IncludeReportSettingsEventArgs)

    End Sub
End Class
