' Models one person as a business object over a DataRow, together with the person's photos,
' optional field values, credentials, per-site settings and visits. Each child collection is
' created either in a constructor or lazily by its property getter, and is wired to handlers that
' set _wasModified unless IsRefreshing is on. Save checks roles and validation, then writes the
' person row and whichever children the current principal may change, all inside one database
' transaction; children the principal may not change are rolled back in memory. After a successful
' save, AcceptChanges clears the flags and history and Refresh reloads the person. Refresh and the
' shared DAL.Person events compare row versions against _currentRowVersion to decide whether to
' re-raise property events and refresh the children. Site enrollments are held twice: a full list,
' and a view filtered by the current principal.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Text

''' <summary>
''' Only the properties marked DataMember below belong to the serialized contract, in the order
''' their Order values give; Photos, Visits, Name, SID and ADlink carry no DataMember and are left
''' out.
''' </summary>
<System.Runtime.Serialization.DataContract()> _
Public Class Person
	Inherits UniqueBase

#Region "Constructors"
	''' <summary>
	''' Wraps a row that already exists. No child collection is created here; each one is built on
	''' first access through its property. The handlers on the shared DAL.Person events keep this
	''' instance subscribed until Dispose removes them.
	''' </summary>
	Protected Friend Sub New(ByVal row As DataRow)
		MyBase.New(row)
		AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
		AddHandler DAL.Person.PersonModified, AddressOf PersonModified
		' Baseline row version; Refresh and CheckForChanges compare against it to decide whether
		' anything changed in the database.
		Me._currentRowVersion = Me.OriginalRowVersion
	End Sub
	''' <summary>
	''' Create a new person and, if the user's preferences ask for it, enroll the person in all of the user's sites.
	''' </summary>
	''' <remarks>This should show up in the list as new</remarks>
	Protected Friend Sub New()
		' Column defaults are written straight to _row, not through the property setters, so they
		' add no property history, raise no PropertyChanged and leave _wasModified false.
		MyBase.New(DAL.Person.Create)
		Me._row("GivenName") = String.Empty
		Me._row("MiddleName") = String.Empty
		Me._row("Surname") = String.Empty
		Me._row("Accessibility") = False
		Me._row("IsActive") = True
		' Visitor users get the type at index 1 of ApplicationSettings.PersonTypes and everyone
		' else gets index 0, so that list must hold at least two entries when a visitor user
		' creates a person.
		Me._row("PersonType_ID") = ApplicationSettings.PersonTypes(If(Threading.Thread.CurrentPrincipal.IsInRole("VisitorUser"), 1, 0)).ID
		Me._row("Deleted") = False
		Me._row("ADLinked") = False

		' The children are created before any site enrollment, so InitializeEnrolledSites inside
		' EnrollInSite reuses this list and only builds the filtered view.
		Me._photos = New ValvivioImageList(Me)
		Me._commonFields = New PersonOptionalFieldList(Me)
		Me._credentials = New CredentialList(Me)
		Me._enrolledSites = New PersonSettingsBySiteList(Me)

		' DirectCast throws InvalidCastException if the thread principal is not a
		' ValvivioPrincipal. Enrollment runs before the handlers further down are attached, so
		' these enrollments do not set _wasModified through EnrolledSitesCollectionChangedHandler.
		If DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.NewPersonAddedToAllSites Then
			For Each enrolledSite As Site In DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
				Me.EnrollInSite(enrolledSite)
			Next
		End If

		Me._visits = New VisitList(Me)

		AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
		AddHandler DAL.Person.PersonModified, AddressOf PersonModified

		' These subscriptions match the ones the lazy getters make, so Dispose can remove the same
		' handler set whichever way a collection was created.
		AddHandler Me._commonFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
		AddHandler Me._commonFields.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler

		AddHandler Me._credentials.CredentialAddedToSiteEvent, AddressOf CredentialAddedToSite
		AddHandler Me._credentials.CollectionChanged, AddressOf CredentialCollectionHasChanged
		AddHandler Me._credentials.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
		AddHandler Me._credentials.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler

		AddHandler Me._enrolledSites.CollectionChanged, AddressOf EnrolledSitesCollectionChangedHandler
		AddHandler Me._enrolledSites.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
		AddHandler Me._enrolledSites.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler

		AddHandler Me._photos.CollectionChanged, AddressOf PersonPhotosCollectionHasChanged
		AddHandler Me._photos.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
		AddHandler Me._photos.DefaultImageChanged, AddressOf PersonDefaultImageHasChanged
		AddHandler Me._visits.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
		AddHandler Me._visits.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
	End Sub
	''' <summary>
	''' Construct a person whose row is held in its own direct table.
	''' </summary>
	''' <param name="overrideSites">When done from the site page, this list should only contain the site we are working with.</param>
	Protected Friend Sub New(ByVal givenName As String, ByVal surname As String, ByVal personType As PersonType, ByVal active As Boolean, ByVal extendedEntry As Boolean, ByVal email As String, ByVal middleName As String, ByVal comment As String, ByVal overrideSites() As Site)
		' CreateDirect returns a row in its own table. Keeping that table in _directTable makes
		' IsDetached true and IsInCommonTable false, passes it on to DAL.Person.Save, and hands it
		' to Dispose.
		MyBase.New(DAL.Person.CreateDirect)
		Me._directTable = Me._row.Table
		' The defaults are written raw first so the setters below can read old values for their
		' history entries without meeting DBNull.
		Me._row("Deleted") = False
		Me._row("ADLinked") = False
		Me._row("GivenName") = String.Empty
		Me._row("MiddleName") = String.Empty
		Me._row("Surname") = String.Empty
		Me._row("Accessibility") = False
		Me._row("IsActive") = True
		Me._row("PersonType_ID") = ApplicationSettings.PersonTypes(If(Threading.Thread.CurrentPrincipal.IsInRole("VisitorUser"), 1, 0)).ID
		' These go through the public setters, so they are validated, recorded in _propertyHistory
		' and raised through OnPropertyChanged, which sets _wasModified and also
		' _updateCredentials for the name fields. personType must not be Nothing, and visitor
		' users must pass a visitor type, or the Type setter throws.
		Me.GivenName = givenName
		Me.Surname = surname
		Me.Type = personType
		' Optional values are applied only when they differ from the raw defaults. For example,
		' active = True leaves IsActive untouched and adds no history entry for it.
		If Not String.IsNullOrEmpty(middleName) Then
			Me.MiddleName = middleName
		End If
		If extendedEntry Then
			Me.Accessibility = extendedEntry
		End If
		If Not active Then
			Me.IsActive = active
		End If
		If Not String.IsNullOrEmpty(email) Then
			Me.Email = email
		End If
		If Not String.IsNullOrEmpty(comment) Then
			Me.Comment = comment
		End If

		' Unlike the parameterless constructor, no child collection is created here; each is built
		' lazily, the enrolled sites first of all through EnrollInSite.
		AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
		AddHandler DAL.Person.PersonModified, AddressOf PersonModified

		' When overrideSites is Nothing or empty, the principal's NewPersonAddedToAllSites
		' preference decides. Otherwise only the listed sites are enrolled, and each must be among
		' the principal's Sites or EnrollInSite throws.
		If overrideSites Is Nothing OrElse overrideSites.Count = 0 Then
			If DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.NewPersonAddedToAllSites Then
				For Each enrolledSite As Site In DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
					Me.EnrollInSite(enrolledSite)
				Next
			End If
		Else
			For Each overrideSite As Site In overrideSites
				Me.EnrollInSite(overrideSite)
			Next
		End If

	End Sub
	''' <summary>
	''' Loads the person's row from the database into a table of its own, so this person is also
	''' detached (IsDetached is true).
	''' </summary>
	Protected Friend Sub New(ByVal id As Guid)
		MyBase.New(DAL.Person.GetPersonRowFromDb(id))
		Me._directTable = Me._row.Table

		AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
		AddHandler DAL.Person.PersonModified, AddressOf PersonModified
		Me._currentRowVersion = Me.OriginalRowVersion
	End Sub
#End Region


#Region "Methods Available to Owner"
	''' <summary>
	''' Adds the site to the full enrollment list, then looks up the PersonSettingsBySite entry
	''' created for that site by Equals and puts it in the filtered view. The Contains check stops a
	''' second copy when EnrolledSitesCollectionChangedHandler has already added it. This direct add
	''' does not consult EnrolledSitesFilter; the next read of EnrolledSites reapplies the filter.
	''' </summary>
	Public Sub EnrollInSite(ByVal site As Site)
		' The current principal must be a ValvivioPrincipal, and the site must be one of its
		' sites, or an exception is raised.
		If Not DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site) Then Throw New ArgumentException("You must be working with the site that you are adding the person to.", "site")
		InitializeEnrolledSites()
		If Me._enrolledSites IsNot Nothing Then
			Me._enrolledSites.Add(site)

			Dim psbs As PersonSettingsBySite = Me._enrolledSites.FirstOrDefault(Function(x As PersonSettingsBySite)
																					If x.Site Is Nothing OrElse Not x.Site.Equals(CType(site, Base)) Then Return False
																					Return True
																				End Function)
			If psbs IsNot Nothing AndAlso Not Me._filteredEnrolledSites.Contains(psbs) Then Me._filteredEnrolledSites.Add(psbs)
		End If
	End Sub
	''' <summary>
	''' Removes the person from enrollment in the site passed
	''' </summary>
	Public Function RemoveFromSite(ByVal site As Site) As Boolean
		If Not DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site) Then Throw New ArgumentException("You must be working with the site that you are removing the person from.", "site")
		InitializeEnrolledSites()
		Dim result As Boolean = Me._enrolledSites.Remove(site)
		Dim tempPsbs As PersonSettingsBySite = Me._filteredEnrolledSites.FirstOrDefault(Function(x As PersonSettingsBySite)
																							If x.Site Is Nothing OrElse Not x.Site.Equals(CType(site, Base)) Then Return False
																							Return True
																						End Function)
		If tempPsbs IsNot Nothing Then
			Me._filteredEnrolledSites.Remove(tempPsbs)
		End If
		Return result
	End Function
	''' <summary>
	''' Skips both the principal's site check and InitializeEnrolledSites, so both enrollment
	''' collections must already exist, for example after EnrolledSites or LoadedEnrolledSites has
	''' been read, or this throws NullReferenceException.
	''' </summary>
	Public Sub BulkRemoveFromSite(ByVal site As Site)
		Me._enrolledSites.Remove(site)
		Dim tempPsbs As PersonSettingsBySite = Me._filteredEnrolledSites.FirstOrDefault(Function(x As PersonSettingsBySite)
																							If x.Site Is Nothing OrElse Not x.Site.Equals(CType(site, Base)) Then Return False
																							Return True
																						End Function)
		If tempPsbs IsNot Nothing Then
			Me._filteredEnrolledSites.Remove(tempPsbs)
		End If
	End Sub
	''' <summary>
	''' Searches the unfiltered list, building it if needed, so sites the current user cannot see
	''' still count. A match needs Object.Equals between the sites.
	''' </summary>
	Public Function HasSettingsForSite(ByVal site As Site) As Boolean
		For Each psbs As PersonSettingsBySite In Me.LoadedEnrolledSites
			If Object.Equals(site, psbs.Site) Then Return True
		Next
		Return False
	End Function
	''' <summary>
	''' The caller's list is reused and cleared first. When Nothing is passed, errors go into a
	''' local list and reach the caller only as a False result. Base rules run first, then the
	''' custom identifier check, then each existing child collection adds its own errors to the same
	''' list.
	''' </summary>
	Public Overrides Function Validate(validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
		If validationErrors Is Nothing Then
			validationErrors = New List(Of ValvivioValidationError)
		Else
			validationErrors.Clear()
		End If

		MyBase.Validate(validationErrors)

		' The custom identifier rule is checked only for principals holding Edit-People; the
		' indexer returns either an error message or an empty string.
		If Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then
			Dim customIdError As String = Me("CustomUniqueIdentifier")
			If Not String.IsNullOrEmpty(customIdError) Then
				validationErrors.Add(New ValvivioValidationError(Me, New String() {"CustomUniqueIdentifier"}, customIdError))
			End If
		End If

		If Me._credentials IsNot Nothing Then
			Me._credentials.Validate(validationErrors)
		End If
		If Me._commonFields IsNot Nothing Then
			Me._commonFields.Validate(validationErrors)
		End If
		If Me._enrolledSites IsNot Nothing Then
			Me._enrolledSites.Validate(validationErrors)
		End If
		If Me._visits IsNot Nothing Then
			Me._visits.Validate(validationErrors)
		End If

		Return (validationErrors.Count = 0)
	End Function
	''' <summary>
	''' Persists a deletion only. The row must already be in the Deleted state.
	''' </summary>
	Friend Sub SaveDeletedPerson()
		If Me._row.RowState <> DataRowState.Deleted Then
			Throw New InvalidOperationException("This function can only be used to delete people")
		End If
		If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
			' Delete-People is required, and visitor-only principals may delete only people whose
			' type is a visitor type. Any principal that is not a ValvivioPrincipal is refused in
			' the Else branch.
			If Not Threading.Thread.CurrentPrincipal.IsInRole("Delete-People") OrElse ((Threading.Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Or Threading.Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) AndAlso Not Me.Type.IsVisitor) Then
				Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoDeletePermission"))
			End If
		Else
			Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoDeletePermission"))
		End If

		' If the database already marks this person as deleted, the method reloads the person
		' instead of writing and returns without error.
		If DAL.Person.PersonHasBeenDeleted(Me.ID) Then
			Me.Refresh(False)
			Return
		End If

		Dim success As Boolean = False
		' When the database is marked unreachable, nothing is written and no exception is raised.
		If DAL.DatabaseState.CanConnect Then

			Try
				Using con As DbConnection = DAL.Common.GetNewConnection()
					con.Open()
					Using trans As DbTransaction = con.BeginTransaction()
						Try
							' Only the person row is written; the child collections are not saved
							' here.
							DAL.Person.Save(Me._row, trans)

							trans.Commit()
							success = True
						Catch e As DBConcurrencyException
							trans.Rollback()
							Throw New ValvivioConcurrencyException
						Catch e As SqlClient.SqlException
							trans.Rollback()
							ErrorManagement.LogError(e.ToString)
							Throw New Exception("Error encountered saving person", e)
						Catch e As Exception
							ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
							trans.Rollback()
							Throw New Exception("Error encountered saving person", e)
						End Try
					End Using
				End Using

			Catch ex As SqlClient.SqlException
				' This outer catch sees SqlExceptions from opening the connection or starting the
				' transaction; inner failures are rethrown wrapped in Exception and pass through
				' it. The database is then flagged unreachable and the method returns quietly.
				ErrorManagement.LogError(ex.ToString)
				DAL.DatabaseState.CanConnect = False
				Return
			End Try

			' On success the object is disposed, removing every event subscription, so it must not
			' be used afterwards.
			If success Then
				Me.AcceptChanges()
				Me.Dispose(True)
			End If
		End If
	End Sub
	''' <summary>
	''' The default save is not direct, so it checks for deletion in the database first and reloads
	''' afterwards.
	''' </summary>
	Public Overloads Sub Save()
		Me.Save(False)
	End Sub
	''' <summary>
	''' A direct save skips the deleted-in-database check and the closing Refresh; it is the only
	''' path that can call UpdateAllPersonCredentialPackages.
	''' </summary>
	Public Overloads Sub Save(directSave As Boolean)
		If Me.IsDeleted Then
			Throw New InvalidOperationException("You cannot edit a deleted person.")
		End If
		If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
			Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
		End If

		' The principal is refused only when it holds none of the listed grants. Holding any one
		' of them, such as Add-Visits alone, passes this gate; which parts are actually written is
		' decided per child inside the transaction.
		If Not (Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso Me.IsNew)) AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("Delete-People") AndAlso Me._row.RowState = DataRowState.Modified And Me._row("Deleted") = True) AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-Visits")) AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("Add-Credentials") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-Credentials")) AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Delete-PersonPhotos")) AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") AndAlso Me.Type.IsVisitor) Then
			Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
		End If

		' A person deleted elsewhere is reloaded rather than saved, and the pending edits are
		' discarded by that reload.
		If Not directSave AndAlso DAL.Person.PersonHasBeenDeleted(Me.ID) Then
			Me.Refresh(False)
			Return
		End If

		If _validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)
		' Validation fills the instance's _validationErrors, the same list the thrown
		' ValvivioValidationException carries.
		If Not Me.Validate(_validationErrors) Then
			Throw New ValvivioValidationException(Me._validationErrors)
		End If

		' Edits made only in child collections or to DefaultPhoto set _wasModified without
		' touching the row, so the row is forced into Modified here to make DAL.Person.Save write
		' it.
		If Me.WasModified AndAlso Me._row.RowState = DataRowState.Unchanged Then
			Me._row.SetModified()
		End If

		MyBase.PreSave()

		Dim success As Boolean = False
		If DAL.DatabaseState.CanConnect Then
			Try
				Using con As DbConnection = DAL.Common.GetNewConnection()
					con.Open()
					Using trans As DbTransaction = con.BeginTransaction()
						Try
							' Principals limited to editing visitors can change nothing but visits
							' on a non-visitor person; the person row, sites, credentials, fields
							' and photos are neither written nor rolled back on this path.
							If Threading.Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly") AndAlso Not Me.Type.IsVisitor Then
								If Me._visits IsNot Nothing Then
									If Threading.Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-Visits") Then
										Me._visits.Save(trans)
									Else
										Me._visits.RejectChanges()
									End If
								End If
							Else
								' The transaction type must be read before DAL.Person.Save changes
								' the row state. A never-saved row is Detached and maps to
								' Created.
								Dim transactionType As Enums.SystemTransactionType = Nothing
								If Me._row.RowState = DataRowState.Detached Then
									transactionType = Enums.SystemTransactionType.Created
								ElseIf Me._row.RowState = DataRowState.Deleted Then
									transactionType = Enums.SystemTransactionType.Deleted
								Else
									transactionType = Enums.SystemTransactionType.Updated
								End If

								' This code must come before we set the parent table to null. Other wise, it will fail because we cant find any person packages for the credential PackageGuidsSelectForSite
								If Me.IsDeleted Then
									'delete all credential packages
									DAL.ServerPackage.PersonDeleteCredentialPackages(Me, trans)
								End If

								' The row is written before its children so rows that refer to the
								' person exist first within the same transaction.
								DAL.Person.Save(Me._row, trans, _directTable)

								' Each child is either saved or, if the principal lacks the
								' matching role, has its changes rejected in memory, so
								' unauthorized edits are dropped rather than left pending for a
								' later save.
								If Me._enrolledSites IsNot Nothing Then
									If Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso Me.IsNew) OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") Then
										Me._enrolledSites.Save(trans)
									Else
										Me._enrolledSites.RejectChanges()
									End If
								End If

								If Me._credentials IsNot Nothing Then
									' The ePlex marking runs before _credentials.Save, while the
									' in-memory credentials still show which settings were changed
									' in this edit.
									If Threading.Thread.CurrentPrincipal.IsInRole("Add-Credentials") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-Credentials") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Delete-Credentials") Then

										' Mark all ePlexes as dirty

										If Me._allPersonCredentialsDirty Then
											'  Handles case where someone changed from the no reader credential to a reader based credential. This leaves cards that were readers in the access table that should not be there and those cards would still access the door.
											'  Also handles case where someone changed their analog credential. This may be able to be more specific, since that only happens for certain efm credentials. If someone only adds or removes a credential or changes it in, efm mode access won't be lost unless the person is changed to no reader mode.
											DAL.DeviceStatus.MarkEPlexDoorDirty(trans, (From ac As Credential In Me.Credentials
																						From csbs As CredentialSettingsBySite In ac.SettingsBySite
																						From csg In csbs.AssignedGroups.Where(Function(x) x.IsEPlex)
																						Group csg By csg Into grp = Group
																						Select csg).ToList, Nothing)
										Else
											' We need to always pass back the credentials that changed
											DAL.DeviceStatus.MarkEPlexDoorDirty(trans, (From ac As Credential In Me.Credentials Where ac.WasModified AndAlso Not ac.IsNew Select ac.ID).ToList)
											' Only groups reached through site settings that
											' changed are marked here. Group By csg collapses
											' duplicates, so one ePlex group assigned through two
											' credentials is passed once.
											DAL.DeviceStatus.MarkEPlexDoorDirty(trans, (From ac As Credential In Me.Credentials
																						From csbs As CredentialSettingsBySite In ac.SettingsBySite.Where(Function(x) x.WasModified)
																						From csg In csbs.AssignedGroups.Where(Function(x) x.IsEPlex)
																						Group csg By csg Into grp = Group
																						Select csg).ToList, Nothing)
										End If

										' _updateCredentials is true when Accessibility,
										' GivenName, Surname or IsActive changed since the last
										' accept.
										Me._credentials.Save(trans, Me._updateCredentials)
									Else
										Me._credentials.RejectChanges()
									End If
								End If

								If Me._commonFields IsNot Nothing Then
									If Threading.Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") Then
										Me._commonFields.Save(trans)
									Else
										Me._commonFields.RejectChanges()
									End If
								End If

								If Me._visits IsNot Nothing Then
									If Threading.Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-Visits") Then
										Me._visits.Save(trans)
									Else
										Me._visits.RejectChanges()
									End If
								End If

								If Me._photos IsNot Nothing Then
									If Threading.Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Delete-PersonPhotos") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-PersonPhotos") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then
										Me._photos.Save(trans)
									Else
										Me._photos.RejectChanges()
									End If
								End If

								' A system transaction left over from an earlier attempt that
								' failed before AcceptChanges is dropped, so at most one is
								' written.
								If Me._savedSystemTransaction IsNot Nothing Then
									Me._savedSystemTransaction.RejectChanges()
								End If

								' Save the system Transaction
								If (Me._row.RowState <> DataRowState.Unchanged AndAlso Me._propertyHistory.Count > 0) Then
									' History is written only when the row actually changed and
									' some property change was recorded, with this person as the
									' only affected object.
									Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), Me._propertyHistory, Nothing, "", "")
									Me._savedSystemTransaction.Save(trans)
								End If

								' Direct saves of an existing, modified row also queue an update
								' of every credential package when a credential-relevant field
								' changed.
								If directSave AndAlso Me._row.RowState = DataRowState.Modified AndAlso Me._updateCredentials Then
									DAL.ServerPackage.UpdateAllPersonCredentialPackages(Me.ID, trans, "U")
								End If
							End If

							trans.Commit()
							success = True
						Catch e As DBConcurrencyException
							trans.Rollback()
							' DBConcurrencyException from any part of the save surfaces to callers
							' as ValvivioConcurrencyException.
							Throw New ValvivioConcurrencyException
						Catch e As SqlClient.SqlException
							trans.Rollback()
							If e.Number = 2627 Or e.Number = 2601 Or e.Number = 547 Then ' 2627 is the error number when we violate a unique constraint in sql server. 2601 is the error for a unique index. 547 is the error for deleted parent row exists error.
								Throw New ValvivioConcurrencyException
							Else
								ErrorManagement.LogError(e.ToString)
								Throw New Exception(GetResource("ErrorEncounteredSaving"), e)
							End If
						Catch e As Exception
							' Failures that are not SQL errors are logged with their stack trace,
							' rolled back and rethrown wrapped, so the outer SqlException catch
							' does not swallow them.
							ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
							trans.Rollback()
							Throw New Exception(GetResource("ErrorEncounteredSaving"), e)
						End Try
					End Using
				End Using
			Catch ex As SqlClient.SqlException
				ErrorManagement.LogError(ex.ToString)
				DAL.DatabaseState.CanConnect = False
				Return
			End Try

			If success Then
				' AcceptChanges runs only after the commit; if the commit fails, the row, children
				' and history stay pending and a retry sends the same changes.
				Me.AcceptChanges()
				' For visitor-limited principals saving a non-visitor person, RejectChanges
				' follows AcceptChanges. The row is already Unchanged, so its base rollback is
				' skipped, while the children, flags and history are reset.
				If Threading.Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Or Threading.Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly") Then
					If Me.Type.IsVisitor Then
					Else
						Me.RejectChanges()
					End If
				End If

				' Non-direct saves reload from the database so server-side values and row versions
				' replace the local ones.
				If Not directSave Then
					Me.Refresh(False)
				End If
			End If
		End If
	End Sub
	''' <summary>
	''' Saves only the credentials and enrolled sites, plus a forced write of the person row. Any
	''' one of the three credential roles allows it, and nothing happens when the credential
	''' collection was never created.
	''' </summary>
	Public Sub SaveCredentials()

		If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not (Threading.Thread.CurrentPrincipal.IsInRole("Edit-Credentials") Or Threading.Thread.CurrentPrincipal.IsInRole("Add-Credentials") Or Threading.Thread.CurrentPrincipal.IsInRole("Delete-Credentials")) Then
			Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
		End If

		If Me._credentials IsNot Nothing Then
			If _validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)
			If Not Me._credentials.Validate(_validationErrors) Then
				Throw New ValvivioValidationException(Me._validationErrors)
			End If

			' When the row is Unchanged but _wasModified is set, the row is only forced to
			' Modified. Otherwise pending person-field edits are rolled back first. For example,
			' if Surname was edited along with a card, the row is Modified, the Surname edit is
			' reverted, and the row is then forced Modified.
			If Me.WasModified AndAlso Me._row.RowState = DataRowState.Unchanged Then
				Me._row.SetModified()
				' You can change a property through the credential collection 
				' OR
				' the credential collections were refreshed so we need to set it as modified
				' Because of this we reject the changes here but then set it as modifed even if no changes occured
			Else
				Me._row.RejectChanges()
				Me._row.SetModified()
			End If

			' PreSave runs before the connection is opened, so it sees the row already in the
			' Modified state set above.
			MyBase.PreSave()

			Dim success As Boolean = False
			If DAL.DatabaseState.CanConnect Then
				Try
					Using con As DbConnection = DAL.Common.GetNewConnection()
						con.Open()
						Using trans As DbTransaction = con.BeginTransaction()
							Try

								If Me._credentials IsNot Nothing Then
									' Passing True always asks the credential list for an update,
									' unlike Save, which passes _updateCredentials.
									Me._credentials.Save(trans, True)
								End If
								' Only credentials not flagged as modified go through
								' CredentialPackages here; modified ones have just been handled by
								' the list save above.
								For Each cred As Credential In Me.Credentials
									If Not cred.WasModified Then
										DAL.ServerPackage.CredentialPackages(cred, trans, "U")
									End If
								Next
								If Me._enrolledSites IsNot Nothing Then
									Me._enrolledSites.Save(trans)
								End If

								' The person row is written after its credentials and sites in
								' this method, the reverse of the order Save uses.
								DAL.Person.Save(Me._row, trans)

								trans.Commit()
								success = True
							Catch e As DBConcurrencyException
								trans.Rollback()
								Throw New ValvivioConcurrencyException
							Catch e As SqlClient.SqlException
								trans.Rollback()
								' These SQL error numbers are treated as concurrency conflicts
								' because the constraint they report was broken by someone else's
								' change.
								If e.Number = 2627 Or e.Number = 2601 Or e.Number = 547 Then ' 2627 is the error number when we violate a unique constraint in sql server. 2601 is the error for a unique index. 547 is the error for deleted parent row exists error.
									Throw New ValvivioConcurrencyException
								Else
									ErrorManagement.LogError(e.ToString)
									Throw New Exception(GetResource("ErrorEncounteredSaving"), e)
								End If
							Catch e As Exception
								ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
								trans.Rollback()
								Throw New Exception(GetResource("ErrorEncounteredSaving"), e)
							End Try
						End Using
					End Using
				Catch ex As SqlClient.SqlException
					ErrorManagement.LogError(ex.ToString)
					DAL.DatabaseState.CanConnect = False
					Return
				End Try
				' Only credentials and enrolled sites are accepted and reloaded. The person row
				' keeps its Modified state, and _wasModified and the property history are left
				' untouched.
				If success Then
					Me._credentials.AcceptChanges()
					Me._credentials.Refresh(False)
					If Me._enrolledSites IsNot Nothing Then
						Me._enrolledSites.AcceptChanges()
						Me._enrolledSites.Refresh(False)
					End If
				End If
			End If
		End If

	End Sub
	''' <summary>
	''' Commits every in-memory change after a successful save: the row, each child that exists, the
	''' flags, the history and the pending system transaction. It also moves the row-version
	''' baseline to the saved row.
	''' </summary>
	Friend Overloads Sub AcceptChanges()
		Me._row.AcceptChanges()
		' Clears the deleted-in-database flag set by ModifiedRowDeletedID or
		' RowWasDeletedInDatabase; Nothing becomes False.
		Me._rowWasDeletedInDatabase = Nothing
		If Me._enrolledSites IsNot Nothing Then
			Me._enrolledSites.AcceptChanges()
		End If
		If Me._credentials IsNot Nothing Then
			Me._credentials.AcceptChanges()
		End If

		If Me._commonFields IsNot Nothing Then
			Me._commonFields.AcceptChanges()
		End If

		If Me._visits IsNot Nothing Then
			Me._visits.AcceptChanges()
		End If
		If Me._photos IsNot Nothing Then
			Me._photos.AcceptChanges()
		End If

		Me._wasModified = False
		Me._updateCredentials = False
		Me._allPersonCredentialsDirty = False
		Me._propertyHistory.Clear()
		If Me._savedSystemTransaction IsNot Nothing Then
			Me._savedSystemTransaction.AcceptChanges()
			Me._savedSystemTransaction.Dispose()
			Me._savedSystemTransaction = Nothing
		End If

		If Me._validationErrors IsNot Nothing Then Me._validationErrors.Clear()

		Me._currentRowVersion = Me.OriginalRowVersion
	End Sub
	''' <summary>
	''' Undoes all pending edits. The row rollback is skipped for Detached or Unchanged rows, but
	''' the children, flags and history are still reset.
	''' </summary>
	Public Overrides Sub RejectChanges()
		If Me._row.RowState <> DataRowState.Detached AndAlso Me._row.RowState <> DataRowState.Unchanged Then  ' Might try to reject changes if an item is deleted
			MyBase.RejectChanges()
			' Clearing the cached type makes the Type getter resolve it again from the rolled-back
			' PersonType_ID.
			Me._type = Nothing
			Me.RaisePropertyChangedEvents()
		End If
		If Me._enrolledSites IsNot Nothing Then
			Me._enrolledSites.RejectChanges()
		End If
		If Me._filteredEnrolledSites IsNot Nothing Then
			' Rolling back the enrollments can add or remove entries, so the filtered view is
			' rebuilt to match.
			Me.FilterEnrolledSitesAccordingToUser()
		End If
		If Me._credentials IsNot Nothing Then
			Me._credentials.RejectChanges()
		End If
		If Me._commonFields IsNot Nothing Then
			Me._commonFields.RejectChanges()
		End If
		If Me._visits IsNot Nothing Then
			Me._visits.RejectChanges()
		End If
		If Me._photos IsNot Nothing Then
			Me._photos.RejectChanges()
			' The cached default photo is reloaded from the rolled-back photo list and announced,
			' so bindings show the restored image.
			Me._defaultPhoto = Me.Photos.DefaultImage
			Me.OnPropertyChanged(Person.DefaultPhotoEventArgs)
		End If
		Me._wasModified = False
		Me._updateCredentials = False
		Me._allPersonCredentialsDirty = False
		Me._propertyHistory.Clear()
		If Me._savedSystemTransaction IsNot Nothing Then
			Me._savedSystemTransaction.RejectChanges()
			Me._savedSystemTransaction.Dispose()
			Me._savedSystemTransaction = Nothing
		End If

		If Me._validationErrors IsNot Nothing Then Me._validationErrors.Clear()

		' Lets list owners drop a never-saved person whose creation was cancelled.
		If Me.IsNew Then
			RaiseEvent NewItemWasRejected(Me)
		End If
	End Sub
	''' <summary>
	''' Holds the OriginalRowVersion seen at the last load, accept or refresh; it starts at 0 until
	''' a constructor sets it.
	''' </summary>
	Private _currentRowVersion As Int64 = 0
	''' <summary>
	''' Reloads the row through DAL.Person.RefreshPerson and, when that reports success, lets
	''' CheckForChanges decide from the row version whether to re-raise events and refresh children.
	''' For example, with a baseline of 10 and a database version of 12, events are raised, children
	''' refresh, the baseline becomes 12 and, without keepChanges, the pending history and flags are
	''' dropped. With the version still at 10, nothing is cleared.
	''' </summary>
	Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
		If DAL.DatabaseState.CanConnect Then
			Dim oldMaxRowVersion As Int64 = Me._currentRowVersion
			' IsRefreshing keeps the events raised during the reload from setting _wasModified.
			Me.IsRefreshing = True
			If DAL.Person.RefreshPerson(Me.ID, keepChanges) Then
				Me.CheckForChanges(oldMaxRowVersion, keepChanges)
			End If
			Me.IsRefreshing = False
			Me._currentRowVersion = Me.OriginalRowVersion
			Me.LastRefreshed = Now
			If Not keepChanges AndAlso oldMaxRowVersion <> Me.OriginalRowVersion Then
				Me._propertyHistory.Clear()
				If Me._savedSystemTransaction IsNot Nothing Then
					Me._savedSystemTransaction.RejectChanges()
					Me._savedSystemTransaction.Dispose()
					Me._savedSystemTransaction = Nothing
				End If
				Me._wasModified = False
				Me._updateCredentials = False
				Me._allPersonCredentialsDirty = False
			End If
		End If
	End Sub
	''' <summary>
	''' Refreshes every child collection that exists, under IsRefreshing so their change events do
	''' not mark the person as modified.
	''' </summary>
	Private Sub RefreshChildren(ByVal keepChanges As Boolean)
		Me.IsRefreshing = True
		If Me._enrolledSites IsNot Nothing Then
			Me._enrolledSites.Refresh(keepChanges)
		End If
		If Me._credentials IsNot Nothing Then
			Me._credentials.Refresh(keepChanges)
		End If
		If Me._commonFields IsNot Nothing Then
			Me._commonFields.Refresh(keepChanges)
		End If
		If Me._visits IsNot Nothing Then
			Me._visits.Refresh(keepChanges)
		End If
		If Me._photos IsNot Nothing Then
			Me._photos.Refresh(keepChanges)
		End If
		Me.IsRefreshing = False
	End Sub
	''' <summary>
	''' Acts only when the row version moved. _wasModified is saved and restored around the work
	''' because the property events and child refreshes inside would otherwise change it.
	''' </summary>
	Protected Friend Overloads Sub CheckForChanges(ByVal previousMaxRowVersion As Long, ByVal keepChanges As Boolean)
		If Me.OriginalRowVersion <> previousMaxRowVersion Then
			Dim previousWasModified As Boolean = Me._wasModified
			Me._type = Nothing
			Me.RaisePropertyChangedEvents()
			Me.RefreshChildren(keepChanges)
			Me._currentRowVersion = Me.OriginalRowVersion
			Me._wasModified = previousWasModified
		End If
	End Sub
	''' <summary>
	''' The base-class entry point keeps local changes during the child refresh.
	''' </summary>
	Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
		Me.CheckForChanges(previousMaxRowVersion, True)
	End Sub
	''' <summary>
	''' Announces every Person property, so bindings re-read all values after the row has been
	''' replaced or rolled back.
	''' </summary>
	Protected Overrides Sub RaisePropertyChangedEvents()
		MyBase.RaisePropertyChangedEvents()
		Me.OnPropertyChanged(Person.AccessibilityEventArgs)
		Me.OnPropertyChanged(Person.GivenNameEventArgs)
		Me.OnPropertyChanged(Person.IsActiveEventArgs)
		Me.OnPropertyChanged(Person.MiddleNameEventArgs)
		Me.OnPropertyChanged(Person.DefaultPhotoEventArgs)
		Me.OnPropertyChanged(Person.SurnameEventArgs)
		Me.OnPropertyChanged(Person.TypeEventArgs)
		Me.OnPropertyChanged(Person.CommentEventArgs)
		Me.OnPropertyChanged(Person.EmailEventArgs)
		Me.OnPropertyChanged(Person.NameEventArgs)
		Me.OnPropertyChanged(Person.SIDEventArgs)
		Me.OnPropertyChanged(Person.ADlinkEventArgs)
		Me.OnPropertyChanged(Person.CustomUniqueIdentifierEventArgs)
	End Sub
	''' <summary>
	''' Refuses principals lacking Add-Visits or not of type ValvivioPrincipal. The new visit is
	''' added to this person's visits and the person to the visit's attendees, so both sides refer
	''' to each other before any save.
	''' </summary>
	Public Function ScheduleVisit() As Visit
		If Not Threading.Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
			Throw New System.Security.SecurityException(Utils.GetResource("NoAddVisit"))
		End If
		Dim result As New Visit()
		Me.Visits.Add(result)
		result.Attendees.Add(Me)
		Return result
	End Function
	''' <summary>
	''' Hands the row to DAL.Person.Delete, then removes every credential from the in-memory list.
	''' </summary>
	Protected Friend Overrides Sub Delete()
		DAL.Person.Delete(Me._row)
		Me.Credentials.RemoveAll()
	End Sub
#End Region


#Region "Methods Aviable to Friends"
#End Region

#Region "Methods Available to Valvivio"
	''' <summary>
	''' Every live Person receives this shared event, so the ID check limits the work to the
	''' matching instance. Passing _wasModified as keepChanges means a person with unsaved edits
	''' keeps them when its children refresh.
	''' </summary>
	Private Sub PersonModified(modifiedPersonID As Guid)
		If Object.Equals(Me.ID, modifiedPersonID) Then
			Me.IsRefreshing = True
			Dim previousWasModified As Boolean = Me._wasModified
			Me._type = Nothing
			Me.RaisePropertyChangedEvents()

			' Let the person know they have been modified
			CheckForChanges(Me._currentRowVersion, Me._wasModified)
			Me._currentRowVersion = Me.OriginalRowVersion

			Me._wasModified = previousWasModified
			Me.IsRefreshing = False
		End If
	End Sub
	''' <summary>
	''' Raised so bindings re-read IsDeleted after the person was deleted in the database.
	''' </summary>
	Friend Sub DeletedFromDatabase()
		Me.OnPropertyChanged(Person.IsDeletedEventArgs)
	End Sub
	Public Function InSiteNotSeenByUser() As Boolean
		Return DAL.JoinPersonSettingsBySite.InSiteNotSeenByUser(Me.ID)
	End Function
	''' <summary>
	''' Adding a credential to a site the person is not enrolled in enrolls the person there and
	''' raises EnrolledByCredentialInSiteEvent. EnrollInSite throws if that site is not among the
	''' principal's Sites.
	''' </summary>
	Private Sub CredentialAddedToSite(addedCredential As Credential, addedSite As Site)
		If Not Me.IsRefreshing Then
			Me._wasModified = True
		End If
		If addedSite IsNot Nothing AndAlso Not Me.HasSettingsForSite(addedSite) Then
			Me.EnrollInSite(addedSite)
			RaiseEvent EnrolledByCredentialInSiteEvent(Me, addedSite)
		End If
	End Sub
	''' <summary>
	''' The default photo counts as changed when exactly one of the cached and current images is
	''' Nothing, or when both exist with different IDs. For example, a cached image A and a new
	''' default B differ by ID, so the cache becomes B and DefaultPhoto is announced.
	''' </summary>
	Private Sub PersonPhotosCollectionHasChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		If Me._defaultPhoto IsNot Nothing And Me.Photos.DefaultImage Is Nothing OrElse Me._defaultPhoto Is Nothing And Me.Photos.DefaultImage IsNot Nothing OrElse Me._defaultPhoto IsNot Nothing AndAlso Me.Photos.DefaultImage IsNot Nothing AndAlso Not Object.Equals(Me._defaultPhoto.ID, Me.Photos.DefaultImage.ID) Then
			Me._defaultPhoto = Me.Photos.DefaultImage
			Me.OnPropertyChanged(Person.DefaultPhotoEventArgs)
		End If
		If Not Me.IsRefreshing Then
			Me._wasModified = True
		End If
	End Sub
	Private Sub PersonDefaultImageHasChanged(sender As Object)
		' The same three-way comparison as on collection changes. When DefaultPhoto's setter has
		' already updated the cache, it finds no difference and raises nothing more.
		If Me._defaultPhoto IsNot Nothing And Me.Photos.DefaultImage Is Nothing OrElse Me._defaultPhoto Is Nothing And Me.Photos.DefaultImage IsNot Nothing OrElse Me._defaultPhoto IsNot Nothing AndAlso Me.Photos.DefaultImage IsNot Nothing AndAlso Not Object.Equals(Me._defaultPhoto.ID, Me.Photos.DefaultImage.ID) Then
			Me._defaultPhoto = Me.Photos.DefaultImage
			Me.OnPropertyChanged(Person.DefaultPhotoEventArgs)
		End If
	End Sub
	''' <summary>
	''' On Add, the new credential is taken to be the last item in the list. It is removed from
	''' every site the person is not enrolled in. For example, with credential settings for sites S1
	''' and S2 and enrollment only in S1, S2 is removed.
	''' </summary>
	Private Sub CredentialCollectionHasChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Add Then
			Dim sitesToRemove As New List(Of Site)
			Dim addedCredential As Credential = Me.Credentials(Me.Credentials.Count - 1)
			For Each csbs As CredentialSettingsBySite In addedCredential.SettingsBySite
				Dim credentialSite As Site = csbs.Site
				' Sites are matched here by reference (Is), not by Equals as elsewhere in this
				' class.
				Dim notEnrolled As Boolean = Me.LoadedEnrolledSites.ToList.Find(Function(personEnrollment As PersonSettingsBySite) personEnrollment.Site Is credentialSite) Is Nothing
				If notEnrolled Then
					sitesToRemove.Add(credentialSite)
				End If
			Next
			' Sites are gathered first and removed afterwards, so SettingsBySite is not changed
			' while it is being enumerated.
			For Each siteToRemove As Site In sitesToRemove
				addedCredential.RemoveFromSite(siteToRemove)
			Next
		End If
		If Not Me.IsRefreshing Then
			Me._wasModified = True
		End If
	End Sub
	Private Sub ChildCollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		If Not Me.IsRefreshing Then
			Me._wasModified = True
		End If
	End Sub
	''' <summary>
	''' Outside a refresh, removing an enrollment also removes every credential's settings for that
	''' site. The filtered view is kept in step in every case, with added items subject to
	''' EnrolledSitesFilter.
	''' </summary>
	Private Sub EnrolledSitesCollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		If Not Me.IsRefreshing Then
			Me._wasModified = True
			If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Remove AndAlso Me._credentials IsNot Nothing Then
				For Each psbs As PersonSettingsBySite In e.OldItems
					For Each cred As Credential In Me.Credentials
						If psbs.Site IsNot Nothing AndAlso cred.HasSettingsForSite(psbs.Site) Then
							cred.RemoveFromSite(psbs.Site)
						End If
					Next
				Next
			End If
		End If
		Select Case e.Action
			Case System.Collections.Specialized.NotifyCollectionChangedAction.Add
				For Each newItem As Object In e.NewItems
					If Not Me._filteredEnrolledSites.Contains(newItem) AndAlso ValvivioPrincipal.EnrolledSitesFilter(newItem) Then
						Me._filteredEnrolledSites.Add(newItem)
					End If
				Next
			Case System.Collections.Specialized.NotifyCollectionChangedAction.Remove
				For Each oldItem As Object In e.OldItems
					If Me._filteredEnrolledSites.Contains(oldItem) Then
						Me._filteredEnrolledSites.Remove(oldItem)
					End If
				Next
			Case System.Collections.Specialized.NotifyCollectionChangedAction.Reset
				' A Reset gives no item lists, so the whole filtered view is rebuilt from the full
				' list.
				Me.RefreshSites()
		End Select
	End Sub
	Private Sub ChildItemPropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		' LastRefreshed changes are timestamps, not user edits, so they do not mark the person as
		' modified.
		If Not Me.IsRefreshing AndAlso e.PropertyName <> "LastRefreshed" Then
			Me._wasModified = True
		End If
	End Sub
	''' <summary>
	''' All instances receive this shared event; only the matching person records that its row was
	''' removed in the database.
	''' </summary>
	Private Sub ModifiedRowDeletedID(PersonID As Guid)
		If Object.Equals(Me.ID, PersonID) Then
			Me._rowWasDeletedInDatabase = True
		End If
	End Sub
	''' <summary>
	''' Outside a refresh, any property change sets _wasModified. Accessibility and the name and
	''' active fields also set _updateCredentials, and IsActive and Type set
	''' _allPersonCredentialsDirty; for example, changing Surname sets the first two flags only. A
	''' LastRefreshed change instead runs CheckForChanges under IsRefreshing so the events it raises
	''' do not count as edits. The base method is called in both cases.
	''' </summary>
	Protected Overrides Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
		If Not Me.IsRefreshing AndAlso e.PropertyName <> "LastRefreshed" Then
			If e.PropertyName = "Accessibility" Or e.PropertyName = "GivenName" Or e.PropertyName = "Surname" Or e.PropertyName = "IsActive" Then
				Me._updateCredentials = True
			End If
			If e.PropertyName = "IsActive" Or e.PropertyName = "Type" Then
				Me._allPersonCredentialsDirty = True
			End If
			Me._wasModified = True
		ElseIf Not Me.IsRefreshing AndAlso e.PropertyName = "LastRefreshed" Then
			Me.IsRefreshing = True
			Me.CheckForChanges(Me._currentRowVersion, Me._wasModified)
			Me.IsRefreshing = False
		End If
		MyBase.OnPropertyChanged(e)
	End Sub
	''' <summary>
	''' Removes every handler attached by the constructors and lazy getters. The DAL.Person events
	''' are shared, so without this the instance would stay reachable and keep reacting to other
	''' people's changes. Some children are disposed and others only cleared; the base Dispose runs
	''' even when this instance was already disposed.
	''' </summary>
	Protected Overrides Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If Me._commonFields IsNot Nothing Then
					RemoveHandler Me._commonFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
					RemoveHandler Me._commonFields.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
					Me._commonFields.Dispose()
					Me._commonFields = Nothing
				End If
				If Me._siteFields IsNot Nothing Then
					RemoveHandler Me._siteFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
					RemoveHandler Me._siteFields.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
					Me._siteFields.Clear()
					Me._siteFields = Nothing
				End If
				If Me._credentials IsNot Nothing Then
					RemoveHandler Me._credentials.CredentialAddedToSiteEvent, AddressOf CredentialAddedToSite
					RemoveHandler Me._credentials.CollectionChanged, AddressOf CredentialCollectionHasChanged
					RemoveHandler Me._credentials.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
					RemoveHandler Me._credentials.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
					Me._credentials.Clear()
					Me._credentials = Nothing
				End If
				If Me._enrolledSites IsNot Nothing Then
					RemoveHandler Me._enrolledSites.CollectionChanged, AddressOf EnrolledSitesCollectionChangedHandler
					RemoveHandler Me._enrolledSites.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
					RemoveHandler Me._enrolledSites.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
					Me._enrolledSites.Dispose()
					Me._enrolledSites = Nothing
				End If
				If Me._filteredEnrolledSites IsNot Nothing Then
					Me._filteredEnrolledSites.Clear()
					Me._filteredEnrolledSites = Nothing
				End If
				If Me._photos IsNot Nothing Then
					RemoveHandler Me._photos.CollectionChanged, AddressOf PersonPhotosCollectionHasChanged
					RemoveHandler Me._photos.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
					RemoveHandler Me._photos.DefaultImageChanged, AddressOf PersonDefaultImageHasChanged
					Me._photos.Dispose()
					Me._photos = Nothing
				End If
				If Me._visits IsNot Nothing Then
					RemoveHandler Me._visits.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
					RemoveHandler Me._visits.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
					Me._visits.Dispose()
					Me._visits = Nothing
				End If
				RemoveHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
				RemoveHandler DAL.Person.PersonModified, AddressOf PersonModified
				If Me._type IsNot Nothing Then
					Me._type = Nothing
				End If
				If Me._savedSystemTransaction IsNot Nothing Then
					Me._savedSystemTransaction.Dispose()
					Me._savedSystemTransaction = Nothing
				End If
				Me.AccessibilityValidationContext = Nothing
				Me.GivenNameValidationContext = Nothing
				Me.IsActiveValidationContext = Nothing
				Me.MiddleNameValidationContext = Nothing
				Me.SurnameValidationContext = Nothing
				Me.EmailValidationContext = Nothing
				' The direct table and the detached image DataSet belong to this person alone, so
				' they are disposed with it.
				If Me._directTable IsNot Nothing Then
					Me._directTable.Dispose()
				End If
				If Me._detachedDefaultImageTables IsNot Nothing Then
					Me._detachedDefaultImageTables.Dispose()
				End If
			End If
		End If
		MyBase.Dispose(disposing)
		Me.disposedValue = True
	End Sub
#End Region


#Region "Variables and Properties"

#Region "Events"
	''' <remarks>This is used to signal the user control to remove this item from the list it is trying to create.</remarks>
	Friend Event NewItemWasAccepted(ByVal sender As Object)
	''' <remarks>This is used to signal the user control to remove this item from the list it is trying to create. Commonly from local view models that control user controls.</remarks>
	Friend Event NewItemWasRejected(ByVal sender As Object)

	''' <remarks>Direct rows are ones which have been declared or new people where their moderated attribute has not been marked. DirectTable is not null when direct.</remarks>
	Friend ReadOnly Property IsInCommonTable As Boolean
		Get
			' True when the row came from the shared person table rather than a table of its own.
			Return Me._directTable Is Nothing
		End Get
	End Property

	''' <summary>
	''' Raised after a credential's new site led to automatic enrollment in that site.
	''' </summary>
	Public Event EnrolledByCredentialInSiteEvent(ByVal person As Person, site As Site)

#End Region

#Region "Dates and Times"
#End Region


#Region "IDs"
#End Region

#Region "Basic Values"
	''' <summary>
	''' At most one pending history transaction exists at a time. It is replaced on each save and
	''' disposed on accept, reject or a refresh that drops changes.
	''' </summary>
	Private _savedSystemTransaction As SystemTransaction = Nothing
	''' <summary>
	''' Kept apart from the row state because changes to children and to DefaultPhoto never touch
	''' the row; Save uses it to force the row into Modified.
	''' </summary>
	Protected Friend _wasModified As Boolean
	Public Overrides ReadOnly Property WasModified As Boolean
		Get
			Return Me._wasModified
		End Get
	End Property
	Private _rowWasDeletedInDatabase As Boolean
	''' <summary>
	''' Sticky until AcceptChanges. Besides the shared event, it is also set the first time the
	''' Deleted column reads True on a row that is neither Detached nor Deleted; reading a deleted
	''' DataRow's values would throw.
	''' </summary>
	Protected ReadOnly Property RowWasDeletedInDatabase() As Boolean
		Get
			If Not Me._rowWasDeletedInDatabase Then
				If (Me._row.RowState = DataRowState.Detached Or Me._row.RowState = DataRowState.Deleted) = False AndAlso CType(Me._row("Deleted"), Boolean) Then
					Me._rowWasDeletedInDatabase = True
				End If
			End If
			Return Me._rowWasDeletedInDatabase
		End Get
	End Property
	''' <summary>
	''' The opposite of IsInCommonTable; DefaultPhoto uses it to choose where image data is loaded.
	''' </summary>
	Public ReadOnly Property IsDetached As Boolean
		Get
			Return Me._directTable IsNot Nothing
		End Get
	End Property
	''' <summary>
	''' Tells the credential save, and a direct save's package update, that fields carried by
	''' credentials changed.
	''' </summary>
	Private _updateCredentials As Boolean
	''' <summary>
	''' Makes Save mark the ePlex groups of all credentials dirty, rather than only the modified
	''' ones.
	''' </summary>
	Private _allPersonCredentialsDirty As Boolean
	''' <summary>
	''' Shared argument instances, reused for every notification of each property.
	''' </summary>
	Protected Shared Shadows ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
	Protected Shared Shadows ReadOnly IsDeletedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsDeleted")
	Protected Shared Shadows ReadOnly AccessibilityEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Accessibility")
	''' <summary>
	''' Per-instance context for validating the Accessibility attribute rules; Dispose releases it.
	''' </summary>
	Private AccessibilityValidationContext As New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Accessibility"}
	''' <summary>
	''' Serialized as ExtendedEntry, matching the constructor's extendedEntry parameter. Like the
	''' other simple setters, it refuses deleted people, validates, records the old value in the
	''' history and then notifies.
	''' </summary>
	<System.ComponentModel.DataAnnotations.RequiredAttribute(ErrorMessageResourceName:="RequiredAccessibility", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), System.Runtime.Serialization.DataMember(Name:="ExtendedEntry", Order:=6)>
	Public Property Accessibility() As Boolean
		Get
			Return CType(Me._row("Accessibility"), Boolean)
		End Get
		Set(ByVal value As Boolean)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			Validator.ValidateProperty(value, Me.AccessibilityValidationContext)
			' The history entry is added before the write so it captures the previous value.
			Me._propertyHistory.Add("Accessibility", Me.Accessibility, Me, False, "", True, Nothing)
			Me._row("Accessibility") = value
			Me.OnPropertyChanged(Person.AccessibilityEventArgs)
		End Set
	End Property
	Protected Shared Shadows ReadOnly GivenNameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("GivenName")
	Private GivenNameValidationContext As New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GivenName"}
	<System.Runtime.Serialization.DataMember(Name:="GivenName", Order:=0, IsRequired:=True), System.ComponentModel.DataAnnotations.RequiredAttribute(ErrorMessageResourceName:="RequiredGivenName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), System.ComponentModel.DataAnnotations.StringLengthAttribute(50, ErrorMessageResourceName:="LengthGivenName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property GivenName() As String
		Get
			Return CType(Me._row("GivenName"), String)
		End Get
		Set(ByVal value As String)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			Validator.ValidateProperty(value, Me.GivenNameValidationContext)
			Me._propertyHistory.Add("GivenName", Me.GivenName, Me, False, "", True, Nothing)
			Me._row("GivenName") = value
			Me.OnPropertyChanged(Person.GivenNameEventArgs)
			' The display Name depends on this field, so Name is announced too.
			Me.OnPropertyChanged(Person.NameEventArgs)
		End Set
	End Property
	Protected Shared Shadows ReadOnly IsActiveEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsActive")
	''' <summary>
	''' The IsActive property, named by the bulk update settings.
	''' </summary>
	Public Shared ReadOnly IsActiveProperty As Reflection.PropertyInfo = GetType(Person).GetProperty("IsActive")
	Private IsActiveValidationContext As New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsActive"}
	<System.ComponentModel.DataAnnotations.RequiredAttribute(ErrorMessageResourceName:="RequiredPersonIsActive", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), System.Runtime.Serialization.DataMember(Name:="IsActive", Order:=5)>
	Public Property IsActive() As Boolean
		Get
			Return CType(Me._row("IsActive"), Boolean)
		End Get
		Set(ByVal value As Boolean)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			Validator.ValidateProperty(value, Me.IsActiveValidationContext)
			Me._propertyHistory.Add("IsActive", Me.IsActive, Me, True, "", True, Nothing)
			Me._row("IsActive") = value
			Me.OnPropertyChanged(Person.IsActiveEventArgs)
		End Set
	End Property
	Protected Shared Shadows ReadOnly MiddleNameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("MiddleName")
	Private MiddleNameValidationContext As New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "MiddleName"}
	<System.Runtime.Serialization.DataMember(Name:="MiddleName", Order:=1, EmitDefaultValue:=False), System.ComponentModel.DataAnnotations.StringLengthAttribute(50, ErrorMessageResourceName:="LengthMiddleName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property MiddleName() As String
		Get
			' ToString turns a DBNull middle name into an empty string instead of failing the
			' cast.
			Return Me._row("MiddleName").ToString
		End Get
		Set(ByVal value As String)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			Validator.ValidateProperty(value, Me.MiddleNameValidationContext)
			Me._propertyHistory.Add("MiddleName", Me.MiddleName, Me, False, "", True, Nothing)
			Me._row("MiddleName") = value
			Me.OnPropertyChanged(Person.MiddleNameEventArgs)
			Me.OnPropertyChanged(Person.NameEventArgs)
		End Set
	End Property
	''' <summary>
	''' Cached default image. It is refreshed when the photo list or its default changes, and by
	''' RejectChanges.
	''' </summary>
	Private _defaultPhoto As ValvivioImage
	''' <summary>
	''' Holds the tables used when a detached person's image is loaded without a photo list.
	''' </summary>
	Private _detachedDefaultImageTables As DataSet
	Protected Shared Shadows ReadOnly DefaultPhotoEventArgs As New System.ComponentModel.PropertyChangedEventArgs("DefaultPhoto")
	''' <summary>
	''' The getter uses the photo list's default once that list exists; otherwise it loads the image
	''' by person ID, into the detached DataSet for detached people. The setter needs Edit-People,
	''' or approval from the photo list for that image ID, with Guid.Empty standing for Nothing.
	''' </summary>
	Public Property DefaultPhoto() As ValvivioImage
		Get
			If Me._defaultPhoto Is Nothing Then
				If Me._photos Is Nothing Then
					If Me.IsDetached Then
						If Me._detachedDefaultImageTables Is Nothing Then Me._detachedDefaultImageTables = New DataSet
						Me._defaultPhoto = DAL.JoinImageLookup.GetImage(Me.ID, Me._detachedDefaultImageTables)
					Else
						Me._defaultPhoto = DAL.JoinImageLookup.GetImage(Me.ID, Nothing)
					End If
				Else
					Me._defaultPhoto = Me.Photos.DefaultImage
				End If
			End If
			Return Me._defaultPhoto
		End Get
		Set(ByVal value As ValvivioImage)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") AndAlso Not Me.Photos.CheckChangePersonDefaultPhotoWithAddPermissions(If(value Is Nothing, Guid.Empty, value.ID)) Then
				Throw New System.ComponentModel.DataAnnotations.ValidationException(String.Format(Utils.GetDataValidationResource("NoPermissionToEdit"), "EditPeople"))
			End If
			' Acts only on a real change: exactly one side Nothing, or both set with different
			' IDs. _wasModified is set directly because there is no row column or history entry
			' for it.
			If Me._defaultPhoto IsNot Nothing AndAlso value IsNot Nothing AndAlso Not Object.Equals(Me._defaultPhoto.ID, value.ID) OrElse Me._defaultPhoto Is Nothing AndAlso value IsNot Nothing OrElse Me._defaultPhoto IsNot Nothing AndAlso value Is Nothing Then
				Me._wasModified = True
				Me._defaultPhoto = value
				' The cache is updated before the photo list, so the DefaultImageChanged handler
				' sees no difference and does not announce the change a second time.
				Me.Photos.DefaultImage = value
				Me.OnPropertyChanged(Person.DefaultPhotoEventArgs)
			End If
		End Set
	End Property
	Protected Shared Shadows ReadOnly SurnameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Surname")
	Private SurnameValidationContext As New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Surname"}
	<System.ComponentModel.DataAnnotations.RequiredAttribute(ErrorMessageResourceName:="RequiredSurname", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), System.ComponentModel.DataAnnotations.StringLengthAttribute(50, ErrorMessageResourceName:="LengthSurname", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), System.Runtime.Serialization.DataMember(Name:="Surname", Order:=2, IsRequired:=True)>
	Public Property Surname() As String
		Get
			Return CType(Me._row("Surname"), String)
		End Get
		Set(ByVal value As String)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			Validator.ValidateProperty(value, Me.SurnameValidationContext)
			Me._propertyHistory.Add("Surname", Me.Surname, Me, False, "", True, Nothing)
			Me._row("Surname") = value
			Me.OnPropertyChanged(Person.SurnameEventArgs)
			Me.OnPropertyChanged(Person.NameEventArgs)
		End Set
	End Property
	Private _type As PersonType
	Protected Shared Shadows ReadOnly TypeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Type")
	<System.Runtime.Serialization.DataMember(Name:="Type", Order:=4)>
	Public Property Type() As PersonType
		Get
			' Resolves the type lazily from PersonType_ID. On a miss, the shared type list is
			' reloaded once and searched again, so the result is Nothing only when the ID is still
			' unknown after that.
			If Me._type Is Nothing AndAlso ApplicationSettings.PersonTypes IsNot Nothing Then
				Me._type = (From pt As PersonType In ApplicationSettings.PersonTypes Where Object.Equals(pt.ID, Me._row("PersonType_ID"))).FirstOrDefault
				If Me._type Is Nothing Then
					ApplicationSettings.PersonTypes.Refresh(True)
					Me._type = (From pt As PersonType In ApplicationSettings.PersonTypes Where Object.Equals(pt.ID, Me._row("PersonType_ID"))).FirstOrDefault
				End If
			End If
			Return Me._type
		End Get
		Set(ByVal value As PersonType)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			' Visitor users may assign only visitor types.
			If Threading.Thread.CurrentPrincipal.IsInRole("VisitorUser") AndAlso Not value.IsVisitor Then Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("MustBeVisitorType"))
			' A change in EPlexPersonType between the old and new type marks every credential's
			' ePlex groups as dirty for the next save.
			If value.EPlexPersonType <> Me.Type.EPlexPersonType Then
				If value.EPlexPersonType <> Enums.EPlexPersonTypes.NotUsed OrElse Me.Type.EPlexPersonType <> Enums.EPlexPersonTypes.NotUsed Then
					Me._allPersonCredentialsDirty = True
				End If
			End If
			' The old type is read through the getter before _type is replaced, so the history
			' records the previous type.
			Me._propertyHistory.Add("Type", Me.Type, Me, False, "", True, Nothing)
			Me._type = value
			Me._row("PersonType_ID") = value.ID
			Me.OnPropertyChanged(Person.TypeEventArgs)
		End Set
	End Property
	Protected Shared Shadows ReadOnly CommentEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Comment")
	<System.Runtime.Serialization.DataMember(Name:="Comment", Order:=7, EmitDefaultValue:=False)>
	Public Property Comment() As String
		Get
			' Comments are stored as UTF-8 bytes; a DBNull column reads as an empty string.
			If Not IsDBNull(Me._row("Comment")) Then
				Return Encoding.UTF8.GetString(DirectCast(Me._row("Comment"), Byte()))
			End If
			Return String.Empty
		End Get
		Set(ByVal value As String)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			' Unlike the other setters, the history entry carries Nothing instead of the old
			' comment text.
			Me._propertyHistory.Add("Comment", Nothing, Me, False, "", False, Nothing)
			' value must not be Nothing, since Encoding.GetBytes(String) throws
			' ArgumentNullException for it.
			Me._row("Comment") = Encoding.UTF8.GetBytes(value)
			Me.OnPropertyChanged(Person.CommentEventArgs)
		End Set
	End Property
	Protected Shared Shadows ReadOnly EmailEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Email")
	Private EmailValidationContext As New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}
	<System.Runtime.Serialization.DataMember(Name:="Email", Order:=3, EmitDefaultValue:=False), System.ComponentModel.DataAnnotations.StringLengthAttribute(255, ErrorMessageResourceName:="LengthEmails", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), System.ComponentModel.DataAnnotations.RegularExpressionAttribute("\w+([-+.']\w+)*@\w+([-.]\w+)*", ErrorMessageResourceName:="DataTypeEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), System.ComponentModel.DataAnnotations.DataTypeAttribute(ComponentModel.DataAnnotations.DataType.EmailAddress, ErrorMessageResourceName:="DataTypeEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Email() As String
		Get
			' A DBNull column reads as an empty string.
			Return If(IsDBNull(Me._row("Email")), String.Empty, Me._row("Email"))
		End Get
		Set(ByVal value As String)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			Validator.ValidateProperty(value, Me.EmailValidationContext)

			Me._propertyHistory.Add("Email", Me.Email, Me, False, "", True, Nothing)
			' Empty and whitespace-only input counts as no email; for example, three spaces store
			' Nothing rather than the spaces.
			If value Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then
				Me._row("Email") = Nothing
			Else
				Me._row("Email") = value
			End If
			Me.OnPropertyChanged(Person.EmailEventArgs)
		End Set
	End Property
	Public ReadOnly Property IsDeleted As Boolean
		Get
			' Reflects the Deleted column, not the DataRow state; reading it on a row in the
			' Deleted state would throw.
			Return DirectCast(Me._row("Deleted"), Boolean)
		End Get
	End Property
	Protected Shared Shadows ReadOnly SIDEventArgs As New System.ComponentModel.PropertyChangedEventArgs("SID")
	''' <summary>
	''' Gets or sets the SID
	''' </summary>
	Public Property SID() As String
		Get
			' A DBNull column reads as Nothing, not as an empty string.
			Return If(IsDBNull(Me._row("SID")), Nothing, Me._row("SID"))
		End Get
		Set(ByVal value As String)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")

			Me._propertyHistory.Add("SID", Me.SID, Me, False, "", True, Nothing)
			' Clearing the SID also clears ADlink. Setting one first checks that no other person
			' uses it, passing this person's ID, and sets ADlink to True. ADlink is changed
			' through its own setter, so it gets its own history entry and event.
			If value Is Nothing Then
				' Cant use conversions here because _row("SID") = Nothing will throw an error. VB Nothing translates into SQL equal to 0 and not NULL. <> does work to see if it is not null in SQL though.
				Me._row("SID") = DBNull.Value
				Me.ADlink = False
			Else
				If DAL.ADAgent.SIDExists(value, Me.ID) Then
					Throw New System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("SIDAlreadyUsed"))
				End If
				Me._row("SID") = value
				Me.ADlink = True
			End If
			Me.OnPropertyChanged(Person.SIDEventArgs)
		End Set
	End Property
	Protected Shared Shadows ReadOnly ADlinkEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ADlink")
	Public Property ADlink() As Boolean
		Get
			' Reads the ADLinked column, which SID's setter keeps in step with whether an SID is
			' present.
			Return CType(Me._row("ADLinked"), Boolean)
		End Get
		Set(ByVal value As Boolean)
			If Me.IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
			Me._propertyHistory.Add("ADlink", Me.ADlink, Me, False, "", True, Nothing)
			Me._row("ADLinked") = value
			Me.OnPropertyChanged(Person.ADlinkEventArgs)
		End Set
	End Property
	Protected Shared Shadows ReadOnly CustomUniqueIdentifierEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CustomUniqueIdentifier")
	Private CustomUniqueIdentifierValidationContext As New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CustomUniqueIdentifier"}
	<Runtime.Serialization.DataMember(Name:="CustomUniqueIdentifier", Order:=11), System.ComponentModel.DataAnnotations.StringLengthAttribute(255, ErrorMessageResourceName:="LengthCustomUniqueIdentifier", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property CustomUniqueIdentifier() As String
		Get
			Return If(IsDBNull(Me._row("CustomID")), String.Empty, Me._row("CustomID"))
		End Get
		Set(value As String)
			If Not ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
				Throw New ArgumentException(GetResource("CustomUniqueIdentifierNotEnabled"))
			Else
				Validator.ValidateProperty(value, Me.CustomUniqueIdentifierValidationContext)
				If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsRequired AndAlso String.IsNullOrEmpty(value) Then
					Throw New ArgumentException(GetResource("CustomUniqueIdentifierRequired"))
				Else
					Dim oldId As String = String.Empty
					If Me._row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(Me._row("CustomID", DataRowVersion.Original)) Then
						oldId = Me._row("CustomID", DataRowVersion.Original)
					End If
					If String.Compare(If(value, String.Empty).Trim, oldId, True) <> 0 AndAlso DAL.Person.CustomPersonIDExists(value) Then
						Throw New ArgumentException(GetResource("CustomUniqueIdentifierAlreadyUsed"))
					Else
						Me._propertyHistory.Add("CustomUniqueIdentifier", Me.CustomUniqueIdentifier, Me, True, "", True, Nothing)
						' Nothing is stored as DBNull; any other value is stored trimmed.
						Me._row("CustomID") = If(value Is Nothing, CObj(DBNull.Value), value.Trim)
						Me.OnPropertyChanged(Person.CustomUniqueIdentifierEventArgs)
						Me.OnPropertyChanged(Person.NameEventArgs)
					End If
				End If
			End If
		End Set
	End Property
	''' <summary>
	''' Returns an error message for a property, or an empty string, as Validate expects. For the
	''' custom identifier, the duplicate message is assigned last, so it replaces the required
	''' message if both apply.
	''' </summary>
	Default Public Overrides ReadOnly Property Item(propertyName As String) As String
		Get
			Dim result As String = String.Empty
			Select Case propertyName
				Case "CustomUniqueIdentifier"
					' Override data link properties with custom business rules.
					If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
						If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsRequired AndAlso String.IsNullOrEmpty(Me.CustomUniqueIdentifier) Then
							result = GetResource("CustomUniqueIdentifierRequired")
						End If

						Dim oldId As String = String.Empty
						If Me._row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(Me._row("CustomID", DataRowVersion.Original)) Then
							oldId = Me._row("CustomID", DataRowVersion.Original)
						End If
						If String.Compare(Me.CustomUniqueIdentifier, oldId, True) <> 0 AndAlso DAL.Person.CustomPersonIDExists(Me.CustomUniqueIdentifier) Then
							result = GetResource("CustomUniqueIdentifierAlreadyUsed")
						End If
					End If
				Case Else
					result = MyBase.Item(propertyName)
			End Select
			Return result
		End Get
	End Property
	''' <summary>
	''' Data set in which the information can be found for the person.
	''' </summary>
	''' <remarks>Direct rows are ones which have been declared or new people where their moderated attribute has not been marked. DirectTable is not null when direct.</remarks>
	Private _directTable As DataTable
#End Region

#Region "Lists"
#End Region


#Region "Object Lists"
	<System.Runtime.Serialization.DataMember(Name:="CommonFields", Order:=8, EmitDefaultValue:=False)>
	Public ReadOnly Property CommonFields() As PersonOptionalFieldList
		Get
			' Created on first access and wired like the constructor wiring, so Dispose can detach
			' it.
			If Me._commonFields Is Nothing Then
				Me._commonFields = New PersonOptionalFieldList(Me)

				AddHandler Me._commonFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
				AddHandler Me._commonFields.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
			End If
			Return Me._commonFields
		End Get
	End Property
	Private _commonFields As PersonOptionalFieldList
	Private _siteFields As PersonOptionalFieldList
	Private _credentials As CredentialList
	<System.Runtime.Serialization.DataMember(Name:="Credentials", Order:=10, EmitDefaultValue:=False)>
	Public ReadOnly Property Credentials() As CredentialList
		Get
			' Created lazily with the same four subscriptions as the parameterless constructor,
			' including the ones for automatic site enrollment and site pruning.
			If Me._credentials Is Nothing Then
				Me._credentials = New CredentialList(Me)

				AddHandler Me._credentials.CredentialAddedToSiteEvent, AddressOf CredentialAddedToSite
				AddHandler Me._credentials.CollectionChanged, AddressOf CredentialCollectionHasChanged
				AddHandler Me._credentials.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
				AddHandler Me._credentials.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
			End If
			Return Me._credentials
		End Get
	End Property

	Private _enrolledSites As PersonSettingsBySiteList
	''' <summary>
	''' Holds the subset of _enrolledSites that EnrolledSitesFilter lets the current principal see,
	''' using the same PersonSettingsBySite instances.
	''' </summary>
	Private _filteredEnrolledSites As Valvivio.HelperClasses.MTObservableCollection(Of PersonSettingsBySite)
	<System.Runtime.Serialization.DataMember(Name:="EnrolledSites", Order:=9, EmitDefaultValue:=False)>
	Public ReadOnly Property EnrolledSites() As Valvivio.HelperClasses.MTObservableCollection(Of PersonSettingsBySite)
		Get
			InitializeEnrolledSites()
			FilterEnrolledSitesAccordingToUser()
			Return Me._filteredEnrolledSites
		End Get
	End Property
	''' <summary>
	''' Unfiltered enrollments, including sites the current user cannot see.
	''' </summary>
	Protected Friend ReadOnly Property LoadedEnrolledSites() As PersonSettingsBySiteList
		Get
			InitializeEnrolledSites()
			Return Me._enrolledSites
		End Get
	End Property
	''' <summary>
	''' Builds the full list and wires it if needed. The filtered view is seeded once from that list
	''' and is kept in step afterwards by the handlers and the filter methods.
	''' </summary>
	Private Sub InitializeEnrolledSites()
		If Me._enrolledSites Is Nothing Then
			Me._enrolledSites = New PersonSettingsBySiteList(Me)
			AddHandler Me._enrolledSites.CollectionChanged, AddressOf EnrolledSitesCollectionChangedHandler
			AddHandler Me._enrolledSites.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
			AddHandler Me._enrolledSites.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
		End If
		If Me._filteredEnrolledSites Is Nothing Then
			Me._filteredEnrolledSites = New Valvivio.HelperClasses.MTObservableCollection(Of PersonSettingsBySite)(From psbs As PersonSettingsBySite In Me._enrolledSites Where ValvivioPrincipal.EnrolledSitesFilter(psbs) Select psbs)
		End If
	End Sub
	''' <summary>
	''' Should be called when the security context changes to make sure that users only see their context sites.
	''' </summary>
	Friend Sub RefreshSites()
		Me.IsRefreshing = True
		If Me._filteredEnrolledSites IsNot Nothing AndAlso Me._enrolledSites IsNot Nothing Then
			Dim psbs As PersonSettingsBySite
			For Each psbs In Me._filteredEnrolledSites.ToList
				If Not ValvivioPrincipal.EnrolledSitesFilter(psbs) Then
					Me._filteredEnrolledSites.Remove(psbs)
				End If
			Next
			For Each psbs In Me._enrolledSites
				If ValvivioPrincipal.EnrolledSitesFilter(psbs) AndAlso Not Me._filteredEnrolledSites.Contains(psbs) Then
					Me._filteredEnrolledSites.Add(psbs)
				End If
			Next
		End If
		If Me._credentials IsNot Nothing Then
			Me._credentials.RefreshSites()
		End If
		Me.IsRefreshing = False
	End Sub
	''' <summary>
	''' Takes a snapshot so entries can be removed while looping. The first pass drops entries that
	''' fail the filter or are no longer in the full list; the second adds passing entries that are
	''' missing and removes failing ones. Both collections must already exist.
	''' </summary>
	Private Sub FilterEnrolledSitesAccordingToUser()
		Dim psbs As PersonSettingsBySite
		For Each psbs In Me._filteredEnrolledSites.ToList
			If ValvivioPrincipal.EnrolledSitesFilter(psbs) Then
				If Not Me._enrolledSites.Contains(psbs) Then
					Me._filteredEnrolledSites.Remove(psbs)
				End If
			ElseIf Me._filteredEnrolledSites.Contains(psbs) Then
				Me._filteredEnrolledSites.Remove(psbs)
			End If
		Next
		For Each psbs In Me._enrolledSites
			If ValvivioPrincipal.EnrolledSitesFilter(psbs) Then
				If Not Me._filteredEnrolledSites.Contains(psbs) Then
					Me._filteredEnrolledSites.Add(psbs)
				End If
			ElseIf Me._filteredEnrolledSites.Contains(psbs) Then
				Me._filteredEnrolledSites.Remove(psbs)
			End If

		Next
	End Sub
	Private _photos As ValvivioImageList
	Public ReadOnly Property Photos() As ValvivioImageList
		Get
			' Lazily created and wired so changes to the default image update the cached
			' DefaultPhoto.
			If Me._photos Is Nothing Then
				Me._photos = New ValvivioImageList(Me)

				AddHandler Me._photos.CollectionChanged, AddressOf PersonPhotosCollectionHasChanged
				AddHandler Me._photos.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
				AddHandler Me._photos.DefaultImageChanged, AddressOf PersonDefaultImageHasChanged
			End If
			Return Me._photos
		End Get
	End Property
	Private _visits As VisitList
	Public ReadOnly Property Visits As VisitList
		Get
			' Only child changes are subscribed; adding or removing visits themselves does not set
			' _wasModified through these handlers.
			If Me._visits Is Nothing Then
				Me._visits = New VisitList(Me)

				AddHandler Me._visits.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
				AddHandler Me._visits.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
			End If
			Return Me._visits
		End Get
	End Property
#End Region


#Region "Object Links"
	''' <summary>
	''' Includes the middle name only when that feature is on and the name is not blank, and
	''' prefixes the custom identifier when it is set to be shown. For example, Given, M and Sur
	''' with middle names on and identifier X9 displayed give "(X9) Given M Sur".
	''' </summary>
	Public ReadOnly Property Name() As String
		Get
			Dim result As String
			If ApplicationSettings.AppSettings.MiddleNameEnabled AndAlso Not String.IsNullOrWhiteSpace(Me.MiddleName) Then
				result = String.Format("{0} {1} {2}", Me.GivenName, Me.MiddleName, Me.Surname)
			Else
				result = String.Format("{0} {1}", Me.GivenName, Me.Surname)
			End If
			If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled AndAlso ApplicationSettings.AppSettings.CustomPersonIdentifier.DisplayInObjectName AndAlso Not String.IsNullOrEmpty(Me.CustomUniqueIdentifier) Then
				result = String.Format("({0}) {1}", Me.CustomUniqueIdentifier, result)
			End If
			Return result
		End Get
	End Property
#End Region


#Region "System.Object Overrides"
	''' <summary>
	''' Shows the display name, so lists bound without a display member show the same text as Name.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Me.Name
	End Function
#End Region

#End Region

End Class
