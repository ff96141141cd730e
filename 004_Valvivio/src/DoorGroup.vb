Imports System.ComponentModel.DataAnnotations
Imports System.Security
Imports System.Threading
Imports EVVETIA.Wireless.BLayer.WirelessTools
Imports System.Collections.Specialized
Imports System.Data.DataTableExtensions
Imports Valvivio.Enums

''' <summary>
''' Business object for one door group of a Site. It tracks unsaved edits of its row, doors and
''' schedules. It saves and deletes them in one database transaction together with an audit record.
''' </summary>
Public Class DoorGroup
	Inherits UniqueBase

#Region " Events"
	Friend Event RejectNewDoorGroup(sender As DoorGroup)
#End Region

#Region " Fields"
	Private _assignedDoors As EPlexDoorList
	Private _schedules As DoorGroupScheduleList
	Private _wasModified As Boolean
	Private _syncRequired As Boolean
	Private _deletedSystemTransaction As SystemTransaction = Nothing
	Private _savedSystemTransaction As SystemTransaction = Nothing
	Private NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
#End Region

#Region " Constants"
	Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
	Protected Shared ReadOnly AssignedDoorsEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AssignedDoors")
	Protected Shared ReadOnly SchedulesEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Schedules")
	Protected Shared ReadOnly WasModifiedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("WasModified")
#End Region

#Region " Properties"
	<StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Name() As String
		Get
			'Deleted rows usually raise an exception when trying to
			'access properties. Just return String.Empty for these
			If _row.RowState = DataRowState.Deleted Then
				Return String.Empty
			Else
				Return _row("Name").ToString
			End If
		End Get
		Set(ByVal value As String)
			'Throw an exception if the value we're about to set will result in 
			'an invalid object
			Validator.ValidateProperty(value, Me.NameValidationContext)
			'save the current value to the PropertyChanged history
			_propertyHistory.Add("Name", Me.Name, Me, False, "", True, Nothing)
			_row("Name") = value
			OnPropertyChanged(NameEventArgs)
		End Set
	End Property

	''' <summary>
	''' The number the group's row holds; groups made here get 0.
	''' </summary>
	Public ReadOnly Property Number() As Integer
		Get
			If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Number")) Then Return 0
			Return CInt(_row("Number"))
		End Get
	End Property

#Region " TreeView properties"
	Public Shadows ReadOnly Property Parent() As Site
		Get
			Return DirectCast(MyBase.Parent, Site)
		End Get
	End Property

#End Region

#Region " Child Lists"
	''' <summary>
	''' Created on first access and the handlers are attached once. Save, AcceptChanges,
	''' RejectChanges and Refresh skip a list that was never accessed.
	''' </summary>
	Public ReadOnly Property AssignedDoors() As EPlexDoorList
		Get
			If _assignedDoors Is Nothing Then
				_assignedDoors = New EPlexDoorList(Me)
				AddHandler _assignedDoors.CollectionChanged, AddressOf DoorAssignmentChanged
				AddHandler _assignedDoors.ItemChanged, AddressOf ItemWasChanged
			End If
			Return _assignedDoors
		End Get
	End Property

	Public Overrides ReadOnly Property WasModified() As Boolean
		Get
			Return _wasModified
		End Get
	End Property

	Public ReadOnly Property Schedules() As DoorGroupScheduleList
		Get
			If _schedules Is Nothing Then
				_schedules = New DoorGroupScheduleList(Me)
				AddHandler _schedules.CollectionChanged, AddressOf SchedulesChanged
				AddHandler _schedules.ItemChanged, AddressOf ItemWasChanged
			End If
			Return _schedules
		End Get
	End Property

#End Region
#End Region

#Region " Constructors"
	''' <summary>
	''' Constructs GUI DoorGroup object based on an existing DAL
	''' DataRow
	''' </summary>
	''' <param name="row">DAL DataRow</param>
	Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
		MyBase.New(row, parent)
		'If the row is modified and then deleted in the database, refresh the row
		AddHandler DAL.DoorGroup.RemovedFromDatabase, AddressOf ModifiedRowDeleted
		AddHandler DAL.EPlexDoor.GatewayChanged, AddressOf GatewayChanged
	End Sub

	''' <summary>
	''' Constructs new GUI DoorGroup object and creates new underlying
	''' DAL DataRow
	''' </summary>
	Protected Friend Sub New(ByVal parent As Site)
		MyBase.New(DAL.DoorGroup.Create(), parent)
		'Create the first schedule
		Me.Schedules.Create(TimeZone.Always, True)
		'Temporary Name until user sets a real name
		_row("Name") = String.Format("{0} # {1}", Utils.GetResource("EPlexDoorGroup"), parent.DoorGroups.Count + 1)
		'need to set parent ID before getting parent properties - similar to new Site objects.
		_row("Site_ID") = parent.ID
		_row("Number") = 0
		'force the object to save even without changes (DefaultWizard fix)
		_wasModified = True
		'If the row is modified and then deleted in the database, refresh the row
		AddHandler DAL.DoorGroup.RemovedFromDatabase, AddressOf ModifiedRowDeleted
		AddHandler DAL.EPlexDoor.GatewayChanged, AddressOf GatewayChanged
	End Sub
#End Region

#Region " Methods"
	Protected Friend Overrides Sub Delete()
		Dim deletedRows As Boolean

		'Make sure the user belongs to the proper group to delete
		If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal = False Then Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
		If Thread.CurrentPrincipal.IsInRole("Delete-Hardware") = False Then Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))

		'Make sure we don't have doors assigned to the door group
		If DAL.DoorGroup.HasDoorsAssignedToGateway(Me) Then Throw New InvalidOperationException(Utils.GetDataValidationResource("PutDoorsOutOfService"))

		' When the database is flagged unreachable, nothing is deleted, deletedRows stays False
		' and no error is raised.
		If DAL.DbExtensions.DatabaseState.CanConnect Then
			Try
				DeleteDoorGroup()
				Using dbConnection = DAL.Common.GetNewConnection()
					dbConnection.Open()
					Using dbTransaction = dbConnection.BeginTransaction
						Try
							DAL.DoorGroup.Save(_row, dbTransaction)
							'Commit the system transaction
							_deletedSystemTransaction.Save(dbTransaction)
							dbTransaction.Commit()
							deletedRows = True
						Catch ex As DBConcurrencyException
							' A concurrency failure still counts as deleted, so the local state is
							' accepted and refreshed below. Nothing is committed on this path.
							deletedRows = True
						Catch ex As Exception
							'log the exception and rollback the transaction
							ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
							dbTransaction.Rollback()
							Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
						End Try
					End Using
				End Using
			Catch ex As SqlClient.SqlException
				ErrorManagement.LogError(ex.ToString)
				DAL.DbExtensions.DatabaseState.CanConnect = False
				Exit Sub
			End Try
		End If

		If deletedRows Then
			If ApplicationSettings.AppSettings IsNot Nothing Then ApplicationSettings.AppSettings.CheckEplexVisibility()
			AcceptChanges()
			Refresh()
		End If
	End Sub

	''' <summary>
	''' Deletes the doorgroup and all of its schedules, sets the
	''' _deletedSystemTransaction, but doesn't commit to the database.
	''' </summary>
	Public Sub DeleteDoorGroup()

		' Children are deleted first. Only lists that were ever loaded are touched.
		If _assignedDoors IsNot Nothing Then _assignedDoors.DeleteAllItems()
		If _schedules IsNot Nothing Then _schedules.DeleteAllItems()

		'Create the deleted system transaction object that will be committed when Save is called
		If _deletedSystemTransaction Is Nothing Then _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Me.Parent, String.Empty, String.Empty)
		'Delete this object
		DAL.DoorGroup.Delete(_row)
		' A deleted group has nothing left to sync or save, so pending flags are dropped.
		_syncRequired = False
		_wasModified = False
	End Sub

	''' <summary>
	''' Announces every property when the object has been saved before and its original row version
	''' is newer than maxRowVersion.
	''' </summary>
	Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
		'If the current row version is -1 it either was never saved
		'or this object is being updated from another client.
		If IsNew = False AndAlso OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
	End Sub

	Public Overloads Sub Save()
		'Make sure the user belongs to the proper group to save
		If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal = False Then Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
		' Edit-Doors allows any save. Without it, Add-Hardware allows saving only a group that has
		' never been saved.
		If Thread.CurrentPrincipal.IsInRole("Edit-Doors") = False Then
			If Thread.CurrentPrincipal.IsInRole("Add-Hardware") = False OrElse Me.IsNew = False Then Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
		End If

		'If _validationErrors hasn't been initialized yet, do it now
		If _validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)

		'Make sure we have no validation errors left
		If Not Validate(_validationErrors) Then Throw New ValvivioValidationException(_validationErrors)

		'Make sure the row state is properly set to Modified, otherwise SqlDataAdapter.Update() will not save changes in the DataRow
		If WasModified AndAlso _row.RowState = DataRowState.Unchanged Then _row.SetModified()
		MyBase.PreSave()

		Dim saveSuccessful As Boolean
		If DAL.DbExtensions.DatabaseState.CanConnect Then
			Dim changeSet As Boolean
			Try
				Using dbConnection = DAL.Common.GetNewConnection()
					dbConnection.Open()
					Using dbTransaction = dbConnection.BeginTransaction
						Try
							' Read before DAL.DoorGroup.Save, which can change the row state. A
							' Detached row has never been added to a table, so it is audited as
							' Created.
							Dim transactionType As SystemTransactionType = Nothing
							' Save the data to the database and set RowVersion accordingly
							If _row.RowState = DataRowState.Detached Then
								transactionType = SystemTransactionType.Created
							ElseIf _row.RowState = DataRowState.Deleted Then
								transactionType = SystemTransactionType.Deleted
							Else
								transactionType = SystemTransactionType.Updated
							End If
							DAL.DoorGroup.Save(_row, dbTransaction)
							If _assignedDoors IsNot Nothing Then _assignedDoors.Save(dbTransaction)
							If _schedules IsNot Nothing Then _schedules.Save(dbTransaction)

							'Create EplexDeviceStatus items for each door and set them to dirty
							If _syncRequired Then DAL.DeviceStatus.MarkDoorGroupDoorsDirty(Me, dbTransaction)
							' Save the system transaction
							If _propertyHistory.Count > 0 Then
								_savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Me.Parent, "", "")
								_savedSystemTransaction.Save(dbTransaction)
							End If
							dbTransaction.Commit()
							saveSuccessful = True
						Catch ex As DBConcurrencyException
							dbTransaction.Rollback()
							Throw New ValvivioConcurrencyException
						Catch ex As SqlClient.SqlException
							dbTransaction.Rollback()
							' SQL Server errors 2627 and 2601 (duplicate key) and 547 (constraint
							' conflict) mean another client changed the same data, so they are
							' reported as a concurrency failure rather than logged.
							If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
								Throw New ValvivioConcurrencyException
							Else
								ErrorManagement.LogError(ex.ToString)
								' rethrow exception
								Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
							End If
						Catch ex As Exception
							ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
							dbTransaction.Rollback()
							Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
						End Try
					End Using
				End Using
			Catch ex As SqlClient.SqlException
				ErrorManagement.LogError(ex.ToString)
				DAL.DbExtensions.DatabaseState.CanConnect = False
				Exit Sub
			End Try
			If saveSuccessful Then
				' IsNew is still true here because AcceptChanges and Refresh run afterwards.
				If IsNew AndAlso ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.EPlexVisible = False Then
					ApplicationSettings.AppSettings.CheckEplexVisibility()
				End If
				' Evaluated before AcceptChanges, while the doors saved in this transaction still
				' report IsNew. Access levels are reloaded only when at least one door was newly
				' assigned.
				If _assignedDoors Is Nothing OrElse _assignedDoors.FirstOrDefault(Function(d) d.IsNew) Is Nothing Then
					changeSet = False
				Else
					changeSet = True
				End If
				AcceptChanges()
				If changeSet Then
					Parent.AcceptChangesEPlexGroupAccessLevels(Me)
					Parent.RefreshEPlexGroupAccessLevels(Me, True)
				End If
				Refresh()
			End If
		End If
	End Sub


	Friend Overloads Sub AcceptChanges()
		If _assignedDoors IsNot Nothing Then _assignedDoors.AcceptChanges()
		If _schedules IsNot Nothing Then _schedules.AcceptChanges()
		' Skipped for a row that never joined a table.
		If _row.RowState <> DataRowState.Detached Then DAL.DoorGroup.AcceptChanges(_row)
		_propertyHistory.Clear()
		If _savedSystemTransaction IsNot Nothing Then
			_savedSystemTransaction.AcceptChanges()
			_savedSystemTransaction = Nothing
		End If
		If _deletedSystemTransaction IsNot Nothing Then
			_deletedSystemTransaction.AcceptChanges()
			_deletedSystemTransaction = Nothing
		End If
		_syncRequired = False
		_wasModified = False
	End Sub

	Public Overrides Sub RejectChanges()
		MyBase.RejectChanges()
		If _assignedDoors IsNot Nothing Then _assignedDoors.RejectChanges()
		If _schedules IsNot Nothing Then _schedules.RejectChanges()
		_propertyHistory.Clear()
		If _savedSystemTransaction IsNot Nothing Then
			_savedSystemTransaction.RejectChanges()
			_savedSystemTransaction = Nothing
		End If
		If _deletedSystemTransaction IsNot Nothing Then
			_deletedSystemTransaction.RejectChanges()
			_deletedSystemTransaction = Nothing
		End If
		RaisePropertyChangedEvents()
		' Lets the owner drop a group that was never saved. This is raised after its rows and
		' audit records have been rejected.
		If IsNew Then RaiseEvent RejectNewDoorGroup(Me)
		_syncRequired = False
		_wasModified = False
	End Sub

	Public Sub Refresh(Optional keepChanges As Boolean = False)
		Dim previousRowVersion As Long
		Dim previousWasModified As Boolean

		IsRefreshing = True
		previousWasModified = _wasModified
		previousRowVersion = Me.OriginalRowVersion
		DAL.DoorGroup.Refresh(Me.ID, keepChanges)
		' Raises property events only when the stored row version is newer than the one held
		' before the refresh.
		CheckForChanges(previousRowVersion)
		If _assignedDoors IsNot Nothing Then _assignedDoors.Refresh(keepChanges, Nothing)
		If _schedules IsNot Nothing Then _schedules.Refresh(keepChanges)
		' Handlers ignore changes while IsRefreshing is set, so the modified flag from before the
		' refresh is restored as it was. A negative previous row version means the row was never
		' saved, so both pending flags are cleared.
		_wasModified = previousWasModified
		If previousRowVersion < 0 Then
			_syncRequired = False
			_wasModified = False
		End If
		IsRefreshing = False
	End Sub

	Protected Overrides Sub RaisePropertyChangedEvents()
		MyBase.RaisePropertyChangedEvents()
		OnPropertyChanged(NameEventArgs)
		OnPropertyChanged(WasModifiedEventArgs)
	End Sub

	Public Sub EPlexArmedStatusAll(UnlockAll As Boolean)
		Dim Principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
		Dim MySystemTransaction As SystemTransaction
		' Without a ValvivioPrincipal, or when the database is flagged unreachable, nothing is
		' sent or audited and no error is raised.
		If Not Principal Is Nothing Then
			If UnlockAll Then
				If Not Principal.IsInRole("CanDisarm") Then
					Throw New SecurityException(Utils.GetResource("CanDisarm"))
				End If
			ElseIf Not Principal.IsInRole("CanArm") Then
				Throw New SecurityException(Utils.GetResource("CanArm"))
			End If
			If DAL.DbExtensions.DatabaseState.CanConnect Then
				For Each door In AssignedDoors
					' Only doors in the opposite state are toggled, so each one ends in the
					' requested state. UnlockAll True disarms and False arms.
					If Convert.ToInt32(door.ArmedStatus) = ArmedStatus.Armed AndAlso UnlockAll = True Then
						door.ToggleArmedStatus()
					ElseIf Convert.ToInt32(door.ArmedStatus) = ArmedStatus.Disarmed AndAlso UnlockAll = False Then
						door.ToggleArmedStatus()
					End If
				Next
				'set a system transaction and save it
				MySystemTransaction = New SystemTransaction(SystemTransactionType.WirelessCommandSent, Utils.GetEnumResource(If(UnlockAll, PackageType.DoorsGroupUnlock, PackageType.DoorsGroupLock)), New List(Of Object)({Me}), Me.Parent, "", Nothing)
				MySystemTransaction.Save()
			End If

		End If
	End Sub


	''' <summary>
	''' Returns False if validationErrors already held errors when it was passed in. Reading
	''' AssignedDoors creates the door list if it does not exist yet.
	''' </summary>
	Public Overloads Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
		MyBase.Validate(validationErrors)
		'EPlexDoorGroup-specific validation: If Door List has new doors also call EPlexDoor.Validate
		For Each door In AssignedDoors
			door.Validate(validationErrors)
		Next
		'DoorGroupSchedule validation now happens when changing schedule or days from the control. Never committed to database
		'without both being selected

		Return validationErrors.Count = 0
	End Function

	''' <summary>
	''' Sends a full upload command for the door group, so the next sync will
	''' send config packets for all assigned doors.
	''' </summary>
	Public Sub SyncAll()
		If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("Master") Then Throw New System.Security.SecurityException
		EPlexIntegration.SendDoorGroupCommand(Thread.CurrentPrincipal, eWirelessCommandType.FullUploadBegin, Me, 1)
		Dim t = New SystemTransaction(SystemTransactionType.WirelessCommandSent, Utils.GetEnumResource(UploadType.FullUpload), New List(Of Object)({Me}), Me.Parent, "", Nothing)
		t.Save()
	End Sub

	''' <summary>
	''' Refresh the assigned doors status for all doors in the door
	''' group that are associated with a Gateway.
	''' </summary>
	Public Sub RefreshAssignedDoorsStatus()
		If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("View-DoorStatus") Then Throw New SecurityException
		EPlexIntegration.SendDoorGroupCommand(Thread.CurrentPrincipal, eWirelessCommandType.ServerRequestDoorStatus, Me, 1)
	End Sub

	Public Overrides Function ToString() As String
		Return Name
	End Function
#End Region

#Region " Event Handlers"
	Private Sub DoorAssignmentChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
		OnPropertyChanged(AssignedDoorsEventArgs)
		If IsRefreshing = False Then _wasModified = True
	End Sub

	Private Sub SchedulesChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
		OnPropertyChanged(SchedulesEventArgs)
		If IsRefreshing = False Then
			' Schedule changes require a sync, so Save marks every door of the group dirty. Door
			' assignment changes only mark the group modified.
			_syncRequired = True
			_wasModified = True
			OnPropertyChanged(WasModifiedEventArgs)
		End If
	End Sub

	Private Sub ItemWasChanged(sender As Object)
		If IsRefreshing = False Then
			_wasModified = True
			OnPropertyChanged(WasModifiedEventArgs)
			' Only schedule item edits require a sync. Door item edits just mark the group
			' modified.
			If TypeOf sender Is DoorGroupSchedule Then _syncRequired = True
		End If
	End Sub

	''' <summary>
	''' This event handler makes sure the DataRow refers to the refreshed object
	''' </summary>
	''' <param name="r"></param>
	''' <remarks></remarks>
	Private Sub ModifiedRowDeleted(r As DataRow)
		'Need to make sure the refresh event is for this row - multiple instances are running
		If Object.Equals(r("ID"), ID) Then
			'remove old modified row from the table
			_row.Table.Rows.Remove(_row)
			_row = r
		End If
	End Sub

	Private Sub GatewayChanged(row As DataRow)
		If row Is Nothing Then Exit Sub
		Dim index As Integer

		index = AssignedDoors.ToList.FindIndex(Function(x) Object.Equals(x.ID, row("ID")))
		' FindIndex returns -1 when the changed row is not one of this group's doors.
		If index >= 0 And index < AssignedDoors.Count Then
			With AssignedDoors(index)
				.MyGatewayChanged()
			End With
		End If
	End Sub
#End Region


	''' <summary>
	''' Disable updating properties during Refresh
	''' </summary>
	''' <param name="e"></param>
	Protected Overrides Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
		' Any property other than WasModified marks the group modified and announces WasModified.
		' WasModified itself is excluded because announcing it calls this method again, which
		' would recurse without end. Nothing is marked while IsRefreshing is set.
		If e.PropertyName.Contains("WasModified") = False AndAlso Me.IsRefreshing = False Then
			_wasModified = True
			OnPropertyChanged(WasModifiedEventArgs)
		End If
		MyBase.OnPropertyChanged(e)
	End Sub
End Class
