Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Wraps one Holiday for one Site through a join row. The Holiday itself is saved, deleted,
''' accepted or rejected from here only when it is not a master holiday.
''' </summary>
Public Class SiteHoliday
  Inherits UniqueBase
  Implements IEquatable(Of SiteHoliday)


#Region "Delegates & Events"
  '=========================================================================
  ' Events
  '=========================================================================
  Friend Delegate Sub SiteHolidayRejectedEventHandler(ByVal item As SiteHoliday)
  ''' <summary>
  ''' Raised when the wrapped holiday is rejected, or when RejectChanges leaves the join row
  ''' Detached.
  ''' </summary>
  Friend Event SiteHolidayRejected As SiteHolidayRejectedEventHandler

  Friend Delegate Sub SiteHolidayDeletedEventHandler(ByVal item As SiteHoliday)
  ''' <summary>
  ''' Raised when the wrapped holiday is deleted, a matching DAL HolidayDeleted arrives, or
  ''' AcceptChanges leaves the row Detached.
  ''' </summary>
  Friend Event SiteHolidayDeleted As SiteHolidayDeletedEventHandler

  Public Delegate Function SiteHolidayValidationDelegate(ByVal sHoliday As SiteHoliday) As Boolean

#End Region

  Private _validationDelegate As SiteHolidayValidationDelegate

  '=========================================================================
  ' Fields
  '=========================================================================
  Private _wasModified As Boolean
  ''' <summary>
  ''' Cached copy of the row value; CheckForChanges compares it with the row to spot changes made
  ''' outside the setter.
  ''' </summary>
  Private _holidayType As Integer
  Private _holiday As Holiday
  ''' <summary>
  ''' Key for equality and hashing; set only in the constructors, so it stays fixed when the row is
  ''' swapped.
  ''' </summary>
  Private _holidayID As Guid

  ' Used to record the deletion action when the EntirePropertyDayHoliday is deleted
  Private _deletedSystemTransaction As SystemTransaction = Nothing
  ' Used to record the change in properties when the SiteHoliday is saved
  Private _savedSystemTransaction As SystemTransaction = Nothing
  Private _includeInEPlex As Boolean
  Private _includeInEPlexChanged As Boolean

  ' Property Changed EventArgs
  Private MasterHolidayChangedArgs As New System.ComponentModel.PropertyChangedEventArgs("MasterHoliday")
  Private HolidayTypeChangedArgs As New System.ComponentModel.PropertyChangedEventArgs("HolidayType")
  Private IncludeInEPlexChangedArgs As New System.ComponentModel.PropertyChangedEventArgs("IncludeInEPlex")

  ' ValidationContext instances used to validate individual Properties
  Private HolidayTypeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "HolidayType"}

  '=========================================================================
  ' Public Properties
  '=========================================================================
  <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredHolidayType"), Range(0, 2, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredHolidayType")>
  Public Property HolidayType() As Integer
    Get
      Return CInt(_row("HolidayType"))
    End Get
    Set(value As Integer)
      ' Throws before any state changes when the value is outside 0 to 2.
      Validator.ValidateProperty(value, HolidayTypeValidationContext)

      ' Runs before the row is written, so the getter still returns the old value here.
      _propertyHistory.Add("HolidayType", HolidayType, Me)


      _holidayType = value
      _row("HolidayType") = value
      _wasModified = True
      OnPropertyChanged(HolidayTypeChangedArgs)
    End Set
  End Property

#Region "Holiday Property / MasterHoliday Property"
  Public ReadOnly Property Holiday() As Holiday
    Get
      Return _holiday
    End Get
  End Property

  Public ReadOnly Property MasterHoliday() As Holiday
    Get
      ' Nothing for a site-specific holiday; callers must check before use.
      If Not _holiday.IsMaster Then Return Nothing
      Return _holiday
    End Get
  End Property
#End Region

  Public Overrides ReadOnly Property WasModified() As Boolean
    Get
      Return _wasModified
    End Get
  End Property

#Region "Name Property"
  Public ReadOnly Property Name() As String
    Get
      Return _holiday.Name
    End Get
  End Property
#End Region


  Public Property IncludeInEPlex() As Boolean
    Get
      ' Deleted and Detached rows are not read; the last cached value is returned instead.
      If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached Then
        _includeInEPlex = CBool(_row("IncludeInEPlex"))
      End If
      Return _includeInEPlex
    End Get

    Set(value As Boolean)
      ' The getter runs before the assignment, so history records the previous value.
      _propertyHistory.Add("IncludeInEPlex", IncludeInEPlex, Me)

      _includeInEPlex = value
      _row("IncludeInEPlex") = value
      _wasModified = True

      ' Raise the PropertyChanged event
      _includeInEPlexChanged = True
      OnPropertyChanged(IncludeInEPlexChangedArgs)
    End Set
  End Property

  ''' <summary>
  ''' True from the setter until the next AcceptChanges or RejectChanges.
  ''' </summary>
  Public ReadOnly Property IncludeInEPlexChanged As Boolean
    Get
      Return _includeInEPlexChanged
    End Get
  End Property


  '=========================================================================
  ' Constructors
  '=========================================================================
  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site, ByVal h As Holiday)
    MyBase.New(row, parent)
    Me.Parent = parent
    _holiday = h
    _holidayType = CInt(row("HolidayType"))
    _row("IncludeInEPlex") = row("IncludeInEPlex")
    _holidayID = CType(row("Holiday_ID"), Guid)
    ' Only site-specific holidays get checks against this site's other holidays; master holidays
    ' are left unhooked.
    If Not _holiday.IsMaster Then
      _holiday.SetDateValidationDelegate(New Holiday.HolidayDateValidationDelegate(AddressOf DateIsInvalid))
      _holiday.SetPatternValidationDelegate(New Holiday.HolidayPatternValidationDelegate(AddressOf PatternIsInvalid))
    End If
#Region "Add Event Handlers"
    AddHandler _holiday.HolidayRejected, AddressOf HolidayRejected
    AddHandler _holiday.PropertyChanged, AddressOf HolidayPropertyWasChanged
    AddHandler _holiday.HolidayDeleted, AddressOf HolidayDeleted
    ' These DAL events are not tied to this instance, so each handler checks IDs before acting.
    AddHandler DAL.JoinSiteHolidays.ModifiedSiteHolidayRemoved, AddressOf ModifiedSiteHolidayRowDeleted
    AddHandler DAL.JoinSiteHolidays.HolidayDeleted, AddressOf HolidayDeletedHandler
#End Region
  End Sub

  ' This constructor is used when creating a newly inserted SiteHoliday
  ' (DataRow.RowState = Detached).
  ' A DataRow.RowState of Detached indicates that this DataRow is not (yet) 
  ' part of any DataRowCollection. 
  Protected Friend Sub New(ByVal s As Site, ByVal h As Holiday)
    ' The new row starts Detached, which Save records as Created.
    MyBase.New(DAL.JoinSiteHolidays.Create(s.ID, h.ID), s)

    _holiday = h
    If Not _holiday.IsMaster Then
      _holiday.SetDateValidationDelegate(New Holiday.HolidayDateValidationDelegate(AddressOf DateIsInvalid))
      _holiday.SetPatternValidationDelegate(New Holiday.HolidayPatternValidationDelegate(AddressOf PatternIsInvalid))
    End If
    ' Defaults go straight to the row, bypassing the setters, so no history entry is added and
    ' WasModified stays False.
    _row.Item("HolidayType") = 0
    _row.Item("IncludeInEPlex") = False
    _row.Item("Holiday_ID") = h.ID
    _holidayID = h.ID
    _holidayType = 0

#Region "Add Event Handlers"
    AddHandler _holiday.HolidayRejected, AddressOf HolidayRejected
    AddHandler _holiday.PropertyChanged, AddressOf HolidayPropertyWasChanged
    AddHandler _holiday.HolidayDeleted, AddressOf HolidayDeleted
    AddHandler DAL.JoinSiteHolidays.ModifiedSiteHolidayRemoved, AddressOf ModifiedSiteHolidayRowDeleted
    AddHandler DAL.JoinSiteHolidays.HolidayDeleted, AddressOf HolidayDeletedHandler
#End Region
  End Sub

  '=========================================================================
  ' PreSave    
  '=========================================================================
  Friend Overrides Sub PreSave()
    MyBase.PreSave()

    ' Perform the pre save of the encapsulated Holiday only if it's not a 
    ' Master Holiday object.
    If Not _holiday.IsMaster Then _holiday.PreSave()
    ' Reached from Save only when the row is not Deleted.
    DAL.JoinSiteHolidays.Add(_row)
  End Sub

  '=========================================================================
  ' Save   
  '=========================================================================
  Friend Overloads Sub Save(ByVal transaction As Data.Common.DbTransaction)

    ' A SiteHoliday may be deleted in 3 ways: 
    ' 1. Delete (the property holiday type) Holiday type
    ' 2. Delete the Holiday from the Master Holiday Library
    ' 3. Default Site Holiday change

    Dim transactionType As Enums.SystemTransactionType = Nothing

    ' Determine the System Transaction 
    If _row.RowState = DataRowState.Detached Then
      transactionType = Enums.SystemTransactionType.Created
    ElseIf _row.RowState = DataRowState.Deleted Then
      transactionType = Enums.SystemTransactionType.Deleted
    Else
      transactionType = Enums.SystemTransactionType.Updated
    End If


    ' 2. Delete the Holiday from the Holiday Library
    '    Delete the Holiday only if this SiteHoliday is being deleted 
    '    AND SiteHoliday does not wrap a Master Holiday object.
    If _row.RowState <> DataRowState.Deleted Then
      ' The transaction type was fixed above, before this call can change the row's state, so a
      ' new row is still recorded as Created.
      PreSave()
    End If
    Dim isMasterHoliday As Boolean = _holiday.IsMaster
    ' The holiday is saved before the join row; master holidays are never saved from a site.
    If Not isMasterHoliday Then _holiday.Save(transaction)

    ' 1. Delete (the property holiday type) Holiday type
    ' The _row's RowState is of type Deleted. Deleting the row from the 
    ' DataTable was handled in the Delete Method. When the table is updated via the
    ' adapter, it will only delete the row if the rowstate is set to
    ' Deleted.
    If _row.RowState = DataRowState.Deleted Then
      ' For a deleted row, the join row is written here only for a master holiday; otherwise only
      ' the holiday save above runs.
      If isMasterHoliday Then
        DAL.JoinSiteHolidays.Save(_row, transaction)
      End If
    Else ' The only record that was updated was the SiteHoliday recurrrence type
      DAL.JoinSiteHolidays.Save(_row, transaction)

    End If

    ' 3. Default Site Holiday change
    If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
    ' Moves the holiday's history into this item so one system transaction records both, and
    ' clears it so it is not recorded twice.
    If _holiday._propertyHistory.Count > 0 Then
      For Each ph As PropertyHistory In _holiday._propertyHistory
        _propertyHistory.Add(ph)
      Next
      _holiday._propertyHistory.Clear()
    End If

    ' A pending deletion wins: its transaction, built in Delete without history, is saved instead
    ' of a change record. With no history and no deletion, nothing is recorded.
    If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
      _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, CType(Parent, Site))
      _savedSystemTransaction.Save(transaction)
    ElseIf _deletedSystemTransaction IsNot Nothing Then
      ' Save the _deletedTransaction after the Holiday is deleted
      _deletedSystemTransaction.Save(transaction)
    End If

  End Sub

  '=========================================================================
  ' Delete    
  '=========================================================================
  Protected Friend Overrides Sub Delete()
    ' Only the first Delete builds the transaction, so repeated calls record one deletion.
    If _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, CType(Parent, Site))
    End If

    ' 1. Delete the (property holiday type) Holiday type
    DAL.JoinSiteHolidays.Delete(_row)

    ' 2. Delete the (Secondary) Holiday record associated with this SiteHoliday
    ' Only delete the holiday if the SiteHoliday is not a bridge holiday
    If Not _holiday.IsMaster Then _holiday.Delete()

  End Sub


  '=========================================================================
  ' AcceptChanges
  '=========================================================================  
  Friend Shadows Sub AcceptChanges()
    ' Accept Holiday Changes at the end of the Site Save Method
    ' Accept changes against the classes encapsulated object(s)
    If _holiday IsNot Nothing Then
      If Not _holiday.IsMaster Then _holiday.AcceptChanges()
    End If
    DAL.JoinSiteHolidays.AcceptChanges(_row)

    ' A row left Detached after accepting is reported as deleted so owners can drop this item.
    If _row.RowState = DataRowState.Detached Then RaiseEvent SiteHolidayDeleted(Me)
    _propertyHistory.Clear()
    _holiday._propertyHistory.Clear()

    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If

    If _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.AcceptChanges()
      _deletedSystemTransaction = Nothing
    End If

    _wasModified = False
    _includeInEPlexChanged = False
  End Sub

  '=========================================================================
  ' RejectChanges
  '=========================================================================
  Public Overrides Sub RejectChanges()
    MyBase.RejectChanges()
    ' Reject changes against the classes encapsulated object(s)
    If Not _holiday.IsMaster Then _holiday.RejectChanges()
    If _row.RowState <> DataRowState.Unchanged Then
      MyBase.RejectChanges()
      ' A row left Detached by the rejection is reported as rejected so owners drop this item;
      ' otherwise bindings refresh with the restored values.
      If _row.RowState = DataRowState.Detached Then
        RaiseEvent SiteHolidayRejected(Me)
      Else
        RaisePropertyChangedEvents()
      End If
    End If
    _propertyHistory.Clear()
    _holiday._propertyHistory.Clear()

    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If

    If _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.RejectChanges()
      _deletedSystemTransaction = Nothing
    End If

    _wasModified = False
    _includeInEPlexChanged = False

  End Sub

  '=========================================================================
  ' ToString    
  '=========================================================================
  Public Overrides Function ToString() As String
    Return Name
  End Function

  '=========================================================================
  ' Protected and Friend Methods
  '=========================================================================
  Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
    ' Only rows newer than maxRowVersion are checked; a HolidayType differing from the cached
    ' value raises change events without marking the item modified.
    If OriginalRowVersion > maxRowVersion Then

      ' has HolidayType changed
      If _holidayType <> _row("HolidayType") Then RaisePropertyChangedEvents()

    End If
    ' Do not check for changes against the Holiday property. Site holiday properties should only be saved 
    ' when the change is made by the client. Dependant child changes are triggered by the parent and should
    ' not trigger a user save.
  End Sub

  ''' <summary>
  ''' Changes found here come from a refresh, not the user. The holiday's PropertyChanged would set
  ''' _wasModified through HolidayPropertyWasChanged, so the flag is saved and restored around the
  ''' check.
  ''' </summary>
  Friend Sub CheckForHolidayChanges(ByVal holidayMaxRowVersion As Long)
    ' Save the current state of _wasModified
    Dim wasModified As Boolean = _wasModified

    ' Check for changes against the encapsulated Holiday property
    If _holiday IsNot Nothing Then _holiday.CheckForChanges(holidayMaxRowVersion)

    ' ONLY reset this instance's _wasModified flag.
    _wasModified = wasModified

    ' Do not check for changes against the Holiday property. Site holiday properties should only be saved 
    ' when the change is made by the client. Dependant child changes are triggered by the parent and should
    ' not trigger a user save.
  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()
    OnPropertyChanged(HolidayTypeChangedArgs)
    OnPropertyChanged(IncludeInEPlexChangedArgs)
  End Sub

  ' Handle the case where the UniqueHoliday or the Special Occasion is 
  ' being deleted. In this case the DataRowState of this SiteHoliday 
  ' will be "Detached" because the related DataRow has been detached from 
  ' the DataTable. 
  ' Handle the case when a Master Holiday is edited and the Holiday is rejected.
  Private Sub HolidayRejected(ByVal item As Holiday)
    RaiseEvent SiteHolidayRejected(Me)
  End Sub

  Private Sub HolidayDeleted(item As Holiday)
    RaiseEvent SiteHolidayDeleted(Me)
  End Sub

  ' The Holiday is being saved. Raise this SiteHoliday's PropertyChanged event        
  ' to signal the SiteHolidayBindingSource to Save the SiteHoliday as well.
  ' Note: The Holiday will be rejected if it is not a MasterHolidayItem.  
  Private Sub HolidayPropertyWasChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
    ' Only set the _wasModified flag if the changed property is not LastRefreshed AND if the Holiday is 
    ' not a MasterHoliday
    If Not _holiday.IsMaster AndAlso e.PropertyName <> "LastRefreshed" Then
      ' A LastRefreshed change is not an edit, and master holiday changes never mark a site's
      ' holiday modified.
      _wasModified = True
    End If
  End Sub

  Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
    Dim isValid As Boolean = MyBase.Validate(validationErrors)

    ' Validate the Holiday property for this SiteHoliday
    isValid = isValid And _holiday.Validate(validationErrors)

    Return isValid

  End Function

  ''' <summary>
  ''' Result for date d: False when Holidays.DateExistsInList returns True. For Annually or Once,
  ''' True when the database has no match; with a match, True if the matching loaded holiday recurs
  ''' by pattern or has another date, False if it has date d or is not loaded.
  ''' </summary>
  Private Function DateIsInvalid(d As Date?) As Boolean
    If d.HasValue Then
      If CType(Parent, Site).Holidays.DateExistsInList(Holiday.ID, d.Value) Then Return False
      If Holiday.RecurrenceMode = Enums.HolidayRecurrenceMode.Annually OrElse Holiday.RecurrenceMode = Enums.HolidayRecurrenceMode.Once Then
        Dim existingHolidayID As Guid
        If DAL.JoinSiteHolidays.SiteContainsDate(CType(Parent, Site).ID, Holiday.ID, d.Value, existingHolidayID, Holiday.RecurrenceMode) Then
          ' The database match is resolved against the holidays already loaded for this site.
          Dim existingSiteHoliday = CType(Parent, Site).Holidays.FirstOrDefault(Function(x) Object.Equals(x.Holiday.ID, existingHolidayID))
          If existingSiteHoliday IsNot Nothing Then
            If existingSiteHoliday.Holiday.RecurrenceMode = Enums.HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
              Return True
            End If
            If existingSiteHoliday.Holiday.HolidayDate = d Then
              Return False
            End If
            Return True
          End If
          Return False
        End If
        Return True
      End If
    End If
    ' Reached with no date, or with a date under another recurrence mode; only pattern recurrence
    ' gives True.
    If Holiday.RecurrenceMode = Enums.HolidayRecurrenceMode.AnnuallyBasedOnPattern Then Return True
    Return False
  End Function

  ''' <summary>
  ''' False when Holidays.PatternExistsInList returns True. For pattern recurrence with a database
  ''' match, False if the matching loaded holiday has the same week, day and month or is not loaded,
  ''' otherwise True. Every other case returns True.
  ''' </summary>
  Private Function PatternIsInvalid(ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean
    If CType(Parent, Site).Holidays.PatternExistsInList(Holiday.ID, week, day, month) Then Return False
    If Holiday.RecurrenceMode = Enums.HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
      Dim existingHolidayID As Guid
      If DAL.JoinSiteHolidays.SiteContainsPattern(CType(Parent, Site).ID, Holiday.ID, week, day, month, existingHolidayID) Then
        Dim existingSiteHoliday = CType(Parent, Site).Holidays.FirstOrDefault(Function(x) Object.Equals(x.Holiday.ID, existingHolidayID))
        If existingSiteHoliday IsNot Nothing Then
          If existingSiteHoliday.Holiday.RecurrenceMode = Enums.HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
            If existingSiteHoliday.Holiday.RecurrenceWeek = week AndAlso existingSiteHoliday.Holiday.RecurrenceMonth = month AndAlso existingSiteHoliday.Holiday.RecurrenceDay = day Then Return False
          End If
          Return True
        End If
        Return False
      End If
    End If
    Return True
  End Function

  ' JoinSiteHolidays_ModifiedSiteHolidayRemoved handles the event where the modifed SiteHoliday
  ' is removed from (detached from) the DataTable and moved to the EndOfLoad... the RowState will
  ' then be Detached.
  Private Sub ModifiedSiteHolidayRowDeleted(ByVal r As DataRow, ByVal sid As Guid)
    ' Acts only for this site and holiday: the current row is removed from its table and replaced
    ' by r.
    If Object.Equals(sid, Parent.id) AndAlso Object.Equals(r("Holiday_ID"), Holiday.ID) Then
      ' Remove the EntirePropertyDayHoliday from the DataTable
      _row.Table.Rows.Remove(_row)
      ' Because these are all foriegn key constraints on the primary key only
      ' need to update the DataRow of generated SiteHoliday.
      _row = r
    End If

  End Sub

  ' Serious programming error all of the SiteHoliday children must be first deleted before 
  ' deleting the "Master" Holiday.
  Private Sub HolidayDeletedHandler(ByVal id As Guid)
    ' Filters by holiday ID only, so every site's item for that holiday raises the event.
    If Object.Equals(_holiday.ID, id) Then RaiseEvent SiteHolidayDeleted(Me)
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso Not disposedValue Then
      RemoveHandler _holiday.HolidayRejected, AddressOf HolidayRejected
      RemoveHandler _holiday.PropertyChanged, AddressOf HolidayPropertyWasChanged
      RemoveHandler _holiday.HolidayDeleted, AddressOf HolidayDeleted
      RemoveHandler DAL.JoinSiteHolidays.ModifiedSiteHolidayRemoved, AddressOf ModifiedSiteHolidayRowDeleted
      RemoveHandler DAL.JoinSiteHolidays.HolidayDeleted, AddressOf HolidayDeletedHandler
    End If
    MyBase.Dispose(disposing)
  End Sub
#Region "Override Equals and GetHashCode"
  ' SiteHoliday objects are equal if the parent site's and child holidays are equal.
  ' Override Equals()
  Public Overloads Function Equals(other As SiteHoliday) As Boolean Implements IEquatable(Of SiteHoliday).Equals
    If other Is Nothing Then Return False
    ' Two items are equal when they wrap the same holiday ID for the same site ID; GetHashCode
    ' uses the same pair.
    Return Object.Equals(_holidayID, other._holidayID) And Object.Equals(Parent.ID, other.Parent.ID)
  End Function

  Public Overrides Overloads Function Equals(ByVal other As Base) As Boolean
    If TypeOf other Is SiteHoliday Then
      Return Object.Equals(_holidayID, CType(other, SiteHoliday)._holidayID) And Object.Equals(Parent.ID, CType(other, SiteHoliday).Parent.ID)
    End If
    Return False
  End Function

  Public Overrides Overloads Function Equals(ByVal other As Guid) As Boolean
    ' Compares the holiday ID only, ignoring the site.
    Return Object.Equals(_holidayID, other)
  End Function

  Public Overrides Overloads Function Equals(ByVal other As Object) As Boolean
    If TypeOf other Is SiteHoliday Then
      Return Object.Equals(_holidayID, CType(other, SiteHoliday)._holidayID) And Object.Equals(Parent.ID, CType(other, SiteHoliday).Parent.ID)
    End If
    Return False
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return _holidayID.GetHashCode Xor Parent.ID.GetHashCode
  End Function

  Public Shared Operator =(ByVal base1 As SiteHoliday, ByVal base2 As SiteHoliday) As Boolean
    ' base1 must not be Nothing; a Nothing base2 gives False.
    Return base1.Equals(base2)
  End Operator

  Public Shared Operator <>(ByVal base1 As SiteHoliday, ByVal base2 As SiteHoliday) As Boolean
    ' Same rule: base1 must not be Nothing.
    Return Not base1.Equals(base2)
  End Operator

#End Region


End Class
