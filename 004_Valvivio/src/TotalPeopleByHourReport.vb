' Wraps one data row of a site's report settings: an email address, an active flag and a reader
' list that is built on first use. It also builds the total-people-by-hour report for those
' readers. Each property setter validates the value, records the old value in _propertyHistory,
' writes the row and raises PropertyChanged, which also sets _wasModified unless a refresh is
' running. The public Save validates, then calls Save(transaction) inside one database
' transaction; that call writes the readers, the row and a system transaction built from the
' history. Only after a commit do AcceptChanges and Refresh run, and RejectChanges undoes the row,
' the readers and any pending system transaction together.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient


Public Class TotalPeopleByHourReport
    Inherits Base
    Implements INotifyPropertyChanged

#Region " Updatable Properties "

    ''' <summary>
    ''' The getter turns DBNull into Nothing. The setter's rules depend on Active at the moment of
    ''' the set: when active, a blank value is rejected; when inactive, a blank value is allowed but
    ''' any non-blank value must still pass Utils.ValidateEmailAddresses. Setting Active to True
    ''' after a blank email is not blocked here; Validate catches it through Item("Email").
    ''' </summary>
    Public Property Email As String
        Get
            Return CStr(If(TypeOf _row("Email") Is DBNull, Nothing, _row("Email")))
        End Get
        Set(ByVal Value As String)
            ' The data-annotation rules on Email run first, using the cached per-instance context,
            ' before the custom active-dependent checks below.
            Validator.ValidateProperty(Value, EmailValidationContext)
            If Me.Active = True Then
                If (String.IsNullOrWhiteSpace(Value) OrElse Value Is Nothing) Then
                    Throw New ValidationException(GetResource("ProvideValidEmails"))
                ElseIf Not Utils.ValidateEmailAddresses(Value) Then
                    Throw New ValidationException(GetResource("ProvideValidEmails"))
                End If

            Else

                If Not String.IsNullOrWhiteSpace(Value) AndAlso Value IsNot Nothing Then
                    If Not Utils.ValidateEmailAddresses(Value) Then
                        Throw New ValidationException(GetResource("ProvideValidEmails"))
                    End If
                End If

            End If
            ' The old value is recorded only after validation passes, so a rejected
            ' value adds no history entry and leaves the row unchanged.
            _propertyHistory.Add("Email", Me.Email, Me, False, "", True, Nothing)
            _row("Email") = Value
            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' A new object gets 0 in the Active column from the constructor, so the getter returns False
    ''' until the flag is set. The setter does not check Email; the rule linking the two properties
    ''' lives in Item and Validate.
    ''' </summary>
    Public Property Active As Boolean
        Get
            Return _row("Active")
        End Get
        Set(ByVal Value As Boolean)
            Validator.ValidateProperty(Value, ActiveValidationContext)
            ' Captures the current value before the row is overwritten, so the history holds the
            ' value as it was before this change.
            _propertyHistory.Add("Active", Me.Active, Me, False, "Active", True, Nothing)
            _row("Active") = Value
            OnPropertyChanged(ActiveEventArgs)
        End Set
    End Property

#End Region

#Region " Child Properties "

    ''' <summary>
    ''' Stays Nothing until Readers is first read. Save, AcceptChanges, Refresh and RejectChanges
    ''' all skip a Nothing list, so reader data that was never accessed is neither saved nor
    ''' refreshed.
    ''' </summary>
    Private _readers As ReaderList

    Public ReadOnly Property Readers As ReaderList
        Get
            ' Once the row is Deleted, no new list is created, so a list that was never built is
            ' returned as Nothing.
            If _row.RowState <> DataRowState.Deleted Then
                If _readers Is Nothing Then
                    _readers = New ReaderList(Parent, Enums.ReadersParentType.TotalPeopleByHourReport)
                    ' Adding or removing a reader outside refresh mode marks this object as
                    ' modified.
                    AddHandler _readers.CollectionChanged, AddressOf ChildCollectionChangedHandler
                End If
            End If
            Return _readers
        End Get
    End Property

#End Region

#Region " System properties and methods "

    ''' <summary>
    ''' Holds the system transaction written by the last Save(transaction) until AcceptChanges
    ''' commits it or RejectChanges discards it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ' When Saving, the transaction can be saved outside the lock.  It can 
    ' then be Accepted or Rejected outside the lock.

    Private Parent As Site

#End Region

#Region " IDataErrorInfo Interface "

    ''' <summary>
    ''' For Email and Active, runs the data-annotation rules with a fresh context and joins their
    ''' messages one per line. If those rules return nothing, it applies the active-needs-email
    ''' rule; for example, Active True with Email "  " yields the ProvideValidEmails text. All other
    ''' names go to the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim msg As String = String.Empty

            Select Case propertyName
                Case "Email", "Active"
                    Try
                        Dim validationResults As List(Of ValidationResult) = New List(Of ValidationResult)
                        Dim ctx As System.ComponentModel.DataAnnotations.ValidationContext =
                             New ValidationContext(Me, Nothing, Nothing)

                        ctx.MemberName = propertyName
                        ' CallByName reads through the property getter, so a DBNull email is
                        ' validated as Nothing.
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), ctx, validationResults)

                        If validationResults.Count > 0 Then
                            ' Build multi-line error message
                            Dim sb As New System.Text.StringBuilder
                            For Each validationResult As ValidationResult In validationResults
                                sb.AppendLine(validationResult.ErrorMessage)
                            Next
                            msg = sb.ToString
                        End If
                    Catch ex As ArgumentException
                        'TryValidateProperty could raise an exception because there
                        'is no rule for the field named propertyName
                    End Try

                    If String.IsNullOrEmpty(msg) Then
                        Select Case propertyName
                            Case "Email"
                                If Me.Active = True Then
                                    ' Only emptiness is checked here; the format of a non-empty
                                    ' address is enforced by the Email setter.
                                    If (String.IsNullOrWhiteSpace(Me.Email) Or IsNothing(Me.Email)) Then
                                        msg = GetResource("ProvideValidEmails")
                                    End If
                                End If
                        End Select

                    End If


                Case Else
                    msg = MyBase.Item(propertyName)
            End Select

            Return msg
        End Get
    End Property

#End Region

#Region " WasModifiedComputed Property "

    ''' <summary>
    ''' Set by OnPropertyChanged, ItemWasChanged and the reader collection handler whenever no
    ''' refresh is running. Cleared by Save, AcceptChanges, RejectChanges and Refresh with IsNew.
    ''' </summary>
    Private _wasModified As Boolean

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' True only while Refresh reloads data, so events raised during the reload do not count as
    ''' user edits.
    ''' </summary>
    Private _inRefreshMode As Boolean

#End Region

    'Called when reading an existing TotalPeopleByHourReport from the database
    Protected Friend Sub New(ByVal row As DataRow, ByVal site As Site)
        MyBase.New(row, site)
        Parent = site
    End Sub

    'Called when creating a NEW TotalPeopleByHourReport
    Protected Friend Sub New(ByVal site As Site)
        ' The row comes from the DAL for this site's ID. Save(transaction) records a row whose
        ' state is Detached as Created.
        MyBase.New(DAL.TotalPeopleByHourReport.Create(site.ID))
        Parent = site
        _row("Active") = 0 ' Force the Active Property into dataset.
        ' The record won't be saved in DB if the property isn't changed.
    End Sub

#Region " Save "

    ''' <summary>
    ''' The errors are kept in _validationErrors so the caller can read them through the thrown
    ''' ValvivioValidationException. If the database is marked unreachable, the method returns
    ''' without saving and without an error.
    ''' </summary>
    Public Sub Save()

        Dim savedOK As Boolean = False
        ' Don't allow Saving when this object has validation errors
        If _validationErrors IsNot Nothing Then
            _validationErrors.Clear()
        Else
            _validationErrors = New List(Of ValvivioValidationError)
        End If
        If Not Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                ' Setup savedSystemTransaction before writing to Database
                Using dbConnection As Data.Common.DbConnection = DAL.Common.GetNewConnection()
                    dbConnection.Open()
                    Using dbTransaction As System.Data.Common.DbTransaction = dbConnection.BeginTransaction
                        Try
                            ' Readers, the row and the system transaction are all written on this
                            ' one transaction, so any rollback below undoes all three.
                            Save(dbTransaction)

                            dbTransaction.Commit()
                            savedOK = True

                        Catch ex As DBConcurrencyException
                            dbTransaction.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As NoLicensesAvailableException
                            dbTransaction.Rollback()
                            Throw ex
                        Catch ex As SqlException
                            dbTransaction.Rollback()
                            ' These error numbers surface as a concurrency conflict instead of a
                            ' logged general save error.
                            If ex.Number = 2627 _
                                Or ex.Number = 2601 _
                                Or ex.Number = 547 Then  ' Unique INDEX,  or 'ignore dup key' error or FK violation


                                Throw New ValvivioConcurrencyException
                            Else
                                ErrorManagement.LogError(ex.ToString)
                                Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                            End If
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            dbTransaction.Rollback()
                            Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlException
                ' A SqlException that reaches this point, such as one from opening the connection,
                ' is logged and clears CanConnect. Later Save and Refresh calls then do nothing,
                ' and this call returns without raising an error.
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            ' savedOK is set only after a commit, so a failed save leaves the row, the history and
            ' the pending system transaction in place for RejectChanges.
            If savedOK Then
                AcceptChanges()
                Refresh()
                _wasModified = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Derives the transaction type from the row state: Detached becomes Created, Deleted becomes
    ''' Deleted, and anything else becomes Updated. Readers are saved before the row, and the system
    ''' transaction is written last, only when there is history to record.
    ''' </summary>
    Friend Sub Save(ByVal transaction As Data.Common.DbTransaction)

        Dim transactionType As Enums.SystemTransactionType =
            Nothing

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

        DAL.TotalPeopleByHourReport.Add(_row)
        DAL.TotalPeopleByHourReport.Save(_row, transaction)

        ' Reject changes before saving _savedSystemTransaction
        If _savedSystemTransaction IsNot Nothing Then
            ' A system transaction left by an earlier save that was never accepted is discarded
            ' first, so at most one is pending.
            _savedSystemTransaction.RejectChanges()
        End If
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction( _
                transactionType, _
                New List(Of Object)({Me}), _
                _propertyHistory, _
                Me.Parent, _
                String.Empty, _
                String.Empty)
            _savedSystemTransaction.Save(transaction)
        End If

    End Sub

    ''' <summary>
    ''' Clearing the history here means the next save does not log the same changes again.
    ''' </summary>
    Friend Sub AcceptChanges()
        DAL.TotalPeopleByHourReport.AcceptChanges(_row)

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

#End Region

    ''' <summary>
    ''' Reloads this site's report data through Populate and refreshes the reader list, passing the
    ''' site ID when this object has unsaved changes. It then raises property events if the stored
    ''' row turns out to be newer.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal IsNew As Boolean = False)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            _inRefreshMode = True
            ' The version is captured before the reload so that CheckForChanges can tell whether
            ' the database held a newer row.
            Dim initialRowVersion As Long = OriginalRowVersion

            DAL.TotalPeopleByHourReport.Populate(Me.Parent.ID, keepChanges)

            If _readers Is Nothing Then
                ' Nothing more to do
            Else
                _readers.Refresh(keepChanges, If(Me.WasModified, New List(Of Guid)({Parent.ID}), Nothing))
            End If

            ' Make sure that the object has been refreshed from the database.
            CheckForChanges(initialRowVersion)

            _inRefreshMode = False

            ' Lets a caller that has just created the object clear the modified flag after loading
            ' it.
            If IsNew Then
                _wasModified = False
            End If
        End If
    End Sub

#Region " other DB related methods "

    ''' <summary>
    ''' Base changes are rejected only when the row has pending edits. Raising the property events
    ''' then updates bindings with the restored values. Those events set _wasModified, which is why
    ''' the flag is reset at the end.
    ''' </summary>
    Public Overrides Sub RejectChanges()

        If Not ((_row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Unchanged)) Then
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

#End Region


#Region " Validate "

    ''' <summary>
    ''' If the caller passes Nothing, a local list is created and the caller sees only the Boolean
    ''' result. The base rules run first, and then Email is checked through Item. For example,
    ''' Active True with no email adds one Email error and returns False.
    ''' </summary>
    Public Overrides Function Validate( _
            ByVal validationErrors As List(Of ValvivioValidationError) _
        ) As Boolean
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        Else
            validationErrors.Clear()
        End If

        MyBase.Validate(validationErrors)

        'Active , Email
        Dim emailError As String = Me.Item("Email")
        If Not String.IsNullOrEmpty(emailError) Then
            validationErrors.Add(New ValvivioValidationError(instance:=Me, propertyNames:=New String() {"Email"}, _
                errorMessage:=emailError, instanceName:=GetResource("Email")))

        End If

        Return validationErrors.Count = 0
    End Function

#End Region

    Public Function MakeReport() As TotalPeopleByHourReportGenerator

        ' Reports are refused unless the current thread principal has the CanRunReports role.
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports") Then
            Throw New Security.SecurityException()
        End If

        ' Reading Readers here builds the list if it has not been built yet.
        Dim IDList As List(Of Guid) = (From r As Reader In Me.Readers
                                       Select r.ID
                                              ).ToList

        If IDList.Count = 0 Then
            ' The parameter name is left as Nothing; the localized text is the message shown to
            ' the user.
            Throw New ArgumentNullException(Nothing, GetResource("PleaseSelectReaders"))
        End If

        Dim datefrom As DateTime
        Dim dateTo As DateTime

        Dim ErrMessage As String = String.Empty

        Dim rpt As New TotalPeopleByHourReportGenerator
        rpt.DataSource = DAL.CreateReport.TotalPeopleByHour(Parent.ID, Parent.Name, IDList, datefrom, dateTo, False, ErrMessage)

        rpt.ReportPeriod.Value = Now

        Dim sb As New System.Text.StringBuilder
        ' Each reader appears in the settings text in its string form, separated by commas.
        sb.AppendLine(String.Format("{0}: {1}", GetResource("SelectedReaders"), String.Join(", ", Me.Readers)))
        rpt.ReportSettings.Value = sb.ToString

        Return rpt

    End Function

#Region " Save child collections in Delete(transaction) "

    ''' <summary>
    ''' Only the DAL row is marked. Save(transaction) later records a Deleted row state as a Deleted
    ''' system transaction.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.TotalPeopleByHourReport.Delete(_row)
    End Sub

#End Region

#Region " Check for Deletion "

    ''' <summary>
    ''' Raises events only when the row has a positive original version that exceeds the version
    ''' taken before the reload. For example, a version of 10 before and 12 after raises events,
    ''' while 0 never does. The call happens in refresh mode, so _wasModified is not changed.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' If the row is deleted, its version will be higher than the maxVersion.
        If OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

#End Region

#Region " Collection Changed Event Handling "

    ''' <summary>
    ''' Follows the same rule as the collection handler: a change counts as modified only outside a
    ''' refresh.
    ''' </summary>
    Private Sub ItemWasChanged(sender As Object)
        If Not _inRefreshMode Then _wasModified = True
    End Sub

    Private Sub ChildCollectionChangedHandler( _
            sender As Object, _
            ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        If Not _inRefreshMode Then _wasModified = True
    End Sub

#End Region

#Region " INotifyPropertyChanged Implementation and Event Declarations "

    ''' <summary>
    ''' Used after RejectChanges and CheckForChanges, so listeners re-read both bound values.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(EmailEventArgs)
        OnPropertyChanged(ActiveEventArgs)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The modified flag is set synchronously, before the event is handed to
    ''' MTDispatchHelper.BeginInvoke. A LastRefreshed change never counts as an edit.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        If e.PropertyName <> "LastRefreshed" AndAlso
            Not _inRefreshMode Then
            _wasModified = True
        End If

        MTDispatchHelper.BeginInvoke(New Action(Sub() RaiseEvent PropertyChanged(Me, e)))
    End Sub

#End Region

    ''' <summary>
    ''' The shared event-argument instances are reused for every notification of the same property.
    ''' </summary>
    Protected Shared ReadOnly EmailEventArgs As New PropertyChangedEventArgs("Email")
    ''' <summary>
    ''' Each context names its member, so Validator.ValidateProperty in the setters applies that
    ''' property's annotation rules.
    ''' </summary>
    Private EmailValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}
    Protected Shared ReadOnly ActiveEventArgs As New PropertyChangedEventArgs("Active")
    Private ActiveValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Active"}


End Class
