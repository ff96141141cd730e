' Keeps an intrusion panel (ICU) in step with the database and queues the command packages sent to
' it. Zones, partitions, areas and users are child lists that report edits through ItemChanged,
' and property changes on the panel and its Communication object also set the modified flag. Save,
' Delete, AcceptChanges, RejectChanges and Refresh walk the panel row, the child lists, the queued
' command rows and the audit SystemTransaction objects together, so all of them commit or roll
' back as one. The upload, clock and status methods hand per-panel-type commands to Comms, and the
' upload and clock methods also record a DeviceUpload transaction.
Imports System.IO
Imports System.Data.Common
Imports Telerik.Reporting.Processing
Imports System.Security
Imports System.Security.Cryptography
Imports Telerik.Reporting
Imports System.Security.Principal
Imports System.Reflection
Imports System.Runtime.Serialization
Imports Valvivio.DAL
Imports System.Threading
Imports EplexKnownObjects
Imports Valvivio.Enums
Imports PPCLists
Imports WirelessTools

''' <summary>
''' Specialized class for the ICU panels.
''' </summary>

<DataContract(Name:="ICU")>
Public Class ICU
  Inherits Panel

#Region "Private Variables"
  ''' <summary>
  ''' Friend so other classes in the assembly can mark the panel dirty. AcceptChanges and
  ''' RejectChanges clear it, and Refresh restores the value it had beforehand.
  ''' </summary>
  Friend _wasModified As Boolean
  Private _control As Panel
  Private _allPartitions As IntrusionPartitionList
  Private _allAreas As IntrusionAreaList
  Private _allZones As IntrusionZoneList
  Private _allUsers As IntrusionUserList

  ''' <summary>
  ''' Command rows queued during Save(transaction) and written in the same database transaction.
  ''' Each is accepted or rejected together with the panel, and the list is then cleared.
  ''' </summary>
  Private _CommsICURows As New List(Of DataRow)

  ''' <summary>
  ''' Audit record for a pending delete. DeleteICU creates it at most once, and once it exists Save
  ''' writes it instead of a property-history record.
  ''' </summary>
  Private _deletedSystemTransaction As SystemTransaction = Nothing
  ''' <summary>
  ''' Audit record built from _propertyHistory on the last save. A later save rejects it before
  ''' building a new one, so a retried save does not leave two of them.
  ''' </summary>
  Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region "Public Variables"

  Friend Event PanelTypeRejected(item As ICU)

  Public Overrides ReadOnly Property WasModified As Boolean
    Get
      Return _wasModified
    End Get
  End Property

  ''' <summary>
  ''' Created on first access for panels loaded from a row, with the ItemChanged handler attached.
  ''' The Nothing checks elsewhere skip lists that were never touched. The other three list
  ''' properties work the same way.
  ''' </summary>
  Public ReadOnly Property Zones As IntrusionZoneList
    Get
      If _allZones Is Nothing Then
        _allZones = New IntrusionZoneList(Me)
        AddHandler _allZones.ItemChanged, AddressOf CollectionItemWasChanged
      End If
      Return _allZones
    End Get
  End Property

  Public ReadOnly Property Partitions As IntrusionPartitionList
    Get
      If _allPartitions Is Nothing Then
        _allPartitions = New IntrusionPartitionList(Me)
        AddHandler _allPartitions.ItemChanged, AddressOf CollectionItemWasChanged
      End If
      Return _allPartitions
    End Get
  End Property

  Public ReadOnly Property Areas As IntrusionAreaList
    Get
      If _allAreas Is Nothing Then
        _allAreas = New IntrusionAreaList(Me)
        AddHandler _allAreas.ItemChanged, AddressOf CollectionItemWasChanged
      End If
      Return _allAreas
    End Get
  End Property

  Public ReadOnly Property Users As IntrusionUserList
    Get
      If _allUsers Is Nothing Then
        _allUsers = New IntrusionUserList(Me)
        AddHandler _allUsers.ItemChanged, AddressOf CollectionItemWasChanged
      End If
      Return _allUsers
    End Get
  End Property

#End Region

#Region "Constructor"
  ''' <summary>
  ''' Constructor for existing devices
  ''' </summary>
  ''' <param name="row"></param>
  ''' <exception cref="ArgumentException"></exception>
  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)

    ' Existing panels get their child lists later, from the lazy properties, so only the
    ' property-change handlers are attached here.
    MyBase.New(row, parent)
    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    AddHandler Communication.PropertyChanged, AddressOf PropertyHasChanged

  End Sub

  ''' <summary>
  ''' Constructor for new devices. 
  ''' </summary>
  ''' <param name="parent"></param>
  ''' <param name="type"></param>
  ''' <exception cref="ArgumentException"></exception>
  Protected Friend Sub New(ByVal parent As Site, ByVal type As PanelType)
    MyBase.New(parent, type)
    ' The suffix counts the panels already on the site, so a site with two panels names the new
    ' one "<resource> # 3".
    _row("Name") = String.Format("{0} # {1}", GetResource("ICU"), parent.Panels.Count + 1)
    Dim areaCount As Int32
    Dim partitionCount As Int32
    Dim zoneCount As Int32
    Dim userCount As Int32

    ' Sets the child counts for each model. A type not listed leaves all four counts at 0, and the
    ' lists are created empty. The DMPXR550 and MR52 types get 32 areas and no partitions, while
    ' the other types get partitions and no areas.
    Select Case type
      Case PanelType.DSCPC1616
        zoneCount = 16
        partitionCount = 2
        userCount = 48
      Case PanelType.DSCPC1832
        zoneCount = 32
        partitionCount = 4
        userCount = 72
      Case PanelType.DSCPC1864
        zoneCount = 64
        partitionCount = 8
        userCount = 95
      Case PanelType.DSCMaxsys
        zoneCount = 128
        partitionCount = 8
        userCount = 1500
      Case PanelType.DMPXR550, PanelType.MR52
        zoneCount = 64
        partitionCount = 0
        areaCount = 32
        userCount = 10000
    End Select

    _allZones = IntrusionZoneList.Create(Me, zoneCount)
    _allPartitions = IntrusionPartitionList.Create(Me, partitionCount)
    _allAreas = IntrusionAreaList.Create(Me, areaCount)
    _allUsers = IntrusionUserList.Create(Me, userCount)
    AddHandler _allZones.ItemChanged, AddressOf CollectionItemWasChanged
    AddHandler _allPartitions.ItemChanged, AddressOf CollectionItemWasChanged
    AddHandler _allAreas.ItemChanged, AddressOf CollectionItemWasChanged
    AddHandler _allUsers.ItemChanged, AddressOf CollectionItemWasChanged
    ' A new panel starts out modified, so its first save also queues a clock sync for the types
    ' listed in Save(transaction).
    _wasModified = True

    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    AddHandler Communication.PropertyChanged, AddressOf PropertyHasChanged
  End Sub
#End Region

#Region "Class Methods"

  Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
    Return MyBase.Validate(validationErrors)
  End Function

  ''' <summary>
  ''' Saves all changes made to the class and any associated children classes to the database
  ''' </summary>
  ''' <remarks></remarks>
  Public Overloads Sub Save()

    If Not DAL.DbExtensions.DatabaseState.CanConnect Then
      Exit Sub
    End If

    ' Needs CanConnect true, and otherwise returns without saving. Validation errors are thrown
    ' before any connection is opened.
    Dim wasDetached As Boolean = (_row.RowState = DataRowState.Detached)

    If _validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)

    If Not Validate(_validationErrors) Then
      Throw New ValvivioValidationException(_validationErrors)
    End If

    Dim saved As Boolean = False

    Using conn As DbConnection = Common.GetNewConnection()
      Try
        conn.Open()
      Catch ex As Exception
         ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
         ' A failed open clears CanConnect. The connection then stays closed, the block below is
         ' skipped and nothing is saved, and no exception reaches the caller.
         DAL.DbExtensions.DatabaseState.CanConnect = False
      End Try
      If conn.State = ConnectionState.Open Then
        Using trans As DbTransaction = conn.BeginTransaction
          Try
            Save(trans)
            trans.Commit()
            saved = True
          Catch ex As DBConcurrencyException
            trans.Rollback()
            Throw New ValvivioConcurrencyException()
          Catch ex As ItemAlreadyDeleted
            trans.Rollback()
            Throw ex
          Catch ex As Exception
             ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
             trans.Rollback()
             Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
          End Try
        End Using
      End If
      ' AcceptChanges runs only after a commit, then Refresh reloads the panel and its children
      ' from the database.
      If saved Then
        AcceptChanges()
        Refresh()
      End If
    End Using

  End Sub

  ''' <summary>
  ''' Saves all changes made to the class and any associated children classes to the database
  ''' </summary>
  ''' <remarks></remarks>
  Friend Overloads Sub Save(ByVal transaction As DbTransaction)
    Dim transactionType As SystemTransactionType

    ' Taken before anything is saved, because the row state decides whether the audit record says
    ' Created, Deleted or Updated.
    If _row.RowState = DataRowState.Detached Then
      transactionType = SystemTransactionType.Created
    ElseIf _row.RowState = DataRowState.Deleted Then
      transactionType = SystemTransactionType.Deleted
    Else
      transactionType = SystemTransactionType.Updated
    End If

    ' Rows left over from an earlier failed attempt are rejected first, so a retry does not send
    ' the same commands twice.
    For Each dr In _CommsICURows
      ServerPackage.RejectChanges(dr)
    Next
    _CommsICURows.Clear()

    ' A new panel of the four PC/Maxsys types gets one status request queued with its first save.
    If IsNew Then
      Select Case PanelType
        Case PanelType.DSCPC1616, PanelType.DSCPC1832, PanelType.DSCPC1864, PanelType.DSCMaxsys

          'Call one refresh command so that the user updates the keypad display after a PC is added to the site.

          _CommsICURows.Add(Comms.CreateDSCStatusRequestPackageRow(Me))
      End Select
    End If

    ' Passes whether the panel row has pending changes, so an unchanged row is not written again.
    ' The child lists are saved after the panel row.
    Save(Not _row.RowState = DataRowState.Unchanged, transaction)

    If Not _allZones Is Nothing Then
      _allZones.Save(transaction)
    End If
    If Not _allPartitions Is Nothing Then
      _allPartitions.Save(transaction)
    End If
    If Not _allAreas Is Nothing Then
      _allAreas.Save(transaction)
    End If

    If Not _allUsers Is Nothing Then
      _allUsers.Save(transaction)
    End If

    ' Queued after the children are saved, so every modified save of these five types adds a
    ' clock-sync command.
    If WasModified Then
      Select Case PanelType
        Case PanelType.DSCPC1616, PanelType.DSCPC1832, PanelType.DSCPC1864, PanelType.DSCMaxsys, PanelType.DMPXR550
          _CommsICURows.Add(Comms.CreateDSCClockSyncPackageRow(Me))
      End Select
    End If

    ' Queued command rows are written in the same transaction as the panel. They stay in the list
    ' until AcceptChanges, RejectChanges or the next save clears them.
    For Each dr In _CommsICURows
      ServerPackage.Add(dr)
      ServerPackage.Save(dr, transaction)
    Next

    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.RejectChanges()
    End If

    ' Writes the delete audit record when one is pending. Otherwise it writes a property-history
    ' record, but only when some property was recorded as changed.
    If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then

      _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Parent, "", "")
      _savedSystemTransaction.Save(transaction)

    ElseIf Not _deletedSystemTransaction Is Nothing Then

      _deletedSystemTransaction.Save(transaction)

    End If

  End Sub

  ''' <summary>
  ''' Deletes the class and any associated children classes
  ''' </summary>
  ''' <remarks></remarks>
  Protected Friend Overrides Sub Delete()

    ' Set before the CanConnect check, so the panel reads as modified even when the delete exits
    ' at once.
    _wasModified = True

    If Not DAL.DbExtensions.DatabaseState.CanConnect Then
      Exit Sub
    End If

    Dim deleted As Boolean = False
    Dim transactionType As SystemTransactionType

    ' Computed before DeleteICU marks the row deleted, so it reflects the state the row had before
    ' the delete.
    If _row.RowState = DataRowState.Detached Then
      transactionType = SystemTransactionType.Created
    ElseIf _row.RowState = DataRowState.Deleted Then
      transactionType = SystemTransactionType.Deleted
    Else
      transactionType = SystemTransactionType.Updated
    End If

      ' Marks the children and the panel deleted in memory and creates _deletedSystemTransaction,
      ' so the ElseIf branch below is normally the one taken.
      DeleteICU()

      Using conn As DbConnection = Common.GetNewConnection()
        Try
          conn.Open()
        Catch ex As Exception
         ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
         DAL.DbExtensions.DatabaseState.CanConnect = False
        End Try
        If conn.State = ConnectionState.Open Then
          Using trans As DbTransaction = conn.BeginTransaction
            Try
              Save(True, trans)

              If Not _savedSystemTransaction Is Nothing Then
                _savedSystemTransaction.RejectChanges()
              End If

              If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then

                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Parent, "", "")
                _savedSystemTransaction.Save(trans)

              ElseIf Not _deletedSystemTransaction Is Nothing Then

                _deletedSystemTransaction.Save(trans)

              End If

              trans.Commit()
              deleted = True

            Catch ex As DBConcurrencyException
              trans.Rollback()
              Throw New ValvivioConcurrencyException()
            Catch ex As ItemAlreadyDeleted
              trans.Rollback()
              deleted = True
            Catch ex As Exception
             ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
             trans.Rollback()
             Throw New Exception(GetResource("ErrorEncounteredDeleting"), ex)
            End Try
          End Using
          If deleted Then
            AcceptChanges()
          End If
        End If
      End Using
  End Sub

  ''' <summary>
  ''' True deletes and saves at once in its own transaction. False only marks the panel deleted, and
  ''' a later Save(transaction) then sees the Deleted row state and writes the pending delete
  ''' record.
  ''' </summary>
  Friend Overloads Sub Delete(saveDelete As Boolean)
    _wasModified = True
    If saveDelete Then
      Delete()
    Else
      DeleteICU()
    End If
  End Sub

  ''' <summary>
  ''' Children are marked deleted before MyBase.Delete is called on the panel row.
  ''' </summary>
  Private Sub DeleteICU()

    If _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Parent, String.Empty, String.Empty)
    End If

    If Not _allPartitions Is Nothing Then
      _allPartitions.Delete()
    End If

    If Not _allAreas Is Nothing Then
      _allAreas.Delete()
    End If

    If Not _allUsers Is Nothing Then
      _allUsers.Delete()
    End If

    If Not _allZones Is Nothing Then
      _allZones.Delete()
    End If

    MyBase.Delete()
  End Sub

  ''' <summary>
  ''' Accept any changes made to this class and the attached children classes
  ''' </summary>
  ''' <remarks></remarks>
  Friend Overrides Sub AcceptChanges()

    ' The panel row is accepted first, then each child list, then the queued command rows.
    ' Afterwards the flag, the history and both audit records are cleared, so the next edit starts
    ' from a clean state.
    MyBase.AcceptChanges()

    If Not _allPartitions Is Nothing Then
      _allPartitions.AcceptChanges()
    End If

    If Not _allAreas Is Nothing Then
      _allAreas.AcceptChanges()
    End If

    If Not _allUsers Is Nothing Then
      _allUsers.AcceptChanges()
    End If

    If Not _allZones Is Nothing Then
      _allZones.AcceptChanges()
    End If

    For Each dr In _CommsICURows
      ServerPackage.AcceptChanges(dr)
    Next

    _CommsICURows.Clear()

    _wasModified = False

    _propertyHistory.Clear()

    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If

    If Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.AcceptChanges()
      _deletedSystemTransaction = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Refresh the object and all children.
  ''' </summary>
  ''' <param name="keepChanges">
  ''' If true, then any changes will remain and the properties will be set to dirty. The record is compared to the existing database version and any changes
  ''' reset back to the database value. If false, changes are discarded.
  ''' </param>
  ''' <remarks></remarks>
  Public Overrides Sub Refresh(Optional ByVal keepChanges As Boolean = False)

    ' While IsRefreshing is set, PropertyHasChanged and CollectionItemWasChanged ignore events.
    ' The Finally block clears it even if a refresh throws.
    IsRefreshing = True

    Try
    If DAL.DbExtensions.DatabaseState.CanConnect Then

      'We copy the was modified property so that we can reset to the current modification state once complete
      Dim modified As Boolean = _wasModified
      ' Taken before RefreshPanel, so CheckForChanges can tell whether the reload brought a newer
      ' row version.
      Dim obsoleteCheckedRowVersion As Int64 = OriginalRowVersion

      ' Refreshing Panel 
      RefreshPanel(keepChanges, _wasModified)

      'check if the classes are obsolete, set flags to dirty if necessary, raise property changed events etc.
      CheckForChanges(obsoleteCheckedRowVersion)

      If Not _allPartitions Is Nothing Then
        _allPartitions.Refresh(keepChanges, Nothing, New Guid)
      End If

      If Not _allAreas Is Nothing Then
        _allAreas.Refresh(keepChanges, Nothing, New Guid)
      End If

      If Not _allUsers Is Nothing Then
        _allUsers.Refresh(keepChanges, Nothing)
      End If

      If Not _allZones Is Nothing Then
        _allZones.Refresh(keepChanges, Nothing)
      End If

      ' The modified state is restored after reloading, so a refresh on its own never marks the
      ' panel dirty. If the captured version was negative, the flag is cleared instead.
      _wasModified = modified

      If obsoleteCheckedRowVersion < 0 Then
        _wasModified = False
      End If

    End If

    Finally
    IsRefreshing = False
    End Try

  End Sub

  ''' <summary>
  ''' Refreshes only the child lists and leaves the panel row and the modified flag as they are.
  ''' </summary>
  Public Overrides Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then
      Exit Sub
    End If

    If Not _allZones Is Nothing Then
      _allZones.Refresh(keepChanges, Nothing)
    End If

    If Not _allPartitions Is Nothing Then
      _allPartitions.Refresh(keepChanges, Nothing, New Guid)
    End If

    If Not _allAreas Is Nothing Then
      _allAreas.Refresh(keepChanges, Nothing, New Guid)
    End If

    If Not _allUsers Is Nothing Then
      _allUsers.Refresh(keepChanges, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' When the panel has no local edits and its row is gone from the database, it is removed from
  ''' the site's panel list. Otherwise change events are raised only when the reloaded version is
  ''' positive and above maxRowVersion. For example, with maxRowVersion 5 and OriginalRowVersion 7
  ''' they are raised, and with 5 they are not.
  ''' </summary>
  Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Int64)

    Dim modified As Boolean = _wasModified

    If Not WasModified And RowWasDeletedInDatabase Then

      Dim index As Int32 = CType(Parent, Site).Panels.IndexOf(Me)
      If index >= 0 Then
        CType(Parent, Site).Panels.RemoveAt(index)
      End If

    Else
      'First call CheckForChanges to see if the class has been obsoleted
      CheckForChanges()

      'Next see if we can raise any change events
      If OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion Then
        RaisePropertyChangedEvents()
      End If

      ' Restores the flag, so handlers run by the raised events do not leave the panel marked as
      ' modified.
      _wasModified = modified
    End If

  End Sub

  ''' <summary>
  ''' Child lists and queued rows are rolled back before the panel row.
  ''' </summary>
  Public Overrides Sub RejectChanges()

    If Not _allPartitions Is Nothing Then
      _allPartitions.RejectChanges()
    End If

    If Not _allAreas Is Nothing Then
      _allAreas.RejectChanges()
    End If

    If Not _allUsers Is Nothing Then _allUsers.RejectChanges()

    If Not _allZones Is Nothing Then _allZones.RejectChanges()

    For Each dr In _CommsICURows
      ServerPackage.RejectChanges(dr)
    Next

    _CommsICURows.Clear()

    ' A row that was never saved is handed to PanelRejected instead of being rolled back.
    ' Otherwise the panel row is rolled back and change events are raised, so bound views read the
    ' restored values.
    If _row.RowState = DataRowState.Detached Then
      PanelRejected()
    Else
      MyBase.RejectChanges()

      If _row.RowState <> DataRowState.Detached Then
        RaisePropertyChangedEvents()
      End If
    End If

    _propertyHistory.Clear()

    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If

    If Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.RejectChanges()
      _deletedSystemTransaction = Nothing
    End If

    _wasModified = False

  End Sub

  Public Overrides Sub PanelUpload(type As UploadType)

    ' AndAlso binds tighter than OrElse. A SecurityException is thrown unless the current
    ' principal is a ValvivioPrincipal in the Master or Administrator role.
    If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
      Throw New SecurityException()
    End If
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then
      Exit Sub
    End If

    ' Which packages are sent depends on the upload type and the panel type. A DSCPC1832 full
    ' upload sends a clock sync, a status request and the all-users package. A DMPXR550 full
    ' upload sends a clock sync and a sensor reset. A DSCMaxsys full upload sends a clock sync and
    ' a status request.
    If type = UploadType.FullUpload Then
      Comms.CreateDSCClockSyncPackage(Me)

    End If

    If PanelType <> PanelType.DMPXR550 Then
      If type = UploadType.FullUpload Or type = UploadType.TestUpload Then
        Comms.CreateDSCStatusRequestPackage(Me)
      End If
    End If

    If PanelType = PanelType.DMPXR550 Then
      If type = UploadType.FullUpload Or type = UploadType.SensorReset Then
        Comms.CreateSensorResetPackage(Me)
      End If
    End If

    If PanelType <> PanelType.DSCMaxsys AndAlso PanelType <> PanelType.DMPXR550 Then

      If type = UploadType.FullUpload Or type = UploadType.AllUsersUpload Then

        ' The all-users package is refused while any partition is armed.
        If Not Partitions.AllPartitionsDisarmed Then
          Throw New InvalidOperationException(GetResource("ICUMustDisarmToSave"))
        End If

        Comms.CreateDSCUpdateAllUsersPackage(Me)

      End If

    End If

    ' Every upload that gets past the role and connection checks is recorded, under the localized
    ' name of the upload type.
    Dim sysTrans As New SystemTransaction(SystemTransactionType.DeviceUpload, GetEnumResource(type), New List(Of Object)({Me}), Parent, "", Nothing)
    sysTrans.Save()
  End Sub

  Public Overrides Sub SyncClock()

    ' Only the five listed types get a clock sync. Any other type, such as MR52, returns without
    ' recording a transaction.
    Select Case PanelType

      Case PanelType.DSCPC1616, PanelType.DSCPC1832, PanelType.DSCPC1864, PanelType.DSCMaxsys, PanelType.DMPXR550
        Comms.CreateDSCClockSyncPackage(Me)

      Case Else
        Exit Sub

    End Select

    Dim sysTrans As New SystemTransaction(SystemTransactionType.DeviceUpload, "Sync Clock", New List(Of Object)({Me}), Parent, "", Nothing)
    sysTrans.Save()
  End Sub

  Public Sub ArmAllAreas(ByVal ArmAll As Boolean)
    Comms.CreateAreaArnAllPackage(Me, ArmAll)
  End Sub

  Public Sub RefreshAreaStatus()
    ' Sends one status package for each active area. Inactive areas are skipped.
    For Each ia As IntrusionArea In Me.Areas.Where(Function(a) a.IsActive)
      Comms.CreateAreaStatusPackage(ia)
    Next
  End Sub

  Public Sub RefreshSystemStatus()
    Comms.CreateSystemStatusPackage(Me)
  End Sub
  Public Sub RefreshZoneStatus()
    ' Only the DMPXR550 type gets zone status requests, one for each active zone. Other types do
    ' nothing.
    If PanelType = PanelType.DMPXR550 Then
      For Each iz As IntrusionZone In Me.Zones.Where(Function(z) z.IsActive)
        Comms.CreateZonetatusPackage(iz)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Names are matched with Contains, as substrings. Any name that contains "Status", and the
  ''' runtime-only counters and timestamps listed below, leave the flag unchanged. Any other
  ''' property change sets _wasModified.
  ''' </summary>
  Private Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    'Ignore a property change from the Icu class while refreshing
    'Ignore any changes to icu status(IP, cellular, dsc module info
    Dim ignorePropertyChange As Boolean = IsRefreshing OrElse e.PropertyName.Contains("Status")

    'Ignore changes that don't have a database output
    If Not ignorePropertyChange And
     Not e.PropertyName.Contains("ActiveCardCount") And
     Not e.PropertyName.Contains("InactiveCardCount") And
     Not e.PropertyName.Contains("LastPolled") And
     Not e.PropertyName.Contains("CommsErrorCount") And
     Not e.PropertyName.Contains("FirmwareVersion") AndAlso
     Not e.PropertyName.Contains("LastRefreshed") AndAlso
     Not e.PropertyName.Contains("SignalStrength") AndAlso
     Not e.PropertyName.Contains("LockDownStatus") AndAlso
     Not e.PropertyName.Contains("NetworkStatus") AndAlso
     Not e.PropertyName.Contains("Dirty") Then
      _wasModified = True
    End If

  End Sub

  ''' <summary>
  ''' Handles ItemChanged from all four child lists, so an edit to a zone, partition, area or user
  ''' marks the panel as modified, except during Refresh.
  ''' </summary>
  Private Sub CollectionItemWasChanged()
    If Not IsRefreshing Then _wasModified = True
  End Sub

  ''' <summary>
  ''' Raises the base events, then one extra notification using NameEventArgs.
  ''' </summary>
  Protected Overrides Sub RaisePropertyChangedEvents()
    MyBase.RaisePropertyChangedEvents()
    OnPropertyChanged(NameEventArgs)
  End Sub

#End Region

End Class
