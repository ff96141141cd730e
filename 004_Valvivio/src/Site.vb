Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations
Imports System.Text.RegularExpressions
Imports System.ServiceProcess
Imports System.Security
Imports System.Data.Common
Imports Valvivio.ApplicationSettings


''' <summary>
''' Business object for one site, backed by a single DataRow. Child lists are created on first read,
''' and only lists already created take part in delete, accept and reject.
''' </summary>
<DataContract()>
Public Class Site
	Inherits UniqueBase

#Region "Construction and Destruction"

	''' <summary>
	''' Wraps an existing row. Unlike the new-site constructor, it does not queue anti-passback
	''' comms.
	''' </summary>
	Protected Friend Sub New(ByVal row As DataRow)
		MyBase.New(row)
		'add events to listen for changes in its own properties
		AddHandler PropertyChanged, AddressOf PropertyWasChanged
		'add event to listen for changes to whether the user is enrolled in the site
		AddHandler DAL.Site.SiteChanged, AddressOf OnSiteChanged
	End Sub

	''' <summary>
	''' Builds a new unsaved site with defaults: a name from the enrolled site count plus one (three
	''' enrolled sites give "… # 4"), number 0, the NotApplicable default time zone, auto update on,
	''' master PIN 0 and anti-passback reset NotSet.
	''' </summary>
	Protected Friend Sub New()
		MyBase.New(DAL.Site.Create())
		' TryCast yields Nothing for any other principal type, and reading EnrolledSites then
		' throws, so a ValvivioPrincipal must be current.
		Name = String.Format("{0} # {1}", GetResource("Site"), TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.Count + 1)
		_row("Number") = 0
		_row("Deleted") = False
		_timeZones = New TimeZoneSettingsBySiteList(Me)
		_row("DefaultTimeZone_ID") = TimeZone.NotApplicable.ID
		_row("AutoUpdate") = True
		_row("PollingSuspended") = False
		_row("ADAgent") = False
		_row("ExtendedMemory") = False
		_row("ResetAntiPassbackTime") = Enums.ResetAntiPassback.NotSet
		_row("EPlexMasterPIN") = 00000000
		' Set a random 8 digit code to use
		Dim rand As New Random(System.DateTime.UtcNow.Ticks Mod System.Int32.MaxValue)
		' The upper bound of Next is exclusive, so the code lies between 1 and 99999998 and is
		' padded to eight characters; for example, 4521 becomes "00004521".
		_row("SiteCode") = rand.Next(1, 99999999).ToString.PadLeft(8, "0")

		' comms package gets sent any time a controller or a panel changes
		_getCommsPackage = True
		'add event to listen for changes in its own properties
		AddHandler PropertyChanged, AddressOf PropertyWasChanged
		'add event to listen for changes to whether the user is enrolled in the site
		AddHandler DAL.Site.SiteChanged, AddressOf OnSiteChanged
	End Sub

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				RemoveHandler PropertyChanged, AddressOf PropertyWasChanged
				' DAL.Site.SiteChanged is a shared event, so its handler list keeps this site
				' referenced until the handler is removed.
				RemoveHandler DAL.Site.SiteChanged, AddressOf OnSiteChanged

				If _photos IsNot Nothing Then
					RemoveHandler _photos.CollectionChanged, AddressOf SitePhotoCollectionHasChanged
					_photos.Dispose()
					_photos = Nothing
				End If
				If _panels IsNot Nothing Then
					RemoveHandler _panels.CollectionChanged, AddressOf PanelsCollectionChanged
					_panels.Clear()
					_panels = Nothing
				End If
				If _groups IsNot Nothing Then
					_groups.Dispose()
				End If
				If _assignedUsers IsNot Nothing Then
					_assignedUsers.Dispose()
					_assignedUsers = Nothing
				End If
			End If
		End If
		MyBase.Dispose(disposing)
		' The Name getter reads disposedValue and returns an empty name once it is set.
		disposedValue = True
	End Sub

#End Region


	Private _deletedSystemTransaction As SystemTransaction = Nothing
	Private _savedSystemTransaction As SystemTransaction = Nothing

	Private _deletedDoorGroupAccessRows As List(Of DataRow)
	Private _deletedElevatorGroupAccessRows As List(Of DataRow)
	Private _deletedEPlexGroupAccessRows As List(Of DataRow)

	Private _activeDirAgent As ADAgent

#Region "Property Change Notification"

	Protected Shared ReadOnly AutoUpdateEventArgs As New ComponentModel.PropertyChangedEventArgs("AutoUpdate")
	Protected Shared ReadOnly DescriptionEventArgs As New ComponentModel.PropertyChangedEventArgs("Description")
	Protected Shared ReadOnly DefaultTimeZoneEventArgs As New ComponentModel.PropertyChangedEventArgs("DefaultTimeZone")
	Protected Shared ReadOnly NameEventArgs As New ComponentModel.PropertyChangedEventArgs("Name")
	Protected Shared ReadOnly DisplayNameEventArgs As New ComponentModel.PropertyChangedEventArgs("DisplayName")
	Protected Shared ReadOnly PhotoEventArgs As New ComponentModel.PropertyChangedEventArgs("Photo")
	Protected Shared ReadOnly PollingSuspendedEventArgs As New ComponentModel.PropertyChangedEventArgs("PollingSuspended")
	Protected Shared ReadOnly ActiveDirAgentEventArgs As New ComponentModel.PropertyChangedEventArgs("ActiveDirAgent")
	Protected Shared ReadOnly ExtendedMemoryEventArgs As New ComponentModel.PropertyChangedEventArgs("ExtendedMemory")
	Protected Shared ReadOnly ResetAntiPassbackTimeEventArgs As New ComponentModel.PropertyChangedEventArgs("ResetAntiPassbackTime")
	Protected Shared ReadOnly EPlexMasterPINEventArgs As New ComponentModel.PropertyChangedEventArgs("EPlexMasterPIN")
	Protected Shared ReadOnly NumberOfCredentialsEventArgs As New ComponentModel.PropertyChangedEventArgs("NumberOfCredentials")
	Protected Shared ReadOnly EPlexMasterCardNumberEventArgs As New ComponentModel.PropertyChangedEventArgs("EPlexMasterCardNumber")
	Protected Shared ReadOnly CustomUniqueIdentifierEventArgs As New ComponentModel.PropertyChangedEventArgs("CustomUniqueIdentifier")
	Protected Shared ReadOnly SiteNotesEventArgs As New ComponentModel.PropertyChangedEventArgs("SiteNotes")
	Protected Shared ReadOnly DefaultCredentialTypeEventArgs As New ComponentModel.PropertyChangedEventArgs("DefaultCredentialType")

#End Region


#Region "Properties"

	Public Const MaxGroups As Integer = 511
	Public Const BankFloors As Integer = 16
	Public Const MaximumBankFloors As Integer = 40
	Public Const MaxCredentialsPerSite As Integer = 45000
	Public Const MaxExtendedCredentialsPerSite As Integer = 90000

	''' <summary>
	''' As credentials are added and removed from the list member, they are also added or removed
	''' from these lists of added and removed item credential links. These listing of credential links
	''' is refered to on saving, to determine if comms should be created.
	''' Once saving has occured, then these lists are made Empty, so that the list on the server matches
	''' the lists internally. If a save operation is not successful and the user opts to recover the
	''' contents, then any links saved here from credentials added or removed access to the item will
	''' need to be either "added" or "removed" again if the user interacts with the list.
	''' </summary>
	Friend ReadOnly Property AddedCredentialIDs() As List(Of Guid)
		Get
			If _addedCredentialIDs Is Nothing Then _addedCredentialIDs = New List(Of Guid)
			Return _addedCredentialIDs
		End Get
	End Property
	Private _addedCredentialIDs As List(Of Guid)

	Friend ReadOnly Property RemovedCredentialIDs() As List(Of Guid)
		Get
			If _removedCredentialIDs Is Nothing Then _removedCredentialIDs = New List(Of Guid)
			Return _removedCredentialIDs
		End Get
	End Property
	Private _removedCredentialIDs As List(Of Guid)

	''' <summary>
	''' Adds or removes credentialID to/from the RemoveCredentialIDs or AddedCredentialIDs list.
	''' If a credentialID is in the AddedCredentialIDs list and is added, then it is taken off the
	''' AddedCredentialIDs list and likewise with the RemovedCredentialIDS list.
	''' </summary>
	''' <param name="credentialID"></param>
	''' <remarks>Note that this function should be preceed if the list operation occurs on this side
	''' of the WCF connections. If it occurs on the server side instead, the a Save_CredentialChanges serverside method
	''' should be called to manage this list instead.</remarks>
	Friend Sub AddCredentialSetting(ByVal credentialID As Guid)
		'determine if the item should be removed from the RemovedCredentialIDs list
		If RemovedCredentialIDs.Contains(credentialID) Then
			RemovedCredentialIDs.Remove(credentialID)
		ElseIf AddedCredentialIDs.Contains(credentialID) = False Then
			AddedCredentialIDs.Add(credentialID)
		End If
	End Sub

	Friend Sub RemoveCredentialSetting(ByVal credentialID As Guid)
		'determine if the item should be removed from the AddedCredentialIDs list
		If AddedCredentialIDs.Contains(credentialID) Then
			AddedCredentialIDs.Remove(credentialID)
		ElseIf RemovedCredentialIDs.Contains(credentialID) = False Then
			RemovedCredentialIDs.Add(credentialID)
		End If
	End Sub

	''' <summary>
	''' Once a change has been applied, the ID is dropped from whichever list holds it; an ID in
	''' neither list is ignored.
	''' </summary>
	Friend Sub AcceptCredentialSetting(ByVal credentialID As Guid)
		If AddedCredentialIDs.Contains(credentialID) Then
			AddedCredentialIDs.Remove(credentialID)
		ElseIf RemovedCredentialIDs.Contains(credentialID) Then
			RemovedCredentialIDs.Remove(credentialID)
		End If
	End Sub

	Friend Sub RejectCredentialSetting(credentialID As Guid)
		' Rejecting also just forgets the pending entry; the list the credential was added to or
		' removed from is not restored here.
		AcceptCredentialSetting(credentialID)
	End Sub

	Friend Function SiteAtMaxCredentials() As Boolean
		Dim numberOfCredentials As Integer = 0
		numberOfCredentials = DAL.JoinCredentialSettingsBySite.GetCredentialCount(Me)
		' Counts from the database on each call. The limit is 45,000 credentials, or 90,000 with
		' ExtendedMemory, and the site already reports full at exactly the limit.
		Return numberOfCredentials >= If(Me.ExtendedMemory, MaxExtendedCredentialsPerSite, MaxCredentialsPerSite)
	End Function

	<Required(ErrorMessageResourceName:="RequiredAutoUpdate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property AutoUpdate() As Boolean
		Get
			Return If(IsDBNull(_row("AutoUpdate")) = True, False, _row("AutoUpdate"))
		End Get
		Set(ByVal value As Boolean)
			_propertyHistory.Add("AutoUpdate", AutoUpdate, Me, False, "", True, Nothing)
			_row("AutoUpdate") = value
			OnPropertyChanged(AutoUpdateEventArgs)
		End Set
	End Property

	Friend ReadOnly Property DefaultTimeZoneID() As Guid
		Get
			Return _row("DefaultTimeZone_ID")
		End Get
	End Property

	Public Property DefaultTimeZone() As TimeZone
		Get
			' Any stored ID other than NotApplicable reads as AllDay.
			If TimeZone.NotApplicable.ID.Equals(_row("DefaultTimeZone_ID")) Then
				Return TimeZone.NotApplicable
			Else
				Return TimeZone.AllDay
			End If
		End Get
		Set(ByVal value As TimeZone)
			' Nothing is ignored without error, and only NotApplicable and AllDay are accepted.
			If value Is Nothing Then Exit Property
			If Not (value = TimeZone.NotApplicable Or value = TimeZone.AllDay) Then Throw New ArgumentException(Nothing, GetResource("SelectDefaultTimeZone"))
			_propertyHistory.Add("DefaultTimeZone", DefaultTimeZone, Me, False, "", True, Nothing)
			_row("DefaultTimeZone_ID") = value.ID
			OnPropertyChanged(DefaultTimeZoneEventArgs)
		End Set
	End Property

	<DataMember(Name:="Description", Order:=1, EmitDefaultValue:=False), StringLength(255, ErrorMessageResourceName:="LengthDescription", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Description() As String
		Get
			Return If(IsDBNull(_row("Description")) = True, String.Empty, _row("Description").ToString)
		End Get
		Set(ByVal value As String)
			Validator.ValidateProperty(value, DescriptionValidationContext)
			_propertyHistory.Add("Description", Description, Me, False, "", True, Nothing)
			_row("Description") = value
			OnPropertyChanged(DescriptionEventArgs)
		End Set
	End Property
	Private DescriptionValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Description"}

	<DataMember(Name:="Name", Order:=0), Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), StringLength(100, ErrorMessageResourceName:="LengthSiteName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Name() As String
		Get
			Dim siteName As String = String.Empty
			' Exceptions while reading are swallowed and an empty name is returned, including
			' after Dispose.
			Try
				siteName = If(disposedValue OrElse IsDBNull(_row("Name")) = True, String.Empty, _row("Name"))
			Catch ex As Exception
			End Try
			Return siteName
		End Get
		Set(ByVal value As String)
			Validator.ValidateProperty(value, NameValidationContext)
			_propertyHistory.Add("Name", Name, Me, True, "", True, Nothing)
			_row("Name") = value
			OnPropertyChanged(NameEventArgs)
			' DisplayName is built from Name, so it is notified as well.
			OnPropertyChanged(DisplayNameEventArgs)
		End Set
	End Property
	Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}

	Public ReadOnly Property DisplayName As String
		Get
			Try
				' For example, identifier "X1" and name "Main" give "(X1) Main". Any exception
				' yields an empty string.
				If AppSettings.CustomSiteIdentifier.IsEnabled AndAlso AppSettings.CustomSiteIdentifier.DisplayInObjectName AndAlso Not String.IsNullOrEmpty(CustomUniqueIdentifier) Then
					Return String.Format("({0}) {1}", CustomUniqueIdentifier, Name)
				Else
					Return Name
				End If
			Catch ex As Exception
				Return ""
			End Try
		End Get
	End Property

	<Required(ErrorMessageResourceName:="RequiredEPlexMasterPIN", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), Range(0, 99999999, ErrorMessageResourceName:="RequiredEPlexMasterPIN", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property EPlexMasterPIN() As Integer
		Get
			Return If(IsDBNull(_row("EPlexMasterPIN")) = True, 0, _row("EPlexMasterPIN"))
		End Get
		Set(ByVal value As Integer)
			' Only Master or Administrator may change the master PIN, and this check runs before
			' any validation.
			If Threading.Thread.CurrentPrincipal.IsInRole("Master") = False AndAlso Threading.Thread.CurrentPrincipal.IsInRole("Administrator") = False Then
				Throw New Security.SecurityException(GetDataValidationResource("NoFeaturePermission"))
			End If
			' The Range attribute limits the PIN to 0 through 99999999, that is, at most eight
			' digits.
			Validator.ValidateProperty(value, EPlexMasterPINValidationContext)

			'if the below is true then a validation exception will be thrown
			If (value = 12345678) Then
				Throw New ValidationException(GetDataValidationResource("MasterPINCannotBeDefault"))
			End If

			' Zero means no master PIN, so the uniqueness check is skipped. The PIN is padded to
			' eight digits and its first five are taken; for example, 98765432 gives 98765 and
			' 4321 gives "00004", which is 4.
			If value > 0 Then ' check for pin unicity only if a master PIN was set
				Dim siteCode As Integer = Left(value.ToString.PadLeft(8, "0"), 5)
				Dim credentialID As Guid = Guid.Empty
				Dim sites As New List(Of Guid)
				sites.Add(Me.ID)

				If DAL.Credential.PINExists(siteCode, credentialID, sites) Then
					Throw New ValidationException(GetDataValidationResource("PINAlreadyUsed"))
				End If
			End If

			'if the above is false then we log the change since the AutoUpdate clients will automatically get this from the database and we don't want to send
			'comms packages for it
			_propertyHistory.Add("EPlexMasterPIN", "", Me, True, "", False, Nothing)
			_row("EPlexMasterPIN") = value
			OnPropertyChanged(EPlexMasterPINEventArgs)
		End Set
	End Property
	Private EPlexMasterPINValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EPlexMasterPIN"}

	Private _alarmWatch As AlarmWatch
	Public ReadOnly Property AlarmWatch() As AlarmWatch
		Get
			If _alarmWatch Is Nothing Then
				_alarmWatch = DAL.AlarmWatch.GetAlarmWatch(Me)
			End If
			Return _alarmWatch
		End Get
	End Property

	'Total People By Hour Report
	Private _totalPeopleByHourReport As TotalPeopleByHourReport
	Public ReadOnly Property TotalPeopleByHourReport() As TotalPeopleByHourReport
		Get
			If _totalPeopleByHourReport Is Nothing Then
				_totalPeopleByHourReport = DAL.TotalPeopleByHourReport.GetTotalPeopleByHourReport(Me)
			End If
			Return _totalPeopleByHourReport
		End Get
	End Property

	Public Property Photo() As ValvivioImage
		Get
			'sites will either have zero or one photos. It will no longer
			'allow for sites to have more than one
			If _photos Is Nothing Then
				_photos = New ValvivioImageList(Me)
				AddHandler _photos.CollectionChanged, AddressOf SitePhotoCollectionHasChanged
			End If

			If _photos.Count <> 0 Then
				Return _photos(0)
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal value As ValvivioImage)
			If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
			' The site keeps at most one photo. Setting a value replaces it, and Nothing removes
			' it.
			If value IsNot Nothing And _photos.Count = 0 Then
				_photos.Add(value)
			Else
				If _photos.Count > 0 Then _photos.Remove(_photos(0))
				If value IsNot Nothing Then _photos.Add(value)
			End If

			OnPropertyChanged(PhotoEventArgs)
		End Set
	End Property
	Private _photos As ValvivioImageList

	<Required(ErrorMessageResourceName:="RequiredPollingSuspended", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property PollingSuspended() As Boolean
		Get
			Return If(IsDBNull(_row("PollingSuspended")) = True, False, _row("PollingSuspended"))
		End Get
		Set(ByVal value As Boolean)
			_propertyHistory.Add("PollingSuspended", PollingSuspended, Me, False, "", True, Nothing)
			_row("PollingSuspended") = value
			OnPropertyChanged(PollingSuspendedEventArgs)
		End Set
	End Property

	Public Property NumberOfCredentials() As Integer
		Get
			' Zero doubles as "not loaded", so a site with no credentials queries the database on
			' every read. A non-zero value assigned through the setter is returned as it is.
			If _numberOfCredentials = Nothing Then
				_numberOfCredentials = DAL.JoinCredentialSettingsBySite.GetSiteCredentialCount(Me.ID)
			End If
			Return (_numberOfCredentials)
		End Get
		Set(ByVal value As Integer)
			_numberOfCredentials = value
			OnPropertyChanged(NumberOfCredentialsEventArgs)
		End Set
	End Property
	Private _numberOfCredentials As Integer

	''' <summary>
	''' Adds site-specific messages to the base validation message. Each extra check runs only when
	''' the base returned no message, so the base message takes priority.
	''' </summary>
	Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
		Get
			Dim s As String = MyBase.Item(propertyName)
			Dim tmpGuid As String
			Select Case propertyName
				Case "AutoUpdate", "DefaultTimeZone", "Description", "Name", "PollingSuspended"
					If String.IsNullOrEmpty(s) Then
						Select Case propertyName
							Case "DefaultTimeZone"
								With _row
									' Reading a column of a deleted row, or of a detached row
									' without a proposed version, throws, so those states skip the
									' time zone check.
									If .RowState <> DataRowState.Deleted Then
										If .RowState <> DataRowState.Detached OrElse .HasVersion(DataRowVersion.Proposed) Then
											If Not TimeZone.NotApplicable.ID.Equals(.Item("DefaultTimeZone_ID")) And Not TimeZone.AllDay.ID.Equals(.Item("DefaultTimeZone_ID")) Then
												s = GetResource("SelectDefaultTimeZone")
											End If
										End If
									End If
								End With
						End Select
					End If

				Case "CustomUniqueIdentifier"
					If String.IsNullOrEmpty(s) Then
						If AppSettings.CustomSiteIdentifier.IsEnabled Then
							If AppSettings.CustomSiteIdentifier.IsRequired Then
								'require the value if the above is set
								If String.IsNullOrEmpty(CustomUniqueIdentifier) Then s = GetResource("CustomUniqueIdentifierRequired")
							End If
							'if the value is still empty then carry on to check if it is unique
							If String.IsNullOrEmpty(s) Then
								'check if the desired value is actually different from the current, otherwise the user gets an error for just tabbing through then property
								tmpGuid = String.Empty
								' A new row has no Original version, so every non-empty identifier
								' on a new site is checked for uniqueness.
								If _row.HasVersion(DataRowVersion.Original) Then
									If Not IsDBNull(_row("CustomID", DataRowVersion.Original)) Then
										tmpGuid = _row("CustomID", DataRowVersion.Original)
									End If
								End If
								'check that the string that we want to use is not already used unless it is something we already have as the current value held in the db
								If String.Compare(CustomUniqueIdentifier, tmpGuid, True) <> 0 Then
									If (Not String.IsNullOrEmpty(CustomUniqueIdentifier)) Then
										If (DAL.Site.CustomSiteIDExists(CustomUniqueIdentifier)) Then
											s = GetResource("CustomUniqueIdentifierAlreadyUsed")
										End If
									End If
								End If
							End If
						End If
					End If

				Case "Photo"
				' Applies the same rules as the EPlexMasterPIN setter, but returns a message
				' instead of throwing.
				Case "EPlexMasterPIN"
					If String.IsNullOrEmpty(s) Then
						If EPlexMasterPIN = 12345678 Then
							'if the below is true then a validation exception will be thrown
							s = GetDataValidationResource("MasterPINCannotBeDefault")
						End If

						If EPlexMasterPIN > 0 Then ' check for pin unicity only if a master PIN was set
							Dim siteCode As Integer = Left(EPlexMasterPIN.ToString.PadLeft(8, "0"), 5)
							Dim credentialID As Guid = Guid.Empty
							Dim sites As New List(Of Guid)
							sites.Add(Me.ID)

							If DAL.Credential.PINExists(siteCode, credentialID, sites) Then
								s = GetDataValidationResource("PINAlreadyUsed")
							End If
						End If
					End If
			End Select
			Return s
		End Get
	End Property

	''' <summary>
	''' Only the site row, the photos and the assigned users count; child lists such as panels or
	''' access levels do not.
	''' </summary>
	Public Overrides ReadOnly Property WasModified() As Boolean
		Get
			Dim wasMod As Boolean = _row.RowState <> DataRowState.Unchanged
			If wasMod = False AndAlso _photos IsNot Nothing Then wasMod = _photos.WasModified
			If wasMod = False AndAlso _assignedUsers IsNot Nothing Then wasMod = _assignedUsers.WasModified
			Return wasMod
		End Get
	End Property

	''' <summary>
	''' Holds the numbers from 1 up to the largest user count of any ICU panel; for example, ICUs
	''' with 8 and 16 users give 1 to 16. It is built on first read from Panels, which loads the
	''' panel list.
	''' </summary>
	Public ReadOnly Property IntrusionUsers() As List(Of Integer)
		Get
			If _intrusionUsers Is Nothing Then
				_intrusionUsers = New List(Of Integer)

				Dim listOfIcus = From p As Panel In Me.Panels Where p.GetType Is GetType(ICU) Select CType(p, ICU)
				If listOfIcus.Count > 0 Then
					For index As Integer = 1 To listOfIcus.Max(Function(p) p.Users.Count)
						_intrusionUsers.Add(index)
					Next
				End If
			End If
			Return _intrusionUsers
		End Get
	End Property
	Private _intrusionUsers As List(Of Integer)

	Public Property ActiveDirAgent() As Boolean
		Get
			Return If(IsDBNull(_row("ADAgent")) = True, False, _row("ADAgent"))
		End Get
		Set(ByVal value As Boolean)
			_propertyHistory.Add("ActiveDirAgent", ActiveDirAgent, Me, False, "", True, Nothing)
			_row("ADAgent") = value
			OnPropertyChanged(ActiveDirAgentEventArgs)
		End Set
	End Property

	Public Property ExtendedMemory() As Boolean
		Get
			Return If(IsDBNull(_row("ExtendedMemory")) = True, False, _row("ExtendedMemory"))
		End Get
		Set(ByVal value As Boolean)
			_propertyHistory.Add("ExtendedMemory", ExtendedMemory, Me, True, "", True, Nothing)
			_row("ExtendedMemory") = value
			OnPropertyChanged(ExtendedMemoryEventArgs)
		End Set
	End Property

	Public Property ResetAntiPassbackTime() As Enums.ResetAntiPassback
		Get
			Return If(IsDBNull(_row("ResetAntiPassbackTime")) = True, Enums.ResetAntiPassback.NotSet, _row("ResetAntiPassbackTime"))
		End Get
		Set(ByVal value As Enums.ResetAntiPassback)
			_propertyHistory.Add("ResetAntiPassbackTime", ResetAntiPassbackTime, Me, True, "", True, Nothing)
			_row("ResetAntiPassbackTime") = value
			OnPropertyChanged(ResetAntiPassbackTimeEventArgs)
		End Set
	End Property


	Public ReadOnly Property EPlexMasterCardNumber() As String
		Get
			Return If(IsDBNull(_row("CardNumber")) = True, Nothing, _row("CardNumber"))
		End Get
	End Property

	Public ReadOnly Property NumberOfActiveCredentials() As Integer
		Get
			Return DAL.Site.GetActiveCredentialCount(ID)
		End Get
	End Property

	Public ReadOnly Property NumberOfInactiveCredentials() As Integer
		Get
			Return DAL.Site.GetInactiveCredentialCount(ID)
		End Get
	End Property

	Public ReadOnly Property NumberOfActiveGroups() As Integer
		Get
			Return DAL.Site.GetActiveGroupCount(ID)
		End Get
	End Property

	Public ReadOnly Property AssignedUsers() As ValvivioPrincipalList
		Get
			Dim currentUser As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
			' loadSiteUsers runs on every read, but its result is used only to create the list the
			' first time.
			Dim users As List(Of ValvivioPrincipal) = loadSiteUsers(currentUser)
			If _assignedUsers Is Nothing AndAlso currentUser IsNot Nothing AndAlso users IsNot Nothing Then _assignedUsers = New ValvivioPrincipalList(users, Me)
			Return _assignedUsers
		End Get
	End Property
	Private _assignedUsers As ValvivioPrincipalList

	Private Function loadSiteUsers(currentUser As ValvivioPrincipal) As List(Of ValvivioPrincipal)
		Dim siteUsers As List(Of ValvivioPrincipal) = Nothing
		' A new site has no stored users, so the defaults come from the current user's preference,
		' and the current user is never included. A preference value not listed here leaves the
		' result Nothing, and AssignedUsers then stays Nothing.
		If Me.IsNew Then
			Select Case currentUser.Preferences.DefaultUsersSelectedOnCreateSite
				Case Enums.CreateSiteDefaultSelectedUsers.AdministratorsAndMasters
					siteUsers = (From p As ValvivioPrincipal In currentUser.Principals Where (p.Type = Enums.UserType.Administrator Or p.Type = Enums.UserType.Master) AndAlso p.ID.Equals(currentUser.ID) = False).ToList
				Case Enums.CreateSiteDefaultSelectedUsers.MastersOnly
					siteUsers = (From p As ValvivioPrincipal In currentUser.Principals Where p.Type = Enums.UserType.Master AndAlso p.ID.Equals(currentUser.ID) = False).ToList
				Case Enums.CreateSiteDefaultSelectedUsers.UsersAdministratorsAndMasters
					siteUsers = (From p As ValvivioPrincipal In currentUser.Principals Where (p.Type = Enums.UserType.Administrator Or p.Type = Enums.UserType.Master Or p.Type = Enums.UserType.User) AndAlso p.ID.Equals(currentUser.ID) = False).ToList
				Case Enums.CreateSiteDefaultSelectedUsers.All
					siteUsers = (From p As ValvivioPrincipal In currentUser.Principals Where p.ID.Equals(currentUser.ID) = False).ToList
				Case Enums.CreateSiteDefaultSelectedUsers.None
					siteUsers = New List(Of ValvivioPrincipal)
			End Select
		Else
			'if the site is not new then get the users already in site
			siteUsers = DAL.JoinValvivioPrincipalSites.GetUsersInSite(Me.ID)
		End If
		Return siteUsers
	End Function

	<DataMember(Name:="CustomUniqueIdentifier", Order:=0), StringLength(255, ErrorMessageResourceName:="LengthCustomUniqueIdentifier", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property CustomUniqueIdentifier() As String
		Get
			Return If(IsDBNull(_row("CustomID")) = True, String.Empty, _row("CustomID"))
		End Get
		Set(ByVal value As String)
			'if the feature is not currently enabled then throw an exception showing it is not enabled
			If AppSettings.CustomSiteIdentifier.IsEnabled = False Then Throw New ArgumentException(GetResource("CustomUniqueIdentifierNotEnabled"))

			'make sure that any validation attributes place need to be met
			Validator.ValidateProperty(value, CustomUniqueIdentifierValidationContext)

			'if this is supposed to be required then check that a value is passed in
			If AppSettings.CustomSiteIdentifier.IsRequired AndAlso String.IsNullOrEmpty(value) Then
				Throw New ArgumentException(GetResource("CustomUniqueIdentifierRequired"))
			End If

			'check if the desired value is actually different from the current, otherwise the user gets an error for just tabbing through then property
			Dim checkCurrentValue As String = String.Empty
			If _row.HasVersion(DataRowVersion.Original) Then
				If Not IsDBNull(_row("CustomID", DataRowVersion.Original)) Then
					checkCurrentValue = _row("CustomID", DataRowVersion.Original)
				End If
			End If

			If Not String.IsNullOrEmpty(value) Then
				' An empty InputMask means no format check is made.
				If Not String.IsNullOrEmpty(AppSettings.CustomSiteIdentifier.InputMask) Then
					'Check the input that is passed in to make sure it meets the regex mask provided
					Dim valvivioMask As New Regex(AppSettings.CustomSiteIdentifier.InputMask)
					If Not valvivioMask.IsMatch(value) Then
						If SoftwareRegistration.IsCYVORIALicense = False Then
							Throw New ArgumentException(GetResource("CustomIDRegexFail"))
						Else
							Throw New ArgumentException(($"{GetResource("CustomIDRegexFail")} It should be 3 letters followed by 5 numbers."))
						End If
					End If
				End If
			End If

			'check that the string that we want to use is not already used unless it is something we already have as the current value held in the db
			If String.Compare(If(value, String.Empty).Trim, checkCurrentValue, True) <> 0 Then
				If (Not String.IsNullOrEmpty(value)) Then
					If (DAL.Site.CustomSiteIDExists(value)) Then
						Throw New ArgumentException(GetResource("CustomUniqueIdentifierAlreadyUsed"))
					End If
				End If

			End If
			_propertyHistory.Add("CustomUniqueIdentifier", CustomUniqueIdentifier, Me, True, "", True, Nothing)
			_row("CustomID") = If(value Is Nothing, CObj(DBNull.Value), value.Trim)
			OnPropertyChanged(CustomUniqueIdentifierEventArgs)
			'if the feature is enabled and displaying in object name is set ensure the property changed event is fired at the base level on this property.
			'This will capture this and push an event for the Dsiplay Name if either of these are changed which is that is to be raised
			OnPropertyChanged(DisplayNameEventArgs)
		End Set
	End Property

	Private CustomUniqueIdentifierValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CustomUniqueIdentifier"}

	<StringLength(500, ErrorMessageResourceName:="LengthCustomUniqueIdentifier", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property SiteNotes() As String
		Get
			Return If(IsDBNull(_row("SiteNotes")) = True, String.Empty, _row("SiteNotes"))
		End Get
		Set(ByVal value As String)
			_propertyHistory.Add("SiteNotes", SiteNotes, Me, False, "", True, Nothing)
			_row("SiteNotes") = If(value Is Nothing, CObj(DBNull.Value), value.Trim)
			OnPropertyChanged(SiteNotesEventArgs)
		End Set
	End Property
	Private SiteNotesValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SiteNotes"}

	Public Property DefaultCredentialType() As Enums.CredentialType
		Get
			If Not IsDBNull(_row("DefaultCredentialType")) Then
				Return _row("DefaultCredentialType")
			End If
			Return Enums.CredentialType.Valvivio
		End Get
		Set(ByVal value As Enums.CredentialType)
			_propertyHistory.Add("DefaultCredentialType", DefaultCredentialType, Me, False, "", True, Nothing)
			_row("DefaultCredentialType") = CInt(value)
			OnPropertyChanged(DefaultCredentialTypeEventArgs)
		End Set
	End Property

#Region "Has a hasMany relationship also"

	Public ReadOnly Property Banks() As BankList
		Get
			If _banks Is Nothing Then _banks = New BankList(Me)
			Return _banks
		End Get
	End Property
	Private _banks As BankList

	Public ReadOnly Property DoorGroupAccessLevels() As DoorGroupAccessLevelList
		Get
			If _doorGroupAccessLevels Is Nothing Then _doorGroupAccessLevels = New DoorGroupAccessLevelList(Me)
			Return _doorGroupAccessLevels
		End Get
	End Property
	Private _doorGroupAccessLevels As DoorGroupAccessLevelList

	Public ReadOnly Property EPlexGroupAccessLevels() As EPlexGroupAccessLevelList
		Get
			If _ePlexGroupAccessLevels Is Nothing Then _ePlexGroupAccessLevels = New EPlexGroupAccessLevelList(Me)
			Return _ePlexGroupAccessLevels
		End Get
	End Property
	Private _ePlexGroupAccessLevels As EPlexGroupAccessLevelList

	Public ReadOnly Property ElevatorGroupAccessLevels() As ElevatorGroupAccessLevelList
		Get
			If _elevatorGroupAccessLevels Is Nothing Then _elevatorGroupAccessLevels = New ElevatorGroupAccessLevelList(Me)
			Return _elevatorGroupAccessLevels
		End Get
	End Property
	Private _elevatorGroupAccessLevels As ElevatorGroupAccessLevelList

	Public ReadOnly Property Groups() As GroupList
		Get
			If _groups Is Nothing Then _groups = New GroupList(Me)
			Return _groups
		End Get
	End Property
	Private _groups As GroupList

	Public ReadOnly Property Holidays() As SiteHolidayList
		Get
			If _holidays Is Nothing Then _holidays = New SiteHolidayList(Me)
			Return _holidays
		End Get
	End Property
	Private _holidays As SiteHolidayList

	Public ReadOnly Property Maps() As MapList
		Get
			If _maps Is Nothing Then _maps = New MapList(Me)
			Return _maps
		End Get
	End Property
	Private _maps As MapList

	Public ReadOnly Property OptionalFields() As OptionalFieldList
		Get
			If _optionalFields Is Nothing Then _optionalFields = New OptionalFieldList(Me)
			Return _optionalFields
		End Get
	End Property
	Private _optionalFields As OptionalFieldList

	Public ReadOnly Property Panels() As PanelList
		Get
			If _panels Is Nothing Then
				_panels = New PanelList(Me)
				'add event to listen for changes to panels in the list
				AddHandler _panels.CollectionChanged, AddressOf PanelsCollectionChanged
			End If
			Return _panels
		End Get
	End Property
	Private _panels As PanelList

	Public ReadOnly Property Priorities() As PriorityList
		Get
			If _priorities Is Nothing Then _priorities = New PriorityList(Me)
			Return _priorities
		End Get
	End Property
	Private _priorities As PriorityList

	Public ReadOnly Property Sounds() As SoundList
		Get
			If _sounds Is Nothing Then _sounds = New SoundList(Me)
			Return _sounds
		End Get
	End Property
	Private _sounds As SoundList

	Public ReadOnly Property TimeZones() As TimeZoneSettingsBySiteList
		Get
			If _timeZones Is Nothing Then _timeZones = New TimeZoneSettingsBySiteList(Me)
			Return _timeZones
		End Get
	End Property
	Private _timeZones As TimeZoneSettingsBySiteList

	Public ReadOnly Property TransactionSettings() As TransactionSettingsList
		Get
			If _transactionSettings Is Nothing Then _transactionSettings = New TransactionSettingsList(Me)
			Return _transactionSettings
		End Get
	End Property
	Private _transactionSettings As TransactionSettingsList

	Public ReadOnly Property VideoDevices() As VideoDeviceList
		Get
			If _videoDevices Is Nothing Then _videoDevices = New VideoDeviceList(Me)
			Return _videoDevices
		End Get
	End Property
	Private _videoDevices As VideoDeviceList

	Private _zoneNumbers As IntrusionZone

	Private _intrusionUser As IntrusionUser

#End Region

#End Region

	Public ReadOnly Property DoorGroups() As DoorGroupList
		Get
			If _doorGroups Is Nothing Then _doorGroups = New DoorGroupList(Me)
			Return _doorGroups
		End Get
	End Property
	Private _doorGroups As DoorGroupList

	Private _getCommsPackage As Boolean = False
	Private _commsSiteRows As New List(Of DataRow)

	Public ReadOnly Property Masks() As KONEGlobalMaskList
		Get
			' Not created once the site row is deleted, so this can return Nothing.
			If _row.RowState <> DataRowState.Deleted AndAlso _masks Is Nothing Then _masks = New KONEGlobalMaskList(Me)
			Return _masks
		End Get
	End Property
	Private _masks As KONEGlobalMaskList


#Region "Validate"

	Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
		' The given list is cleared first. A Nothing argument gets a local list the caller cannot
		' see, so the return value is then the only result.
		If validationErrors IsNot Nothing Then
			validationErrors.Clear()
		Else
			validationErrors = New List(Of ValvivioValidationError)
		End If

		MyBase.Validate(validationErrors)
		' Master PIN errors come from the indexer, which queries the database for PIN clashes.
		Dim tmp As String = Me.Item("EPlexMasterPIN")
		If Not String.IsNullOrEmpty(tmp) Then validationErrors.Add(New ValvivioValidationError(Me, {"EPlexMasterPIN"}, tmp))

		Return (validationErrors.Count = 0)
	End Function

#End Region

#Region "Save, Accept/Reject Changes, Delete, Refresh"

	Friend Sub PreSave()
		MyBase.PreSave() 'adjusts the row identifier if the record is new

	End Sub

	Public Sub Save()
		' Captured before PreSave and the save, so the permission check and the post-save steps
		' see whether the record was new at the start.
		Dim wasNew = IsNew 'preserve if this record is new to be used on saving the group level access lists
		'Make sure the user is identified to the application as a valvivio user
		If TypeOf (Threading.Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then Throw New Security.SecurityException()
		'remove requirement for master for this to be done
		If Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") = False Then
			If Threading.Thread.CurrentPrincipal.IsInRole("Master") = False OrElse wasNew = False Then Throw New Security.SecurityException()
		End If

		'flag that will indicate if save on table is successful. Used to Accept or Reject Changes
		Dim saveSuccessful As Boolean = False

		PreSave()

		' When the database is marked unreachable, nothing is saved, no exception is raised, and
		' the pending changes stay in memory.
		If DAL.DatabaseState.CanConnect Then
			Try
				Using cn = DAL.Common.GetNewConnection
					cn.Open()
					Using tran As DbTransaction = cn.BeginTransaction
						Try
							'save this entity and all its children
							Save(tran, wasNew)
							'commit the changes
							tran.Commit()
							saveSuccessful = True
						Catch ex As DBConcurrencyException
							tran.Rollback()
							Throw New ValvivioConcurrencyException

						Catch ex As SqlClient.SqlException
							tran.Rollback()
							'Throw exception about the unique key constraint if this was the error
							If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
								Throw New ValvivioConcurrencyException
							End If
							ErrorManagement.LogError(ex.ToString)
							'make the collection catch the exception and revert to previous state
							'raise a system exception that is handled at the form level
							Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
						Catch ex As Exception
							ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
							tran.Rollback()
							Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)

						End Try
					End Using
				End Using

				' this catches the initial sql error for a bad connection
			Catch ex As SqlClient.SqlException
				ErrorManagement.LogError(ex.ToString)
				DAL.DatabaseState.CanConnect = False
				Exit Sub
			End Try
		End If

		'Accept or Reject the changes
		If saveSuccessful Then
			AcceptChanges(False, wasNew)
			If (wasNew) Then
				' The check keeps the site from being listed twice in ApplicationSettings.Sites.
				If ApplicationSettings.Sites.Contains(Me) = False Then ApplicationSettings.Sites.Add(Me)
				Dim currentUser As ValvivioPrincipal = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
			End If

			Refresh(False)
			' The groups list is reloaded for a new site because InsertNewGroupsForSite wrote the
			' groups straight to the database during the save.
			If wasNew AndAlso _groups IsNot Nothing Then _groups.Refresh(False)
		End If
	End Sub

	Friend Sub Save(ByVal transaction As System.Data.Common.DbTransaction, newlyCreated As Boolean)
		'Save this record
		DAL.Site.Save(_row, transaction)
		Dim transType As Enums.SystemTransactionType
		Dim tmpList As IEnumerable(Of Panel)
		Dim ep As Panel
		' The row state is read after DAL.Site.Save, so the Created/Updated choice relies on that
		' call leaving the state as it was. A Detached or Added row is recorded as Created, and
		' any other changed row as Updated.
		If _row.RowState <> DataRowState.Deleted Then
			If _row.RowState <> DataRowState.Unchanged Then
				transType = Nothing
				If _row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added Then
					transType = Enums.SystemTransactionType.Created
				Else
					transType = Enums.SystemTransactionType.Updated
				End If

				' A transaction left from an earlier attempt that never reached AcceptChanges or
				' RejectChanges is disposed, so only the current history is written.
				If _savedSystemTransaction IsNot Nothing Then
					_savedSystemTransaction.Dispose()
					_savedSystemTransaction = Nothing
				End If

				' No audit entry is written when no property change was logged, for example when
				' only the photo or the assigned users changed.
				If _propertyHistory.Count > 0 Then
					_savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
					_savedSystemTransaction.Save(transaction)
				End If

			End If

			If _photos IsNot Nothing Then
				_photos.Save(transaction)
			End If
			If _optionalFields IsNot Nothing Then _optionalFields.Save(transaction)
			' Assigned users are saved only with Edit-Users, or with Edit-SiteInformation when the
			' site is new. AcceptChanges applies the same rule, so user changes that were not
			' saved are rejected rather than accepted.
			If Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso newlyCreated) Then
				If _assignedUsers IsNot Nothing Then _assignedUsers.Save(transaction)
			End If
			' _syncRequired is set when the master PIN or the master card changes. The EPlex doors
			' are then marked dirty in the same transaction as the site.
			If _syncRequired Then DAL.DeviceStatus.MarkEPlexDoorsDirty(Me, transaction)

			' _getCommsPackage is True for every new site and after ResetAntiPassbackTime changes.
			' One reset-anti-passback package row is built per panel that is not an ICU.
			If _getCommsPackage Then
				tmpList = (From p As Panel In Me.Panels Where TypeOf p Is ICU = False)
				For Each ep In tmpList
					_commsSiteRows.Add(Comms.CreateResetAntiPassbackTimePackageRow(ep))
				Next

				' The loop variable shadows the _row field, so inside this loop _row is a comms
				' package row, not the site row. Each package row is saved in the same transaction
				' as the site and stays in _commsSiteRows until AcceptChanges or RejectChanges
				' settles it.
				For Each _row As DataRow In _commsSiteRows

					' save the changes made on comm package
					DAL.ServerPackage.Add(_row)
					DAL.ServerPackage.Save(_row, transaction)

				Next
			End If
			' A new site gets its default groups, alarm watch, global masks and people-by-hour
			' report inside the same transaction, so they commit or roll back together with the
			' site. NewSiteSaving handlers run first and receive the open transaction.
			If newlyCreated Then
				RaiseEvent NewSiteSaving(Me, transaction)
				GroupList.InsertNewGroupsForSite(Me, transaction)

				_alarmWatch = New AlarmWatch(Me)
				_alarmWatch.Save(transaction)

				_masks = New KONEGlobalMaskList(Me, KONEGlobalMaskList.Create(Me))
				_masks.Save(transaction)

				_totalPeopleByHourReport = New TotalPeopleByHourReport(Me)
				_totalPeopleByHourReport.Save(transaction)
			End If
		End If
	End Sub

	''' <summary>
	''' Requires the Master role. The current user must keep at least one other enrolled site, so
	''' with one or no enrolled site this throws. Children are marked deleted in memory first; then
	''' the site row and the Deleted audit entry are saved in one transaction.
	''' </summary>
	Protected Friend Overrides Sub Delete()
		Dim deleteGood As Boolean = False
		Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
		If principal Is Nothing OrElse Not principal.IsInRole("Master") Then Throw New Security.SecurityException()
		'check that there are more than 1 site, already enrolled in before offering the user the ability to delete a site
		If principal.EnrolledSites.Count <= 1 Then
			Throw New ArgumentException(GetResource("UserMustHave1Site"))
		End If

		If DAL.DatabaseState.CanConnect Then

			'create the system transaction object
			If _deletedSystemTransaction Is Nothing Then
				_deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Nothing, String.Empty, "")
			End If

			'we need to delete all the chidren from there respective lists before deleting a site
			If _doorGroupAccessLevels IsNot Nothing Then _deletedDoorGroupAccessRows = _doorGroupAccessLevels.Delete
			If _elevatorGroupAccessLevels IsNot Nothing Then _deletedElevatorGroupAccessRows = _elevatorGroupAccessLevels.Delete
			If _ePlexGroupAccessLevels IsNot Nothing Then _deletedEPlexGroupAccessRows = _ePlexGroupAccessLevels.Delete
			If _panels IsNot Nothing Then _panels.Delete()
			If _doorGroups IsNot Nothing Then _doorGroups.Delete()
			If _banks IsNot Nothing Then _banks.Delete()
			If _videoDevices IsNot Nothing Then _videoDevices.Delete()
			If _holidays IsNot Nothing Then _holidays.Delete()
			If _photos IsNot Nothing Then _photos.Delete()
			If _optionalFields IsNot Nothing Then _optionalFields.Delete()
			If _priorities IsNot Nothing Then _priorities.Delete()
			If _sounds IsNot Nothing Then _sounds.Delete()
			If _transactionSettings IsNot Nothing Then _transactionSettings.Delete()
			If _maps IsNot Nothing Then _maps.Delete()
			If _groups IsNot Nothing Then _groups.Delete()
			If _timeZones IsNot Nothing Then _timeZones.Delete()
			If Not _masks Is Nothing Then _masks.DeleteAllItems()

			' This only marks the site row deleted in memory; the database change happens in the
			' transaction below.
			DAL.Site.Delete(_row)

			' A failure to open the connection is logged and marks the database unreachable
			' instead of throwing. The transaction is skipped unless the connection is open.
			Using cn = DAL.Common.GetNewConnection
				Try : cn.Open()
				Catch ex As Exception
					ErrorManagement.LogError(ex.ToString)
					DAL.DatabaseState.CanConnect = False
				End Try
				If cn.State = ConnectionState.Open Then
					Using tran As DbTransaction = cn.BeginTransaction
						Try
							'save the site
							DAL.Site.Save(_row, tran)
							'save the system transactions
							_deletedSystemTransaction.Save(tran)
							' When EnforcePeopleSiteEnrollment is set, DeletePeopleNotInSite runs
							' in the same transaction, so it commits or rolls back together with
							' the site deletion.
							If (ApplicationSettings.AppSettings.EnforcePeopleSiteEnrollment) Then
								DAL.Person.DeletePeopleNotInSite(tran)
							End If

							'commit the changes
							tran.Commit()
							deleteGood = True
						Catch ex As DBConcurrencyException
							tran.Rollback()
							Throw New ValvivioConcurrencyException
						Catch ex As Exception
							ErrorManagement.LogError(ex.ToString)
							tran.Rollback()
							'raise a system exception that is handled at the form level
							Throw New Exception(GetResource("ErrorEncounteredDeleting"), ex)
						End Try
					End Using
				End If
			End Using
		End If

		' If the connection could not be opened, CanConnect is now False and neither branch runs.
		' The children and the site row then stay marked deleted in memory.
		If deleteGood Then
			AcceptChanges(True, False)

		ElseIf DAL.DatabaseState.CanConnect Then
			RejectChanges()
		End If

	End Sub

	''' <summary>
	''' Settles in-memory state after a successful commit. siteDeleted accepts every child list that
	''' Delete marked. newlyCreated accepts and reloads the items Save(tran) created for a new site,
	''' so it must only be True after that save has run.
	''' </summary>
	Private Sub AcceptChanges(ByVal siteDeleted As Boolean, Optional ByVal newlyCreated As Boolean = False)

		If _photos IsNot Nothing Then
			_photos.AcceptChanges()
		End If
		If _optionalFields IsNot Nothing Then _optionalFields.AcceptChanges()
		'Accept Changes for the users list if they were changed
		If _assignedUsers IsNot Nothing AndAlso _assignedUsers.WasModified Then
			If Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso newlyCreated) Then
				_assignedUsers.AcceptChanges()
			Else
				_assignedUsers.RejectChanges()
			End If
		End If
		'Accept all changes to the entity for the database interaction. A refresh will be done reloading this from the DB if applicable 
		' -- does not apply to the newly created site.
		If siteDeleted Then
			'If no more sites are enrolled in the accept changes on the timeZones should fire that no updates should be done on the row
			' -- only if the group was checked out or created at any time in session 
			' -- otherwise this will cause a concurrency error
			If _timeZones IsNot Nothing Then
				_timeZones.AcceptChanges()
			End If

			'Accept all changes to the entity for the database interaction. A refresh will be done reloading this from the DB if applicable 
			' -- does not apply to the newly created site.
			If _doorGroupAccessLevels IsNot Nothing AndAlso _deletedDoorGroupAccessRows IsNot Nothing Then _doorGroupAccessLevels.AcceptChanges(_deletedDoorGroupAccessRows)
			If _elevatorGroupAccessLevels IsNot Nothing AndAlso _deletedElevatorGroupAccessRows IsNot Nothing Then _elevatorGroupAccessLevels.AcceptChanges(_deletedElevatorGroupAccessRows)
			If _ePlexGroupAccessLevels IsNot Nothing AndAlso _deletedEPlexGroupAccessRows IsNot Nothing Then _ePlexGroupAccessLevels.AcceptChanges(_deletedEPlexGroupAccessRows)

			If _banks IsNot Nothing Then _banks.AcceptChanges()
			If _groups IsNot Nothing Then _groups.AcceptChanges()
			If _holidays IsNot Nothing Then _holidays.AcceptChanges()
			If _panels IsNot Nothing Then _panels.AcceptChanges()
			If _doorGroups IsNot Nothing Then _doorGroups.AcceptChanges()
			If _priorities IsNot Nothing Then _priorities.AcceptChanges()
			If _sounds IsNot Nothing Then _sounds.AcceptChanges()
			If _transactionSettings IsNot Nothing Then _transactionSettings.AcceptChanges()
			If _videoDevices IsNot Nothing Then _videoDevices.AcceptChanges()
			If _maps IsNot Nothing Then _maps.AcceptChanges()
			If _masks IsNot Nothing Then _masks.AcceptChanges()


			'refresh the user's lookups that are site specific
			CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).RefreshOptionalFields()
			ApplicationSettings.TimeZones.Refresh(False)
		End If

		DAL.Site.AcceptChanges(_row)

		' _alarmWatch, _masks and _totalPeopleByHourReport were assigned in Save(tran) when
		' newlyCreated was True.
		If newlyCreated Then
			RaiseEvent NewSiteWasAccepted(Me)
			' save these new items now
			_alarmWatch.AcceptChanges()
			If _alarmWatch IsNot Nothing Then _alarmWatch.Refresh(False, True)

			_masks.AcceptChanges()
			If _masks IsNot Nothing Then _masks.Refresh(False)

			_totalPeopleByHourReport.AcceptChanges()
			If _totalPeopleByHourReport IsNot Nothing Then _totalPeopleByHourReport.Refresh(False, True)
		End If

		' now add these to the server package which will sent hourly to all stations
		For Each _row As DataRow In _commsSiteRows
			DAL.ServerPackage.AcceptChanges(_row)
		Next

		' Pending comms, sync flags, validation errors and property history are cleared, so the
		' next save starts with no leftover work.
		_commsSiteRows.Clear()
		_syncRequired = False
		_getCommsPackage = False

		If Not _validationErrors Is Nothing Then _validationErrors.Clear()
		_propertyHistory.Clear()
		If _savedSystemTransaction IsNot Nothing Then
			' save the complete history of changes that where made and cause this transaction
			_savedSystemTransaction.AcceptChanges()
			_savedSystemTransaction.Dispose()
			_savedSystemTransaction = Nothing
		End If
		If _deletedSystemTransaction IsNot Nothing Then
			_deletedSystemTransaction.AcceptChanges()
			_deletedSystemTransaction.Dispose()
			_deletedSystemTransaction = Nothing
		End If
	End Sub


	Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
		'Check that the database is still active
		If DAL.DatabaseState.CanConnect Then
			' Populate is called with the current principal's ID, not this site's ID. The photo
			' and user lists are reloaded only if they were already loaded.
			DAL.Site.Populate(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID, keepChanges)

			'Refresh the logo if the list is not Nothing. The list will only not be nothing if the list was accessed 
			'before it was refreshed
			If _photos IsNot Nothing Then _photos.Refresh(keepChanges)
			If _assignedUsers IsNot Nothing Then _assignedUsers.Refresh(keepChanges)

		End If
	End Sub

	<Obsolete()>
	Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
	End Sub

	Public Overrides Sub RejectChanges()
		' Child lists are rolled back only when the site row itself was deleted, which undoes
		' Delete. A Detached or Unchanged row skips the row-level rollback, but photos, users and
		' pending comms are still rejected below.
		If Not (_row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Unchanged) Then
			If _row.RowState = DataRowState.Deleted Then
				'reject changes on the TimeZones list if it is not currently being refreshed
				' -- it can be refreshed if there are no sites selected on refresh 
				' -- the timezone list is created at the user level not a site level
				If _timeZones IsNot Nothing Then _timeZones.RejectChanges()
				If _banks IsNot Nothing Then _banks.RejectChanges()
				If _groups IsNot Nothing Then _groups.RejectChanges()
				If _holidays IsNot Nothing Then _holidays.RejectChanges()
				If _optionalFields IsNot Nothing Then _optionalFields.RejectChanges()
				If _panels IsNot Nothing Then _panels.RejectChanges()
				If _doorGroups IsNot Nothing Then _doorGroups.RejectChanges()
				If _priorities IsNot Nothing Then _priorities.RejectChanges()
				If _sounds IsNot Nothing Then _sounds.RejectChanges()
				If _transactionSettings IsNot Nothing Then _transactionSettings.RejectChanges()
				If _videoDevices IsNot Nothing Then _videoDevices.RejectChanges()
				If _maps IsNot Nothing Then _maps.RejectChanges()
				If _doorGroupAccessLevels IsNot Nothing Then
					_doorGroupAccessLevels.RejectChanges()
					If _deletedDoorGroupAccessRows IsNot Nothing Then
						_deletedDoorGroupAccessRows.Clear()
						_deletedDoorGroupAccessRows = Nothing
					End If
				End If
				If _elevatorGroupAccessLevels IsNot Nothing Then
					_elevatorGroupAccessLevels.RejectChanges()
					If _deletedElevatorGroupAccessRows IsNot Nothing Then
						_deletedElevatorGroupAccessRows.Clear()
						_deletedElevatorGroupAccessRows = Nothing
					End If
				End If
				If _ePlexGroupAccessLevels IsNot Nothing Then
					_ePlexGroupAccessLevels.RejectChanges()
					If _deletedEPlexGroupAccessRows IsNot Nothing Then
						_deletedEPlexGroupAccessRows.Clear()
						_deletedEPlexGroupAccessRows = Nothing
					End If
				End If

			End If

			MyBase.RejectChanges()

			RaisePropertyChangedEvents()
			If _alarmWatch IsNot Nothing Then _alarmWatch.RejectChanges()
			If _totalPeopleByHourReport IsNot Nothing Then _totalPeopleByHourReport.RejectChanges()

			_intrusionUser = Nothing

		End If
		If _photos IsNot Nothing Then _photos.RejectChanges()
		If _assignedUsers IsNot Nothing Then _assignedUsers.RejectChanges()


		' Raised for an unsaved new site so that listeners can drop it.
		If IsNew Then RaiseEvent NewSiteWasRejected(Me)

		' reject and empty the comms list as no changes will have been sent to the server and there should be no comms needed
		For Each _row As DataRow In _commsSiteRows
			DAL.ServerPackage.RejectChanges(_row)
		Next
		_commsSiteRows.Clear()

		_syncRequired = False
		_getCommsPackage = False

		If Not _validationErrors Is Nothing Then _validationErrors.Clear()
		_propertyHistory.Clear()
		If _savedSystemTransaction IsNot Nothing Then
			_savedSystemTransaction.Dispose()
			_savedSystemTransaction = Nothing
		End If
		If _deletedSystemTransaction IsNot Nothing Then
			_deletedSystemTransaction.Dispose()
			_deletedSystemTransaction = Nothing
		End If
		RaisePropertyChangedEvents()
	End Sub

#End Region

	Public Sub LoadDoorGroupAccessLevels()
		If _doorGroupAccessLevels Is Nothing Then _doorGroupAccessLevels = New DoorGroupAccessLevelList(Me)
	End Sub
	Public Sub LoadElevatorGroupAccessLevels()
		If _elevatorGroupAccessLevels Is Nothing Then _elevatorGroupAccessLevels = New ElevatorGroupAccessLevelList(Me)
	End Sub
	Public Sub LoadEPlexGroupAccessLevels()
		If _ePlexGroupAccessLevels Is Nothing Then _ePlexGroupAccessLevels = New EPlexGroupAccessLevelList(Me)
	End Sub

	Public Overrides Function ToString() As String
		Try
			' Formats the same way as DisplayName.
			If AppSettings.CustomSiteIdentifier.IsEnabled AndAlso AppSettings.CustomSiteIdentifier.DisplayInObjectName AndAlso Not String.IsNullOrEmpty(CustomUniqueIdentifier) Then
				Return String.Format("({0}) {1}", CustomUniqueIdentifier, Name)
			Else
				Return Name
			End If
		Catch ex As Exception
			Return ""
		End Try
	End Function


#Region "Group Access Levels"

	''' <summary>
	''' Requires Edit-GroupAccessLevels. typeToSave limits the work to doors, elevator floors or
	''' EPlex doors, and All covers all three. Each list takes part only if it is loaded and
	''' modified. All lists are validated first, then PreSave runs on all of them, then all are
	''' saved in one transaction.
	''' </summary>
	Public Sub SaveGroupAccessLevels(Optional ByVal typeToSave As Enums.GroupAccessLevelTypes = Enums.GroupAccessLevelTypes.All)

		If TypeOf (Threading.Thread.CurrentPrincipal) IsNot ValvivioPrincipal OrElse TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-GroupAccessLevels") = False Then Throw New Security.SecurityException(String.Format(GetResource("NoPermissionToEdit"), GetResource("GroupAccessLevels")))

		Dim tmpList As New List(Of ValvivioValidationError)

		'call pre-save and validation prior to actual saving.
		If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.Doors Then If Not _doorGroupAccessLevels Is Nothing AndAlso _doorGroupAccessLevels.WasModified Then _doorGroupAccessLevels.Validate(tmpList)
		If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.ElevatorFloors Then If Not _elevatorGroupAccessLevels Is Nothing AndAlso _elevatorGroupAccessLevels.WasModified Then _elevatorGroupAccessLevels.Validate(tmpList)
		If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.EPlexDoors Then If Not _ePlexGroupAccessLevels Is Nothing AndAlso _ePlexGroupAccessLevels.WasModified Then _ePlexGroupAccessLevels.Validate(tmpList)

		'The entry has failed business rule validation
		If tmpList.Count > 0 Then Throw New ValvivioValidationException(tmpList)

		'The preSave was called here as  because site may have originally had no access levels, but after pre-save can have them.
		'This causes a problem since the base constructor is different for them depending on the value held.
		'This should only apply when the entries are newly created as there may be a scenario whereby all the access 
		'entries are being recreated from entries and not the ones included in the response
		If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.Doors Then If Not _doorGroupAccessLevels Is Nothing AndAlso _doorGroupAccessLevels.WasModified Then _doorGroupAccessLevels.PreSave()
		If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.ElevatorFloors Then If Not _elevatorGroupAccessLevels Is Nothing AndAlso _elevatorGroupAccessLevels.WasModified Then _elevatorGroupAccessLevels.PreSave()
		If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.EPlexDoors Then If Not _ePlexGroupAccessLevels Is Nothing AndAlso _ePlexGroupAccessLevels.WasModified Then _ePlexGroupAccessLevels.PreSave()

		Dim saveSuccessful As Boolean = False

		'only save if the database can be connected to
		If DAL.DatabaseState.CanConnect Then
			Try
				Using cn = DAL.Common.GetNewConnection
					cn.Open()
					Using tran As DbTransaction = cn.BeginTransaction

						Try
							'save this entity and all its children
							If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.Doors Then
								If Not _doorGroupAccessLevels Is Nothing AndAlso _doorGroupAccessLevels.WasModified Then _doorGroupAccessLevels.Save(tran)
							End If
							If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.ElevatorFloors Then
								If Not _elevatorGroupAccessLevels Is Nothing AndAlso _elevatorGroupAccessLevels.WasModified Then _elevatorGroupAccessLevels.Save(tran)
							End If
							If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.EPlexDoors Then
								If Not _ePlexGroupAccessLevels Is Nothing AndAlso _ePlexGroupAccessLevels.WasModified Then _ePlexGroupAccessLevels.Save(tran)
							End If

							'commit the changes
							tran.Commit()
							saveSuccessful = True


						Catch ex As DBConcurrencyException
							tran.Rollback()
							Throw New ValvivioConcurrencyException

						Catch ex As Exception
							ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
							tran.Rollback()
							Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)

						End Try
					End Using
				End Using

				' this catches the initial sql error for a bad connection
			Catch ex As SqlClient.SqlException
				ErrorManagement.LogError(ex.ToString)
				DAL.DatabaseState.CanConnect = False
				Exit Sub
			End Try
		End If

		'Accept all changes to the entity for the database interaction. A refresh will be done reloading this from the DB if applicable 
		' -- does not apply to the newly created site.
		If saveSuccessful Then
			' In a single-line If, both statements after the colon belong to the inner Then, so
			' AcceptChanges and Refresh run only for a loaded list. Every loaded list of the
			' chosen type is accepted and reloaded, whether or not it was modified.
			If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.Doors Then If _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.AcceptChanges() : _doorGroupAccessLevels.Refresh(False)
			If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.ElevatorFloors Then If _elevatorGroupAccessLevels IsNot Nothing Then _elevatorGroupAccessLevels.AcceptChanges() : _elevatorGroupAccessLevels.Refresh(False)
			If typeToSave = Enums.GroupAccessLevelTypes.All Or typeToSave = Enums.GroupAccessLevelTypes.EPlexDoors Then If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.AcceptChanges() : _ePlexGroupAccessLevels.Refresh(False)
		End If
	End Sub

#End Region

#Region "Refresh Related Entites"

	Friend Sub RefreshSiteOptionalFields()
		If _optionalFields IsNot Nothing Then _optionalFields.Refresh(True)
		If _transactionSettings IsNot Nothing Then _transactionSettings.Refresh(True)
	End Sub

	Friend Sub RefreshPriorities()
		If _priorities IsNot Nothing Then _priorities.Refresh(False)
	End Sub

	Public Sub RefreshPanels()
		' Skipped for a deleted site, and when the panel list was never loaded.
		If _row.RowState <> DataRowState.Deleted AndAlso _panels IsNot Nothing Then _panels.Refresh(True, True)
	End Sub

	Public Sub RefreshPanels(ByVal keepChanges As Boolean)
		If _panels IsNot Nothing Then _panels.Refresh(keepChanges, True)
	End Sub

	''' <summary>
	''' Purpose of this is to update the time zone status list as the timezones are updated on a panel by panel 
	''' basis and not site based. If site based then new arrangement would be required.
	''' </summary>
	''' <remarks></remarks>
	Friend Sub RefreshTimeZoneStatuses()
		If _panels IsNot Nothing Then
			Dim tmpPanels = From t As Panel In _panels Where TypeOf t Is ACU Select CType(t, ACU)
			Dim tmpPanels2 = From t As Panel In _panels Where TypeOf t Is ECU Select CType(t, ECU)
			For Each p As ACU In tmpPanels
				p.RefreshTimeZoneStatusList()
			Next
			For Each p As ECU In tmpPanels2
				p.RefreshTimeZoneStatusList()
			Next
		End If
	End Sub

	Public Function DeleteMasterHoliday(masterHoliday As MasterHoliday) As SiteHoliday
		Dim foundHoliday As SiteHoliday = Nothing
		If _holidays IsNot Nothing Then
			' Searches only a loaded holiday list and returns Nothing when the list is not loaded
			' or holds no match.
			foundHoliday = _holidays.FirstOrDefault(Function(sh) sh.Holiday = masterHoliday)
			If foundHoliday IsNot Nothing Then foundHoliday.Delete()
		End If
		Return foundHoliday
	End Function

	Public Sub RefreshHolidays()
		If _row.RowState <> DataRowState.Deleted AndAlso _holidays IsNot Nothing Then _holidays.Refresh(False)
	End Sub


	Public Sub RefreshDoorGroupAccessLevels()
		RefreshDoorGroupAccessLevels(True)
	End Sub

	Public Sub RefreshDoorGroupAccessLevels(ByVal keepChanges As Boolean)
		If _row.RowState <> DataRowState.Deleted AndAlso _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.Refresh(keepChanges)
	End Sub

	Public Sub RefreshTransactionSettings()
		RefreshTransactionSettings(True)
	End Sub

	Public Sub RefreshTransactionSettings(ByVal keepChanges As Boolean)
		If _row.RowState <> DataRowState.Deleted AndAlso _transactionSettings IsNot Nothing Then _transactionSettings.Refresh(keepChanges)
	End Sub

	Public Sub RefreshElevatorBanks()
		RefreshElevatorBanks(True)
	End Sub

	Public Sub RefreshElevatorBanks(ByVal keepChanges As Boolean)
		If _row.RowState <> DataRowState.Deleted AndAlso _banks IsNot Nothing Then _banks.Refresh(keepChanges)
	End Sub

	Friend Sub BeginRefreshElevatorPanels()
		If _banks IsNot Nothing Then
			For Each b As Bank In _banks
				b.IsRefreshing = True
			Next
		End If
	End Sub

	Friend Sub EndRefreshElevatorPanels()
		If _banks IsNot Nothing Then
			For Each b As Bank In _banks
				b.IsRefreshing = False
			Next
		End If
	End Sub

	Public Sub RefreshElevatorGroupAccessLevels()
		RefreshElevatorGroupAccessLevels(True)
	End Sub

	Public Sub RefreshElevatorGroupAccessLevels(ByVal keepChanges As Boolean)
		If _row.RowState <> DataRowState.Deleted AndAlso _elevatorGroupAccessLevels IsNot Nothing Then _elevatorGroupAccessLevels.Refresh(keepChanges)
	End Sub

	Public Sub AcceptChangesElevatorGroupAccessLevels(ByVal bank As Bank)
		If _elevatorGroupAccessLevels IsNot Nothing Then _elevatorGroupAccessLevels.AcceptChanges(bank)
	End Sub

	Public Sub RefreshEPlexGroupAccessLevels()
		RefreshEPlexGroupAccessLevels(True)
	End Sub

	Public Sub RefreshEPlexGroupAccessLevels(ByVal keepChanges As Boolean)
		If _row.RowState <> DataRowState.Deleted AndAlso _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.Refresh(keepChanges)
	End Sub

#End Region


#Region "Comms Reset AntiPass Back Time"

	Public Sub ResetAntipassback()
		' Nothing resets anti-passback for the whole site.
		Comms.CreateResetAntiPassbackPackage(Me, Nothing)
		Dim s As New SystemTransaction(Enums.SystemTransactionType.Updated, "Site Wide Reset Anti-Pass back Attempted", New List(Of Object)({Me}), Me, "", Nothing)
		s.Save()
	End Sub

	Public Sub ResetAntipassback(ByVal transactionsToReset As List(Of Transaction))
		Comms.CreateResetAntiPassbackPackage(Me, transactionsToReset)
		Dim activityDescription As String = String.Format("Reset Anti-Pass back Attempted{0}{0}", Environment.NewLine)
		' Writes one line per credential and panel pair, using the first transaction of each
		' group, ordered by panel. For example, three transactions for the same credential on one
		' panel give one line. An empty list leaves only the heading.
		For Each tranItem In (From tran In transactionsToReset
							  Group By tran.Credential_ID, tran.Panel_ID Into tranGrp = Group
							  Select x = tranGrp.First
							  Order By x.Panel)


			'the next lines are building up the message that show the result of the reset AB operation on every different panel/credential pair where the user input a different number of outstanding hours.

			activityDescription &= String.Format("{0} {1} {2}{3}", tranItem.Panel, tranItem.Person, tranItem.Credential_Number, Environment.NewLine)

		Next

		Dim s As New SystemTransaction(Enums.SystemTransactionType.Updated, activityDescription, New List(Of Object)({Me}), Me, "", Nothing)
		s.Save()
	End Sub

#End Region


#Region "Reject Changes Related Entites"

	Friend Sub RejectChangesElevatorGroupAccessLevels(ByVal bank As Bank)
		If _elevatorGroupAccessLevels IsNot Nothing Then _elevatorGroupAccessLevels.RejectChanges(bank)
	End Sub

	Friend Sub RejectChangesDoorGroupAccessLevels(ByVal acu As ACU)
		If _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.RejectChanges(acu)
	End Sub


#End Region

#Region "Refresh Child List Data"

	Friend Sub RefreshDoorGroupAccessLevels(ByVal panel As ACU, ByVal keepChanges As Boolean)
		If _row.RowState <> DataRowState.Deleted AndAlso _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.Refresh(panel, keepChanges)
	End Sub

#End Region

#Region "Accept Changes Related Entites"

	Friend Sub AcceptChangesDoorGroupAccessLevels(ByVal panel As ACU)
		If _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.AcceptChanges(panel)
	End Sub

	Friend Sub AcceptChangesDoorGroupAccessLevels(ByVal rows As List(Of DataRow))
		If _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.AcceptChanges(rows)
	End Sub

#End Region

#Region "Delete Entites"

	Friend Function DeleteDoorGroupAccessLevels(ByVal panel As ACU) As List(Of DataRow)
		Dim rows As List(Of DataRow) = Nothing
		If _doorGroupAccessLevels IsNot Nothing Then rows = _doorGroupAccessLevels.Delete(panel)
		Return rows
	End Function

#End Region

#Region "Reject Changes Related Entites"

	Friend Sub RejectChangesEPlexGroupAccessLevels(ByVal epd As EPlexDoor)
		If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.RejectChanges(epd)
	End Sub

	Friend Sub RefreshEPlexGroupAccessLevels(ByVal DG As DoorGroup, ByVal keepChanges As Boolean)
		If _row.RowState <> DataRowState.Deleted AndAlso _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.Refresh(DG, keepChanges)
	End Sub


#End Region

#Region "Accept Changes Related Entites"

	Friend Sub AcceptChangesEPlexGroupAccessLevels(ByVal DG As DoorGroup)
		If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.AcceptChanges(DG)
	End Sub

	Friend Sub AcceptChangesEPlexGroupAccessLevels(ByVal rows As List(Of DataRow))
		If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.AcceptChanges(rows)
	End Sub

#End Region

#Region "Delete Entites"

	Friend Function DeleteEPlexGroupAccessLevels(ByVal epd As EPlexDoor) As List(Of DataRow)
		Dim rows As List(Of DataRow) = Nothing
		If _ePlexGroupAccessLevels IsNot Nothing Then rows = _ePlexGroupAccessLevels.Delete(epd)
		Return rows
	End Function

#End Region

	Friend Sub SaveNewDoorGroupAccessLevels(ByVal acu As ACU, ByVal transaction As System.Data.Common.DbTransaction)
		DoorGroupAccessLevelList.NewDGALSave(acu, transaction)
	End Sub


	''' <summary>
	''' Returns the Integer 0 when no panel has the firmware issue, and otherwise whatever the DAL
	''' returns, so callers must handle both.
	''' </summary>
	Public Function CredentialsAffectedByOldFirmware() As Object
		Dim affectedPanel As Boolean = DAL.Panel.GroupIssueBadFirmwareVersion(Me)
		If affectedPanel = True Then
			Return DAL.JoinCredentialSettingsBySite.CredentialsAffectedByOldFirmware(Me)
		End If
		Return 0
	End Function

	Public Shared Function IsMasterPIN(ByVal pin As Integer, ByVal SiteIDs As List(Of Guid)) As Boolean
		' Master or Administrator only, the same rule as the master PIN setter.
		If TypeOf (Threading.Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then Throw New Security.SecurityException(GetDataValidationResource("NoFeaturePermission"))
		If TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") = False AndAlso TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") = False Then
			Throw New Security.SecurityException(GetDataValidationResource("NoFeaturePermission"))
		End If

		Return DAL.Site.IsMasterPIN(pin, SiteIDs)
	End Function


#Region "EPlex Synchronization"

	Public Sub CreateZACFile()
		EPlexIntegration.WriteZACFile(Me)
	End Sub

	Public Function SetEPlexMasterCredentialNumber(Number As String, Type As Enums.CredentialType) As List(Of ValidationException)
		Dim errors As List(Of System.ComponentModel.DataAnnotations.ValidationException)
		Dim NumberHex As String = String.Empty

		'this will perform atleast the check for proper card number
		errors = Credential.ValidateCardNumber(Type, Nothing, Number, Number, NumberHex)

		'in the above we passed a Nothing for the current credential number because since the site doesn't have credential upon creation
		'we don't have a value to pass to make sure that the value is already valid. We need to check if the number that we are saving doesn't exist already in that case
		'(self credential collision) This is done here

		If errors.Count = 0 Then
			'we need to check that the card number, or the hex number of the card number doesn't exist in the DB (other site cred collision)
			'we format the eplexhex number so we could check for collision in both plaintext and hex forms of the number
			Dim formattedeplexhex As String = Credential.FormatCredentialToEplexHex(Number, Type)

			'only if neither one of the plain text or hexadecimal numbers exist the number won't be rejected
			If Not DAL.Credential.CredentialExists(Guid.Empty, NumberHex) AndAlso Not DAL.Credential.CredentialExists(Guid.Empty, formattedeplexhex) Then

				'if the number doesn't collide in any way we store it but we still don't set the PropertyHistory to keep track of the change as the changes
				'will be sent to the AULs client by other means. So the AULs will have to insert/remove the entry client side not at the server
				_row("CardNumber") = Number
				_row("EPlexHexNumber") = formattedeplexhex

				' Raising this notification sets _syncRequired through PropertyWasChanged, so the
				' next Save marks the EPlex doors dirty even though no property history is logged.
				OnPropertyChanged(EPlexMasterCardNumberEventArgs)

			Else
				' The number is rejected if either its plain hex form or its formatted EPlex hex
				' form already exists, and the row is left unchanged.
				errors.Add(New ValidationException(GetDataValidationResource("CardNumberInUse")))
			End If
		End If

		' An empty list means the number passed every check and was stored on the row.
		Return errors
	End Function

	Public Sub RemoveEPlexMasterCredentialNumber()
		'if the number is removed we store it but we still don't set the PropertyHistory to keep track of the change as the changes
		'will be sent to the AULs client by other means. So the AULs will have to insert/remove the entry client side not at the server
		_row("CardNumber") = DBNull.Value
		_row("EPlexHexNumber") = DBNull.Value
		' Raising this notification sets _syncRequired through PropertyWasChanged, the same as
		' setting a number.
		OnPropertyChanged(EPlexMasterCardNumberEventArgs)
	End Sub


	Public Shared Function GetMasterEPlexHexCredentials() As List(Of String)
		If TypeOf (Threading.Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then Throw New Security.SecurityException(GetDataValidationResource("NoFeaturePermission"))
		If TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") = False AndAlso TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") = False Then
			Throw New Security.SecurityException(GetDataValidationResource("NoFeaturePermission"))
		End If

		Return DAL.Site.GetMasterEPlexHexCredentials()
	End Function

#End Region

	Protected Overrides Sub RaisePropertyChangedEvents()
		Dim keepSyncRequired As Boolean = _syncRequired
		Dim keepGetCommsPackage As Boolean = _getCommsPackage
		MyBase.RaisePropertyChangedEvents()

		OnPropertyChanged(AutoUpdateEventArgs)
		OnPropertyChanged(DescriptionEventArgs)
		OnPropertyChanged(DefaultTimeZoneEventArgs)
		OnPropertyChanged(NameEventArgs)
		OnPropertyChanged(PhotoEventArgs)
		OnPropertyChanged(PollingSuspendedEventArgs)
		OnPropertyChanged(ActiveDirAgentEventArgs)
		OnPropertyChanged(ExtendedMemoryEventArgs)
		OnPropertyChanged(ResetAntiPassbackTimeEventArgs)
		OnPropertyChanged(EPlexMasterPINEventArgs)
		OnPropertyChanged(EPlexMasterCardNumberEventArgs)
		_syncRequired = keepSyncRequired
		_getCommsPackage = keepGetCommsPackage
	End Sub

	Private Sub PanelsCollectionChanged(ByVal sender As Object, ByVal e As Collections.Specialized.NotifyCollectionChangedEventArgs)
		Dim ip, op As Panel
		Dim count As Integer

		Select Case e.Action
			Case Collections.Specialized.NotifyCollectionChangedAction.Add
				For count = 0 To e.NewItems.Count - 1
					ip = CType(e.NewItems(count), Panel)
					If TypeOf ip Is ICU Then
						' Extends the existing numbering when the new ICU has more users; an ICU
						' with fewer users leaves it unchanged.
						If CType(ip, ICU).Users.Count > IntrusionUsers.Count Then
							For index As Integer = IntrusionUsers.Count + 1 To CType(ip, ICU).Users.Count
								IntrusionUsers.Add(index)
							Next
						End If
					End If
				Next

			Case Collections.Specialized.NotifyCollectionChangedAction.Remove
				For count = 0 To e.OldItems.Count - 1
					op = CType(e.OldItems(count), Panel)
					'remove the intrusion users from the list
					If TypeOf op Is ICU Then _intrusionUsers = Nothing
				Next

		End Select

	End Sub

	Private Sub SitePhotoCollectionHasChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		OnPropertyChanged(PhotoEventArgs)
	End Sub

	Private Sub OnSiteChanged(ByVal sender As Object, e As DAL.SiteChangedEventArgs)
		' Reacts only to change events that name this site's ID.
		If e.ChangedIDs.Contains(Me.ID) Then
			RaisePropertyChangedEvents()
		End If
	End Sub

	Private _syncRequired As Boolean
	''' <summary>
	''' PropertyWasChanged listens on this object's own PropertyChanged. A notification for
	''' ResetAntiPassbackTime sets _getCommsPackage, and one for EPlexMasterPIN or
	''' EPlexMasterCardNumber sets _syncRequired. RaisePropertyChangedEvents restores both flags
	''' after its notifications, so RejectChanges and OnSiteChanged leave them as they were.
	''' </summary>
	Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName = "ResetAntiPassbackTime" Then
			_getCommsPackage = True
		ElseIf e.PropertyName = "EPlexMasterPIN" OrElse e.PropertyName = "EPlexMasterCardNumber" Then
			_syncRequired = True
		End If
	End Sub

#Region "Events"

	Friend Event NewSiteSaving(sender As Site, transaction As System.Data.Common.DbTransaction)
	Friend Event NewSiteWasAccepted(sender As Site)
	Friend Event NewSiteWasRejected(sender As Site)

#End Region

End Class
