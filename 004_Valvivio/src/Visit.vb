' Wraps one visit data row, exposing arrival, departure, status and comment with UTC storage,
' change history, validation and a lazily built attendee list. Public Save checks roles and
' connectivity, opens a database transaction and calls the internal Save, which logs a system
' transaction from the property history, then saves the row and the attendees. After a commit,
' AcceptChanges clears the row state, history and cached transaction. Handlers on the static
' DAL.Visit events re-raise property notifications for the matching ID and must be removed in
' Release.
Option Explicit On
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Linq
Imports Valvivio.DAL
Imports GenericToolBox
Imports System.Collections.Specialized
Imports System.Collections.Generic
Imports System.Threading
Public Class Visit
	Inherits UniqueBase

#Region " Class Member Declarations"
	''' <summary>
	''' Created only by the Attendees getter; while it is Nothing, Save, AcceptChanges,
	''' RejectChanges, Refresh and Validate skip attendee work.
	''' </summary>
	Private _attendees As PersonList
	''' <summary>
	''' Holds the system transaction written by the last internal Save until AcceptChanges or
	''' RejectChanges, so a repeated Save first rejects the earlier one before logging a new one.
	''' </summary>
	Private _savedSystemTransaction As SystemTransaction = Nothing
	Friend Event ChildCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
	''' <summary>
	''' Once set, the flag stays true even if the column changes back; only AcceptChanges clears it.
	''' </summary>
	Private _rowWasDeletedInDatabase As Boolean
#End Region
#Region " Property Declarations"
	Protected Shared ReadOnly ArrivalEventArgs As New ComponentModel.PropertyChangedEventArgs("Arrival")
	Protected Shared ReadOnly DepartureEventArgs As New ComponentModel.PropertyChangedEventArgs("Departure")
	Protected Shared ReadOnly StatusEventArgs As New ComponentModel.PropertyChangedEventArgs("Status")
	Protected Shared ReadOnly CommentEventArgs As New ComponentModel.PropertyChangedEventArgs("Comment")

	Protected ReadOnly Property RowWasDeletedInDatabase As Boolean
		Get
			If Not _rowWasDeletedInDatabase Then
				' Detached and Deleted rows are skipped before the column is read, because reading
				' a column of a Deleted row's current version throws.
				If (Not _row.RowState = DataRowState.Detached And Not _row.RowState = DataRowState.Deleted) AndAlso _row("Deleted") Then
					_rowWasDeletedInDatabase = True
				End If
			End If
			Return _rowWasDeletedInDatabase
		End Get
	End Property

	<DataType(DataType.Date, ErrorMessageResourceName:="DataTypeDate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<Required(ErrorMessageResourceName:="RequiredArrival", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Arrival As DateTime
		Get
			' The row holds UTC and the value is converted back on read; a null column reads as
			' DateTime.MinValue.
			If Not IsDBNull(_row("Arrival")) Then Return ConvertDateFromUTCDate(CDate(_row("Arrival")))
			Return DateTime.MinValue
		End Get
		Set(value As DateTime)
			' Setting the same value is a no-op, so no history entry or change event is produced.
			If Not IsDBNull(_row("Arrival")) AndAlso ConvertDateFromUTCDate(CDate(_row("Arrival"))) = value Then Return
			_propertyHistory.Add("Arrival", Arrival, Me, False, "", True, Nothing)
			' The shift is zero when there was no previous arrival. For example, moving arrival
			' from 09:00 to 10:30 gives +1:30, so a 10:00 departure becomes 11:30.
			Dim timeDifference As TimeSpan = value - If(Not IsDBNull(_row("Arrival")), ConvertDateFromUTCDate(CDate(_row("Arrival"))), value)
			_row("Arrival") = ConvertDateToUTCDate(value)
			If Departure.HasValue Then
				' Goes through the Departure setter, so the shifted departure gets its own history
				' entry and change event.
				Me.Departure = Departure.Value + timeDifference
			End If
			OnPropertyChanged(ArrivalEventArgs)
		End Set
	End Property

	<StringLength(255, ErrorMessageResourceName:="LengthComments", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Comment As String
		Get
			Return _row("Comment").ToString
		End Get
		Set(value As String)
			' Throws a ValidationException for more than 255 characters, before any history entry
			' or row write.
			Validator.ValidateProperty(value, DirectCast(CommentValidationContext, ValidationContext))
			_propertyHistory.Add("Comment", Comment, Me, False, "", True, Nothing)
			_row("Comment") = value
			OnPropertyChanged(CommentEventArgs)
		End Set
	End Property

	<DataType(DataType.Date, ErrorMessageResourceName:="DataTypeDate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Departure As DateTime?
		Get
			If Not IsDBNull(_row("Departure")) Then Return ConvertDateFromUTCDate(CDate(_row("Departure")))
			Return Nothing
		End Get
		Set(value As DateTime?)
			' The lifted comparison is True only when both sides have equal values; if either side
			' is Nothing the early return is not taken.
			If Departure = value Then Return
			_propertyHistory.Add("Departure", Departure, Me, False, "", True, Nothing)
			If Not value.HasValue Then
				_row("Departure") = DBNull.Value
			Else
				_row("Departure") = ConvertDateToUTCDate(value.Value)
			End If
			OnPropertyChanged(DepartureEventArgs)
		End Set
	End Property

	Default Public Overrides ReadOnly Property Item(propertyName As String) As String
		Get
			Dim result As String = MyBase.Item(propertyName)
			' Errors from the base class win, and the cross-field rules are checked only when the
			' base reports none.
			If String.IsNullOrEmpty(result) Then
				Select Case propertyName
					Case "Departure"
						' A Nothing departure makes the comparison Nothing, so no error is
						' reported.
						If Departure < Arrival Then result = GetResource("VisitDepatureTimeMustComeAfterArrival")
					Case "Arrival"
						If Departure < Arrival Then result = GetResource("VisitDepatureTimeMustComeAfterArrival")
					Case "Attendees"
						' An empty list is flagged only if the list was built; a never-read list
						' produces no error.
						If _attendees IsNot Nothing AndAlso _attendees.Count = 0 Then result = GetDataValidationResource("VisitAttendeesMissing")
				End Select
			End If
			Return result
		End Get
	End Property

	<EnumDataType(GetType(Enums.VisitStatus), ErrorMessageResourceName:="EnumVisitStatus", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Status As Enums.VisitStatus
		Get
			Return CType(_row("Status"), Enums.VisitStatus)
		End Get
		Set(value As Enums.VisitStatus)
			Validator.ValidateProperty(value, DirectCast(StatusValidationContext, ValidationContext))
			_propertyHistory.Add("Status", Status, Me, False, "", True, Nothing)
			_row("Status") = value
			OnPropertyChanged(StatusEventArgs)
		End Set
	End Property

	Public ReadOnly Property Attendees As PersonList
		Get
			' The handler is attached once, when the list is first built.
			If _attendees Is Nothing Then
				_attendees = New PersonList(Me)
				AddHandler _attendees.CollectionChanged, AddressOf CollectionChangedHandler
			End If
			Return _attendees
		End Get
	End Property

#End Region

#Region "Object Overrides"
	''' <summary>
	''' Stored as Object and cast back in the setters; each is built in both constructors with a
	''' MemberName, so only that member's attributes are checked.
	''' </summary>
	Private CommentValidationContext As Object
	Private StatusValidationContext As Object
#End Region

#Region " Constructors"
	Protected Friend Sub New(row As DataRow)
		MyBase.New(row)
		CommentValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Comment"}
		StatusValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Status"}
		' The static events keep a reference to this instance until Release removes these
		' handlers.
		AddHandler DAL.Visit.VisitModified, AddressOf Visit_Changed
		AddHandler DAL.Visit.VisitChanged, AddressOf Visit_Changed
	End Sub
	''' <summary>
	''' The defaults are written straight to the row, not through the setters, so they add no
	''' history entries; the internal Save logs initial values for new objects instead.
	''' </summary>
	Protected Friend Sub New()
		MyBase.New(DAL.Visit.Create())
		CommentValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Comment"}
		StatusValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Status"}
		' Arrival defaults to now in UTC and departure one hour later, so a new visit starts valid
		' for the departure-after-arrival rule.
		Dim NewDateTime As DateTime = ConvertDateToUTCDate(Now)
		_row("Arrival") = NewDateTime
		_row("Departure") = NewDateTime.AddHours(1)
		_row("Status") = Enums.VisitStatus.Expected
		_row("Deleted") = False
		AddHandler DAL.Visit.VisitModified, AddressOf Visit_Changed
		AddHandler DAL.Visit.VisitChanged, AddressOf Visit_Changed
	End Sub
#End Region

#Region " Methods"
	'Internal Save method exposed to the DAL
	Friend Overloads Sub Save(transaction As DbTransaction)
		' The row state picks the logged transaction type: a Detached row, not yet added to a
		' table, counts as Created.
		Dim SystemTransactionType As SystemTransactionType = Nothing
		If _row.RowState = DataRowState.Detached Then
			SystemTransactionType = Enums.SystemTransactionType.Created
		ElseIf _row.RowState = DataRowState.Deleted Then
			SystemTransactionType = Enums.SystemTransactionType.Deleted
		Else
			SystemTransactionType = Enums.SystemTransactionType.Updated
		End If

		MyBase.PreSave()
		'Reject the cached system transaction if it exists
		If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
		'Generate appropriate System Transactions
		If IsNew Or (_row.RowState <> DataRowState.Unchanged AndAlso _propertyHistory.Count > 0) Then
			'For new objects we log their initial values
			If IsNew Then
				' Each field is logged with a DBNull old value, so the transaction records the
				' initial values as changes from nothing.
				_propertyHistory.Add("Arrival", DBNull.Value, Me, True, "", True, Nothing)
				_propertyHistory.Add("Departure", DBNull.Value, Me, True, "", True, Nothing)
				_propertyHistory.Add("Comment", DBNull.Value, Me, True, "", True, Nothing)
				_propertyHistory.Add("Status", DBNull.Value, Me, True, "", True, Nothing)
			End If
			' The log entry is written in the same database transaction as the row, so both commit
			' or roll back together.
			_savedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Nothing, "", "")
			_savedSystemTransaction.Save(transaction)
		End If

		DAL.Visit.Save(_row, transaction)
		' Attendees are saved after the visit row within the same transaction.
		If _attendees IsNot Nothing Then _attendees.Save(transaction)
	End Sub

	Public Overloads Sub Save(principal As ValvivioPrincipal)
		' Only the thread principal's type is checked here; role checks use the principal passed
		' in.
		If TypeOf (Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then Throw New Security.SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
		If Not principal.IsInRole("Edit-Visits") Then  'If Attendees can add new visits they can edit newly created ones
			' Without Edit-Visits, the Add-Visits role may save only a visit that is still new.
			If Not principal.IsInRole("Add-Visits") OrElse Not IsNew Then Throw New Security.SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
		End If
		' Once the database is marked unreachable, Save throws without trying to save.
		If DAL.DbExtensions.DatabaseState.CanConnect = False Then Throw New ValvivioDatabaseConnectionLostException
		Dim Success As Boolean = False
		Using dbConn As DbConnection = DAL.Common.GetNewConnection
			Try
				dbConn.Open()
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString)
				' A failure to open the connection is logged, marks the database
				' unreachable for later saves and is reported to the caller.
				DAL.DbExtensions.DatabaseState.CanConnect = False
				Throw New ValvivioDatabaseConnectionLostException
			End Try
			' If Save throws, Commit is skipped and disposing the uncommitted transaction rolls it
			' back; Success stays False, so in-memory changes and history are kept.
			Using DBTrans As DbTransaction = dbConn.BeginTransaction
				Save(DBTrans)
				DBTrans.Commit()
				Success = True
			End Using
		End Using

		' Only after a commit are local changes accepted, the DAL cache repopulated and attendees
		' refreshed without keeping local edits.
		If Success Then
			AcceptChanges()
			DAL.Visit.Populate(principal, False)
			Me.Refresh(False)
		End If
	End Sub

	'Resets the flag and variables used to manage changes after changes have been committed to the database
	Friend Sub AcceptChanges()
		' Accepting the row first makes later RowState checks see Unchanged.
		_row.AcceptChanges()
		_rowWasDeletedInDatabase = False
		If _attendees IsNot Nothing Then _attendees.AcceptChanges()
		_propertyHistory.Clear()
		If _savedSystemTransaction IsNot Nothing Then
			_savedSystemTransaction.AcceptChanges()
			_savedSystemTransaction = Nothing
		End If
	End Sub

	'Rejects outstanding changes to the object 
	Public Overrides Sub RejectChanges()
		' New (Detached) and Unchanged rows are left as they are; only rows with pending edits are
		' rolled back and re-announced.
		If Not (_row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Unchanged) Then
			'Reject changes to the DataRow in the Dataset
			_row.RejectChanges()
			'Raise events to indicate that changed values have been reset
			RaisePropertyChangedEvents()
		End If

		' Attendee changes are rolled back whether or not the row had edits.
		If _attendees IsNot Nothing Then _attendees.RejectChanges()
		'Reject current system Transactions
		If _savedSystemTransaction IsNot Nothing Then
			_savedSystemTransaction.RejectChanges()
			_savedSystemTransaction = Nothing
		End If
	End Sub

	Protected Friend Overrides Sub Delete()
		DAL.Visit.Delete(_row)
	End Sub

	Public Overloads Sub Refresh(KeepChanges As Boolean)
		' Only the attendee list is refreshed; the visit's own fields come from its shared row.
		If _attendees IsNot Nothing Then _attendees.Refresh(KeepChanges)
	End Sub
	Protected Friend Overrides Sub CheckForChanges(previousMaxRowVersion As Long)
		' Events are raised only when the stored row version is newer than the highest version
		' seen before.
		If OriginalRowVersion > previousMaxRowVersion Then
			RaisePropertyChangedEvents()
		End If
	End Sub
	Protected Overrides Sub RaisePropertyChangedEvents()
		MyBase.RaisePropertyChangedEvents()

		OnPropertyChanged(ArrivalEventArgs)
		OnPropertyChanged(DepartureEventArgs)
		OnPropertyChanged(StatusEventArgs)
		OnPropertyChanged(CommentEventArgs)
	End Sub
	Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
		' The base adds its errors first; the indexer then supplies the cross-field errors for
		' each member.
		MyBase.Validate(validationErrors)
		Dim departureValidationError As String = Me("Departure")
		Dim arrivalValidationError As String = Me("Arrival")
		Dim attendeesValidationError As String = Me("Attendees")
		If Not String.IsNullOrEmpty(departureValidationError) Then validationErrors.Add(New ValvivioValidationError(Me, New String() {"Departure"}, departureValidationError))
		If Not String.IsNullOrEmpty(arrivalValidationError) Then validationErrors.Add(New ValvivioValidationError(Me, New String() {"Arrival"}, arrivalValidationError))
		If Not String.IsNullOrEmpty(attendeesValidationError) Then validationErrors.Add(New ValvivioValidationError(Me, New String() {"Attendees"}, attendeesValidationError))
		' Returns False if the list already held errors when passed in, not only for errors added
		' here.
		Return validationErrors.Count = 0
	End Function

	Public Sub SendNotificationEmail()
		If TypeOf (Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then Throw New Security.SecurityException("You are not permitted to edit visits")
		' Unlike Save, this checks the thread principal's role and allows only Edit-Visits.
		If Not Thread.CurrentPrincipal.IsInRole("Edit-Visits") Then Throw New Security.SecurityException("You are not permitted to edit visits")
		If Attendees Is Nothing Then Exit Sub
		If Attendees.Count = 0 Then Exit Sub
		Dim subject As String = GetResource("VisitEmailSubject")
		Dim MessageBody As String = String.Empty
		' Only Arrived, Cancelled and DelayedArrival produce a message; Departed and any other
		' status return without sending.
		Select Case Status
			Case Enums.VisitStatus.Arrived
				MessageBody = GetResource("VisitorsArrived")
			Case Enums.VisitStatus.Cancelled
				MessageBody = GetResource("VisitCancelled")
			Case Enums.VisitStatus.DelayedArrival
				MessageBody = GetResource("VisitDelayed")
			Case Enums.VisitStatus.Departed
				Exit Sub
			Case Else
				Exit Sub
		End Select

		Dim toList As New List(Of String)
		For Each p As Person In Attendees
			' Blank addresses are skipped, and when none are left no email is sent.
			If p.Email IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(p.Email) Then toList.Add(p.Email)
		Next
		If toList.Count > 0 Then ApplicationSettings.SMTP.SendEmail(toList.ToArray, subject, MessageBody)
	End Sub

	Public Overrides Function ToString() As String
		' Falls back to the arrival time alone when the comment is blank.
		If Not String.IsNullOrWhiteSpace(Comment) Then Return String.Format("{0} - {1}", Arrival.ToString, Comment)

		Return Arrival.ToString
	End Function

	Private Sub CollectionChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
		' IsRefreshing is set by Visit_Changed while notifications are re-raised, so child changes
		' during that window are not forwarded.
		If IsRefreshing Then Return
		RaiseEvent ChildCollectionChanged(sender, e)
	End Sub

	Private Sub Visit_Changed(visitID As Guid)
		' The static events fire for every visit, so each instance reacts only to its own ID.
		If visitID = ID Then
			IsRefreshing = True
			RaisePropertyChangedEvents()
			IsRefreshing = False
		End If
	End Sub

	Private Sub Visit_Changed(e As DataRowChangeEventArgs)
		' Only Commit and Rollback actions are forwarded; other row actions are ignored here.
		If e.Action = DataRowAction.Commit OrElse e.Action = DataRowAction.Rollback Then
			If ID = If(e.Row("ID") Is Nothing, Nothing, DirectCast(e.Row("ID"), Guid)) Then
				Visit_Changed(e.Row.Field(Of Guid)("ID"))
			End If
		End If
	End Sub

	Protected Overrides Sub Dispose(disposing As Boolean)
		' Disposing also disposes the underlying row.
		Release(disposing, True)
	End Sub
	''' <summary>
	''' With disposeRow False, handlers, attendees and history are released but the row is kept. The
	''' cleanup block runs only on the first call, while the base dispose still runs on every call
	''' with disposeRow True.
	''' </summary>
	Protected Friend Sub Release(disposing As Boolean, disposeRow As Boolean)
		If Not disposedValue Then
			If disposing Then
				' Removed only when disposing, so the static events stop holding this instance.
				RemoveHandler DAL.Visit.VisitModified, AddressOf Visit_Changed
				RemoveHandler DAL.Visit.VisitChanged, AddressOf Visit_Changed
			End If

			If _attendees IsNot Nothing Then
				_attendees.Dispose()
				_attendees = Nothing
			End If
			If _savedSystemTransaction IsNot Nothing Then
				_savedSystemTransaction.Dispose()
				_savedSystemTransaction = Nothing
			End If
			ReleasePropertyHistory()
		End If
		If disposeRow Then MyBase.Dispose(disposing)
		disposedValue = True
	End Sub
#End Region


End Class
