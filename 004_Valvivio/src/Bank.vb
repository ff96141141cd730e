' Wraps one database row as an elevator bank that belongs to a Site and owns a lazily built list
' of ECU panels and floors. It tracks unsaved edits through the _wasModified flag, which
' PropertyChanged, CollectionChanged and ItemChanged handlers set except during a refresh. Save
' and Delete write the row, its children, the group access level floors and an audit system
' transaction inside one database transaction. On success they call AcceptChanges and Refresh. On
' failure they roll back, and RejectChanges restores memory. ECU add and remove events grow the
' floor list to 16 or 40 floors or trim it back to 16.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.DAL

<Runtime.Serialization.DataContract()>
Public Class Bank
    Inherits UniqueBase

    ''' <summary>
    ''' The value is validated before the old value goes into the property history and before the
    ''' row is written, so a rejected name leaves both unchanged. Validator.ValidateProperty throws
    ''' on failure. The PropertyChanged event then marks the bank modified through
    ''' PropertyHasChanged.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), Runtime.Serialization.DataMember(Name:="Name"), StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Overloads Property Name() As String
        Get
            Return If(IsDBNull(_row("Name")), Nothing, _row("Name"))
        End Get
        Set(ByVal value As String)

            Validator.ValidateProperty(value, NameValidationContext)

            _propertyHistory.Add("Name", Me.Name, Me)

            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Narrows the base parent to the owning Site. Most bank operations reach the site's panels and
    ''' group access levels through it.
    ''' </summary>
    Public Overloads ReadOnly Property Parent() As Site
        Get
            Return DirectCast(MyBase.Parent, Site)
        End Get
    End Property

    ''' <summary>
    ''' _ecus and _floors are created on first use by their properties or LoadAll. Code that must
    ''' not force loading checks these fields for Nothing instead.
    ''' </summary>
    Private _ecus As ECUList
    Private _floors As FloorList
    ''' <summary>
    ''' Floors created in memory but not yet saved. SaveMembers adds them to the group access levels
    ''' when the list is not empty, and AcceptChanges clears it.
    ''' </summary>
    Private _newFloors As New List(Of Floor)
    ''' <summary>
    ''' Previously saved floors that were taken off when the last EC1000 went away. SaveMembers
    ''' removes them from group access levels, and NonKONEAdded puts them back before it creates new
    ''' floors.
    ''' </summary>
    Private _removedFloors As New List(Of Floor)

    ''' <summary>
    ''' Holds the modified flag captured by BeginRefresh so EndRefresh can restore it. The
    ''' initializer reads _wasModified before any constructor code runs, so it starts as False.
    ''' </summary>
    Private _tempWasModified As Boolean = _wasModified
    Private _wasModified As Boolean
    Private _changedChildren As Dictionary(Of String, List(Of Guid))

    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Set when the DAL reports that another user deleted this bank's row while it had local edits.
    ''' It changes how Save decides whether the row is new and how RefreshChildren keeps child
    ''' changes.
    ''' </summary>
    Protected ModifiedRowDeleted As Boolean


    ''' <summary>
    ''' Created on first access, with handlers attached so any add, remove or item edit marks the
    ''' bank modified.
    ''' </summary>
    Public Overloads ReadOnly Property Floors As FloorList
        Get
            If _floors Is Nothing Then
                _floors = New FloorList(Me)
                AddHandler _floors.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _floors.ItemChanged, AddressOf ItemHasChanged
            End If

            Return _floors
        End Get
    End Property
    ''' <summary>
    ''' Collects the site's panels of the three ECU types whose Bank is this instance. When
    ''' Parent.Panels is Nothing, no list is built and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ECUs As ECUList
        Get
            If _ecus Is Nothing And Parent.Panels IsNot Nothing Then
                Dim ecuList As IEnumerable(Of ECU) = From e As Panel In Parent.Panels Where (e.PanelType = PanelType.EC1000 OrElse e.PanelType = PanelType.EC2000 OrElse e.PanelType = PanelType.CA150EVKX) AndAlso DirectCast(e, ECU).Bank = Me Select DirectCast(e, ECU)

                _ecus = New ECUList(Me, ecuList)
                AddHandler _ecus.NonKONEAdded, AddressOf Me.NonKONEAdded
                AddHandler _ecus.LastEC1000Removed, AddressOf Me.LastEC1000Removed
                AddHandler _ecus.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _ecus.ItemChanged, AddressOf ItemHasChanged
            End If

            Return _ecus
        End Get
    End Property

    ''' <summary>
    ''' Set when the bank has more than 16 floors at construction, by an EC1000 being added, and by
    ''' the DB sync methods. Cleared when the last EC1000 is removed.
    ''' </summary>
    Public Property hasEC1000 As Boolean

    ''' <summary>
    ''' Returns the validation messages for a property, one per line, or an empty string when it is
    ''' valid. An ArgumentException from the validator is swallowed, which also yields an empty
    ''' string. Other property names go to the base class.
    ''' </summary>
    Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim errorMessage As String = String.Empty

            Select Case propertyName
                Case "Name"
                    Try
                        Dim validationResults As List(Of ValidationResult) = New List(Of ValidationResult)()
                        Dim context As ValidationContext = New ValidationContext(Me, Nothing, Nothing)
                        context.MemberName = propertyName

                        Validator.TryValidateProperty(Me.Name, context, validationResults)

                        If validationResults.Count > 0 Then
                            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()

                            For Each result As ValidationResult In validationResults
                                sb.AppendLine(result.ErrorMessage)
                            Next

                            errorMessage = sb.ToString()
                        End If
                    Catch ex As ArgumentException

                    End Try

                    Exit Select

                Case Else
                    errorMessage = MyBase.Item(propertyName)

            End Select

            Return errorMessage

        End Get
    End Property
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
    ''' <summary>
    ''' Built on first access with exactly the keys "ECUs" and "Floors", so any other key throws on
    ''' lookup. The ID lists tell the child lists' Refresh which children keep their local changes.
    ''' </summary>
    Public ReadOnly Property changedChildren() As Dictionary(Of String, List(Of Guid))
        Get
            If _changedChildren Is Nothing Then
                _changedChildren = New Dictionary(Of String, List(Of Guid))
                _changedChildren.Add("ECUs", New List(Of Guid))
                _changedChildren.Add("Floors", New List(Of Guid))
            End If

            Return _changedChildren
        End Get
    End Property
    ''' <summary>
    ''' Wraps an existing row. Reading Floors here builds the list, so a loaded bank with more than
    ''' 16 floors, for example 40, starts with hasEC1000 True, while one with 16 does not.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)

        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        AddHandler DAL.Bank.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler

        If Floors.Count > 16 Then
            hasEC1000 = True
        End If


    End Sub

    ''' <summary>
    ''' Creates a brand-new bank with numberOfFloors floors. The name counts existing banks, so a
    ''' site with 2 banks gives the resource text followed by " # 3". The PropertyChanged handler is
    ''' attached only after Name is set, so _wasModified is set explicitly instead.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Site, ByVal numberOfFloors As Integer)
        MyBase.New(DAL.Bank.Create, parent)
        Name = String.Format("{0} # {1}", Utils.GetResource("ElevatorBank"), parent.Banks.Count + 1)
        _row("Site_ID") = parent.ID
        _ecus = New ECUList(Me)
        If numberOfFloors > 16 Then
            hasEC1000 = True
        End If
        _floors = FloorList.Create(Me, numberOfFloors)
        parent.ElevatorGroupAccessLevels.CreateGroupAccessLevels(Me)

        ' Every initial floor is recorded as new, so the first Save adds them all to the group
        ' access levels.
        For Each f As Floor In _floors
            _newFloors.Add(f)
        Next

        _wasModified = True

        ' Handlers are attached after the lists are built, so adding the initial floors does not
        ' run the change handlers.
        AddHandler _ecus.NonKONEAdded, AddressOf Me.NonKONEAdded
        AddHandler _ecus.LastEC1000Removed, AddressOf Me.LastEC1000Removed
        AddHandler _ecus.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _ecus.ItemChanged, AddressOf ItemHasChanged
        AddHandler _floors.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _floors.ItemChanged, AddressOf ItemHasChanged
        AddHandler PropertyChanged, AddressOf PropertyHasChanged

        AddHandler DAL.Bank.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Asks the database directly, so this reflects deletions by other users that the in-memory row
    ''' does not know about.
    ''' </summary>
    Public Function IsDeleted() As Boolean
        Return DAL.Bank.BankHasBeenDeleted(ID)
    End Function

    ''' <summary>
    ''' Check dirty objects for validation errors.
    ''' </summary>
    ''' <param name="validationErrors">Error list to be populated.</param>        
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' A Nothing argument gets a fresh local list, so the result is still correct, but the
        ' caller cannot see the messages.
        If validationErrors IsNot Nothing Then
            'Make sure list is empty
            validationErrors.Clear()
        Else
            'If no list was passed in, create one.
            validationErrors = New List(Of ValvivioValidationError)
        End If

        'Check dirty objects
        If _wasModified Then
            'Bank properties
            MyBase.Validate(validationErrors)

            'ECUs
            For Each ecu As ECU In ECUs
                ' ECU errors are gathered in a separate list and appended, so the ECU's handling
                ' of the list it receives cannot touch errors already collected. Floors write
                ' straight into the shared list.
                Dim ecuErrors As New List(Of ValvivioValidationError)
                ecu.Validate(ecuErrors)
                validationErrors.AddRange(ecuErrors)
            Next

            'Floors
            For Each floor As Floor In Floors
                floor.Validate(validationErrors)
            Next
        End If

        'Return true if there are no validation errors.
        Return validationErrors.Count = 0

    End Function
    ''' <summary>
    ''' Only a modified bank is saved, and an unmodified one returns at once. Without trans, the
    ''' method opens its own connection and transaction and, on commit, accepts and refreshes
    ''' everything. With trans, it only writes the members, and committing, AcceptChanges and
    ''' Refresh are left to the caller, as MoveECUToNewBank does.
    ''' </summary>
    Public Sub Save(Optional trans As DbTransaction = Nothing)
        'Save this object and all children. Note: All chidren are saved automatically if changes occurred.
        If _wasModified Then

            ' Checked before any writing, so saving a bank that another user removed fails with
            ' ItemAlreadyDeleted instead of re-inserting it.
            If DAL.Bank.BankHasBeenDeleted(ID) Then
                Throw New ItemAlreadyDeleted
            End If


            If _validationErrors Is Nothing Then
                _validationErrors = New List(Of ValvivioValidationError)
            End If

            If Not Me.Validate(_validationErrors) Then
                Throw New ValvivioValidationException(_validationErrors)
            End If


            ' The row counts as new only when it is detached and not detached because of a remote
            ' deletion of a modified row. SaveMembers uses this to decide whether to add the row
            ' to the DAL table first.
            Dim isNew As Boolean = (_row.RowState = DataRowState.Detached And Not ModifiedRowDeleted)
            Dim updated As DataRow = Nothing
            Dim wasSuccessfullySaved As Boolean = False

            MyBase.PreSave()

            ' When the database is marked unreachable, nothing is written and wasSuccessfullySaved
            ' stays False, so the in-memory changes remain pending without an exception.
            If trans Is Nothing Then
                If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                    Try

                        Using connection As DbConnection = DAL.Common.GetNewConnection()
                            connection.Open()
                            Using transaction As DbTransaction = connection.BeginTransaction
                                Try

                                    SaveMembers(transaction, isNew)


                                    transaction.Commit()
                                    wasSuccessfullySaved = True

                                Catch ex As NoLicensesAvailableException

                                    transaction.Rollback()
                                    Throw ex
                                Catch ex As DBConcurrencyException

                                    transaction.Rollback()
                                    Throw New ValvivioConcurrencyException

                                Catch ex As ItemAlreadyDeleted
                                    transaction.Rollback()
                                    Throw ex
                                Catch ex As SqlClient.SqlException

                                    transaction.Rollback()
                                    ' Only these three SQL error numbers are reported as a
                                    ' concurrency conflict. Any other SQL error is logged and
                                    ' rethrown wrapped with the saving message.
                                    If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                        Throw New ValvivioConcurrencyException
                                    Else
                                        ErrorManagement.LogError(ex.ToString)
                                        Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                                    End If

                                Catch ex As Exception

                                    ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", System.Environment.NewLine, ex.ToString, ex.StackTrace))
                                    transaction.Rollback()
                                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                                End Try
                            End Using
                        End Using
                    Catch ex As SqlClient.SqlException
                        ' The inner handlers rethrow non-SQL exceptions, so this catch only sees
                        ' SQL failures from getting, opening or beginning on the connection. It
                        ' marks the database unreachable and returns quietly.
                        ErrorManagement.LogError(ex.ToString)
                        DAL.DbExtensions.DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                End If

                If wasSuccessfullySaved Then
                    ' A newly added CA150EVKX panel triggers the application visibility check, but
                    ' only while that setting is off.
                    If ECUs.FirstOrDefault(Function(e) e.IsNew AndAlso e.PanelType = PanelType.CA150EVKX) IsNot Nothing Then
                        If ApplicationSettings.AppSettings IsNot Nothing AndAlso Not ApplicationSettings.AppSettings.KONEVisible Then ApplicationSettings.AppSettings.CheckKONEVisibility()
                    End If

                    AcceptChanges()

                    Refresh()
                    Me.Parent.RefreshElevatorGroupAccessLevels()


                    ' Cleared last so that nothing raised during the refresh leaves a freshly
                    ' saved bank marked as modified.
                    _wasModified = False

                End If

            Else
                wasSuccessfullySaved = SaveMembers(trans, isNew)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only while the database is reachable. DeleteBank marks the bank and its children
    ''' deleted in memory, and then the deletion audit record and the row are written in one
    ''' transaction.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Dim wasSuccessfullySaved As Boolean = False
        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                DeleteBank()

                Using connection As DbConnection = DAL.Common.GetNewConnection()
                    connection.Open()
                    Using transaction As DbTransaction = connection.BeginTransaction
                        Try
                            _deletedSystemTransaction.Save(transaction)

                            DAL.Bank.Save(_row, transaction)

                            transaction.Commit()
                            wasSuccessfullySaved = True
                        Catch ex As DBConcurrencyException

                            ' A concurrency failure here is treated as a completed delete, so the
                            ' bank is still accepted as deleted locally.
                            wasSuccessfullySaved = True

                        Catch ex As Exception

                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", System.Environment.NewLine, ex.ToString, ex.StackTrace))
                            transaction.Rollback()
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

        If wasSuccessfullySaved Then
            ' Opposite of the save path: the visibility check runs here only while the setting is
            ' on.
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.KONEVisible Then ApplicationSettings.AppSettings.CheckKONEVisibility()

            AcceptChanges()

            Me.Parent.RefreshElevatorGroupAccessLevels()
        End If
    End Sub
    ''' <summary>
    ''' With saveDelete False, the bank and children are only marked deleted in memory. Nothing is
    ''' written until the owner saves.
    ''' </summary>
    Protected Friend Overloads Sub Delete(ByVal saveDelete As Boolean)
        If saveDelete Then
            Delete()
        Else
            DeleteBank()
        End If

    End Sub
    ''' <summary>
    ''' The deletion audit transaction is created once and reused if this runs again. Children are
    ''' deleted before the bank row. Clearing _wasModified keeps a later Save from writing this bank
    ''' as an update.
    ''' </summary>
    Private Sub DeleteBank()
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Me.Parent, String.Empty, String.Empty)
        End If

        'Delete the children first.
        If _floors IsNot Nothing Then _floors.Delete()
        If _ecus IsNot Nothing Then _ecus.Delete()

        DAL.Bank.Delete(_row)

        _wasModified = False
    End Sub
    ''' <summary>
    ''' Reloads the site's bank rows and this bank's children from the database. keepChanges asks
    ''' Populate to preserve rows whose IDs are in modifiedIDs. The parent's elevator panel refresh
    ''' bracket is opened and closed even when the database is unreachable.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' Guards against re-entry, for example from events raised while children reload.
        If Me.IsRefreshing Then Exit Sub

        Parent.BeginRefreshElevatorPanels()

        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            Me.BeginRefresh()

            ' Captured before reloading so CheckForChanges can tell which rows changed in the
            ' database since then.
            Dim maxrowVersion As Long = Valvivio.DAL.Bank.GetMaxRowVersion(Me.Parent.ID)

            ' A modified bank adds its own ID so its edits survive the reload. For example,
            ' modifiedIDs Nothing becomes a new list holding just this ID.
            If keepChanges And Me.WasModified Then
                If modifiedIDs Is Nothing Then
                    modifiedIDs = New List(Of Guid)
                    modifiedIDs.Add(Me.ID)
                ElseIf Not modifiedIDs.Contains(Me.ID) Then
                    modifiedIDs.Add(Me.ID)
                End If
            End If

            Valvivio.DAL.Bank.Populate(Me.Parent.ID, keepChanges, modifiedIDs)
            Me.RefreshChildren(keepChanges)
            Me.CheckForChanges(maxrowVersion)

            Me.EndRefresh()
        End If

        Parent.EndRefreshElevatorPanels()

    End Sub
    ''' <summary>
    ''' Refreshes the ECU list, each ECU's own children, and then the floor list. BeginRefresh and
    ''' EndRefresh put the modified flag back to its value from before the refresh.
    ''' </summary>
    Public Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then

            BeginRefresh()

            ' If another user deleted this modified bank, every current child ID is marked
            ' changed, but only when none are listed yet, so a keepChanges reload keeps all local
            ' child state.
            If keepChanges And ModifiedRowDeleted Then

                If Me._ecus IsNot Nothing And Me.changedChildren("ECUs").Count = 0 Then
                    For Each ecu In _ecus
                        changedChildren("ECUs").Add(ecu.ID)
                    Next
                End If

                If Me._floors IsNot Nothing And Me.changedChildren("Floors").Count = 0 Then
                    For Each f In _floors
                        changedChildren("Floors").Add(f.ID)
                    Next
                End If

            End If

            If _ecus IsNot Nothing Then
                _ecus.Refresh(keepChanges, Me.changedChildren("ECUs"))

                'Refresh children of this bank's ECUs
                For Each ecu In _ecus
                    ecu.RefreshChildren(keepChanges)
                Next
            End If

            If _floors IsNot Nothing Then
                _floors.Refresh(keepChanges, changedChildren("Floors"))
            End If

            EndRefresh()
        End If
    End Sub
    ''' <summary>
    ''' Forces creation of both child lists, with the same handlers as the property getters, and
    ''' loads the site's group access levels.
    ''' </summary>
    Public Sub LoadAll()
        If Me._ecus Is Nothing And Parent.Panels IsNot Nothing Then
            Dim ecuList As IEnumerable(Of ECU) = From e As Panel In Parent.Panels Where (e.PanelType = PanelType.EC1000 OrElse e.PanelType = PanelType.EC2000 OrElse e.PanelType = PanelType.CA150EVKX) AndAlso DirectCast(e, ECU).Bank = Me Select DirectCast(e, ECU)


            Me._ecus = New ECUList(Me, ecuList)
            AddHandler _ecus.NonKONEAdded, AddressOf Me.NonKONEAdded
            AddHandler _ecus.LastEC1000Removed, AddressOf Me.LastEC1000Removed
            AddHandler _ecus.CollectionChanged, AddressOf CollectionHasChanged
            AddHandler _ecus.ItemChanged, AddressOf ItemHasChanged
        End If

        If Me._floors Is Nothing Then
            Me._floors = New FloorList(Me)
            AddHandler _floors.CollectionChanged, AddressOf CollectionHasChanged
            AddHandler _floors.ItemChanged, AddressOf ItemHasChanged
        End If

        Me.Parent.LoadElevatorGroupAccessLevels()
    End Sub

    ''' <summary>
    ''' Example: if maxRowVersion was 100 and the reloaded row version is 105, the row changed
    ''' remotely, so the bank raises its property change events for bound grids. The children always
    ''' run their own check.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        'SendPropertyChanged events to the binding on the Grid if changes were made to the data after the last refresh.
        If Me.OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
        If Me._ecus IsNot Nothing Then _ecus.CheckForChanges()
        If Me._floors IsNot Nothing Then _floors.CheckForChanges()

    End Sub
    ''' <summary>
    ''' A detached row at the start means a bank that was never saved, so BankRejectedEvent tells
    ''' the owner to drop it. The same event is raised if the base reject leaves the row detached.
    ''' Children, group access levels, the history and both pending audit transactions are then
    ''' discarded, and the bank becomes unmodified.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If Me._row.RowState = DataRowState.Detached Then
            RaiseEvent BankRejectedEvent(Me)
        Else
            MyBase.RejectChanges()
            'Reload grid values from database after rejecting. db has older value
            If Me._row.RowState = DataRowState.Detached Then
                'was newly added and cancelled
                RaiseEvent BankRejectedEvent(Me)
            Else
                Me.RaisePropertyChangedEvents()
            End If
        End If

        If Me._ecus IsNot Nothing Then _ecus.RejectChanges()
        If Me._floors IsNot Nothing Then _floors.RejectChanges()

        Me.Parent.RejectChangesElevatorGroupAccessLevels(Me)

        Me._propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        _wasModified = False

    End Sub
    ''' <summary>
    ''' Moves an ECU between two banks in one database transaction. Does nothing when the banks are
    ''' the same, or when CanAssignToBank refuses, in which case nothing is committed. On any
    ''' failure it rolls back, rejects both banks' changes, puts the ECU back in the old bank, and
    ''' rethrows.
    ''' </summary>
    Public Shared Sub MoveECUToNewBank(ByVal ecuToMove As ECU, ByVal newBank As Bank)
        Dim oldBank As Bank = ecuToMove.Bank
        If newBank <> oldBank Then
            Dim validationErrors As New List(Of ValvivioValidationError)

            ' All three share one list, and OrElse stops at the first failure. Because
            ' Bank.Validate clears the list it is given, a failing bank throws with only its own
            ' errors.
            If Not oldBank.Validate(validationErrors) OrElse Not newBank.Validate(validationErrors) OrElse Not ecuToMove.Validate(validationErrors) Then
                Throw New ValvivioValidationException(validationErrors)
            Else
                If oldBank.IsDeleted Or newBank.IsDeleted Or ecuToMove.IsDeleted Then
                    Throw New ItemAlreadyDeleted
                End If

                Dim wasSuccessfullySaved As Boolean = False

                If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                    Try
                        Using connection As DbConnection = DAL.Common.GetNewConnection()
                            connection.Open()
                            Using transaction As DbTransaction = connection.BeginTransaction
                                Try
                                    If ecuToMove.CanAssignToBank(newBank) Then
                                        'Remove from current bank and add to new bank.
                                        oldBank.ECUs.RemoveFromBank(ecuToMove)
                                        ecuToMove.ChangeBank(newBank)
                                        newBank.ECUs.Add(ecuToMove)

                                        newBank.Save(transaction)
                                        oldBank.Save(transaction)

                                        transaction.Commit()
                                        wasSuccessfullySaved = True
                                    End If
                                Catch ex As DBConcurrencyException

                                    transaction.Rollback()
                                    oldBank.RejectChanges()
                                    newBank.RejectChanges()
                                    oldBank.ECUs.AddToBank(ecuToMove)
                                    ecuToMove.ChangeBank(oldBank)

                                    Throw New ValvivioConcurrencyException

                                Catch ex As ItemAlreadyDeleted

                                    ' A bank deleted by another user is reported to the caller as
                                    ' a concurrency conflict.
                                    transaction.Rollback()
                                    oldBank.RejectChanges()
                                    newBank.RejectChanges()
                                    oldBank.ECUs.AddToBank(ecuToMove)
                                    ecuToMove.ChangeBank(oldBank)

                                    Throw New ValvivioConcurrencyException
                                Catch ex As SqlClient.SqlException

                                    transaction.Rollback()
                                    oldBank.RejectChanges()
                                    newBank.RejectChanges()
                                    oldBank.ECUs.AddToBank(ecuToMove)
                                    ecuToMove.ChangeBank(oldBank)

                                    If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                        Throw New ValvivioConcurrencyException
                                    Else
                                        ErrorManagement.LogError(ex.ToString)
                                        Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                                    End If

                                Catch ex As Exception

                                    ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", System.Environment.NewLine, ex.ToString, ex.StackTrace))
                                    transaction.Rollback()
                                    oldBank.RejectChanges()
                                    newBank.RejectChanges()
                                    oldBank.ECUs.AddToBank(ecuToMove)
                                    ecuToMove.ChangeBank(oldBank)

                                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                                End Try
                            End Using
                        End Using
                    Catch ex As SqlClient.SqlException
                        ErrorManagement.LogError(ex.ToString)
                        DAL.DbExtensions.DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                End If

                ' Both banks are accepted, refreshed and marked unmodified here because Save was
                ' called with a transaction and skipped these steps.
                If wasSuccessfullySaved Then
                    oldBank.AcceptChanges()
                    newBank.AcceptChanges()

                    oldBank.Refresh()
                    newBank.Refresh()

                    newBank.Parent.ElevatorGroupAccessLevels.Refresh()

                    oldBank._wasModified = False
                    newBank._wasModified = False
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Raised by RejectChanges when a bank's row is left detached, so the owner can remove the
    ''' unsaved bank.
    ''' </summary>
    Friend Delegate Sub BankRejectedEventEventHandler(sender As Bank)
    Friend Event BankRejectedEvent As BankRejectedEventEventHandler

    ''' <summary>
    ''' BeginRefresh only snapshots the flag. Nested calls, as Refresh followed by RefreshChildren,
    ''' each take a fresh snapshot, and the matching EndRefresh restores it.
    ''' </summary>
    Friend Sub BeginRefresh()
        _tempWasModified = _wasModified
    End Sub
    Friend Sub EndRefresh()
        _wasModified = _tempWasModified
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Commits the bank row, children and group access levels in memory and clears the pending
    ''' floor lists and history. Pending audit transactions are accepted and dropped. Call this only
    ''' after the database write succeeded.
    ''' </summary>
    Friend Sub AcceptChanges()
        DAL.Bank.AcceptChanges(_row)

        If _floors IsNot Nothing Then _floors.AcceptChanges()
        If _ecus IsNot Nothing Then _ecus.AcceptChanges()
        Me.Parent.AcceptChangesElevatorGroupAccessLevels(Me)

        _newFloors.Clear()
        _removedFloors.Clear()
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        _wasModified = False

    End Sub
    ''' <summary>
    ''' Adjusts the floor count when an ECU of the given type is added. For example, the first
    ''' EC1000 on a 16-floor bank with no removed floors creates floors 17 to 40, which is 24 new
    ''' floors. If floors were removed earlier, those are restored instead, and none are created.
    ''' Either way, the group access levels receive the new floor list.
    ''' </summary>
    Private Sub NonKONEAdded(ByVal type As PanelType)

        Select Case type
            Case PanelType.EC1000
                If Not hasEC1000 AndAlso Floors.Count < 40 Then
                    hasEC1000 = True
                    If _removedFloors.Count = 0 Then
                        For i As Integer = Floors.Count + 1 To 40
                            Dim f As New Floor(Me, i)
                            Floors.Add(f)
                            _newFloors.Add(f)
                        Next
                    Else
                        For Each f As Floor In _removedFloors.ToList
                            Floors.Add(f)
                            _removedFloors.Remove(f)
                        Next
                    End If
                    Me.Parent.ElevatorGroupAccessLevels.AdditionalFloors(_newFloors)
                End If
            ' An EC2000 brings a bank under 16 floors up to 16. If the bank has more than 16
            ' floors and no EC1000 among its ECUs, it is trimmed through LastEC1000Removed.
            Case PanelType.EC2000

                If Floors.Count < 16 Then

                    If _removedFloors.Count = 0 Then
                        For i As Integer = Floors.Count + 1 To 16
                            Dim f As New Floor(Me, i)
                            Floors.Add(f)
                            _newFloors.Add(f)
                        Next
                    Else
                        For Each f As Floor In _removedFloors.ToList
                            Floors.Add(f)
                            _removedFloors.Remove(f)
                        Next
                    End If

                    Me.Parent.ElevatorGroupAccessLevels.AdditionalFloors(_newFloors)

                ElseIf Floors.Count > 16 AndAlso ECUs.FirstOrDefault(Function(x) x.PanelType = PanelType.EC1000) Is Nothing Then
                    LastEC1000Removed()
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Trims the bank to 16 floors by removing indexes 16 to 39. For example, 40 floors lose 24,
    ''' and 20 floors lose 4. The floors are collected first because removing while indexing would
    ''' shift positions. Floors never saved are just dropped from _newFloors, and saved ones go to
    ''' _removedFloors so SaveMembers removes them from group access levels.
    ''' </summary>
    Private Sub LastEC1000Removed()
        hasEC1000 = False

        If Floors.Count > 16 Then
            Dim list As List(Of Floor) = New List(Of Floor)
            For i As Integer = 16 To 39
                If Floors.Count > i Then
                    list.Add(Floors(i))
                Else
                    Exit For
                End If
            Next

            For Each f As Floor In list
                Floors.Remove(f)
                If _newFloors.Contains(f) Then
                    _newFloors.Remove(f)
                Else
                    _removedFloors.Add(f)
                End If
            Next

            Parent.ElevatorGroupAccessLevels.AdditionalFloors(_removedFloors)

        End If
    End Sub
    ''' <summary>
    ''' Keeps hasEC1000 in line with database changes without adding or removing floors.
    ''' </summary>
    Friend Sub ECU1000AddedFromDB()
        hasEC1000 = True
    End Sub
    ''' <summary>
    ''' Clears the flag only when no EC1000 remains among the ECUs.
    ''' </summary>
    Friend Sub ECU1000RemovedDB()
        If ECUs.FirstOrDefault(Function(ecu) ecu.PanelType = PanelType.EC1000) Is Nothing Then
            hasEC1000 = False
        End If
    End Sub

    ''' <summary>
    ''' The DAL event is shared by every bank, so each instance compares the reported ID with its
    ''' own.
    ''' </summary>
    Private Sub ModifiedRowDeletedEventHandler(ByVal deletedID As Guid)
        If Object.Equals(deletedID, ID) Then
            ModifiedRowDeleted = True
        End If
    End Sub
    ''' <summary>
    ''' Edits during a refresh and LastRefreshed updates do not count as user changes.
    ''' </summary>
    Private Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If Not IsRefreshing AndAlso Not (e.PropertyName = "LastRefreshed") Then
            _wasModified = True
        End If
    End Sub
    Private Sub ItemHasChanged(ByVal sender As Object)
        If Not IsRefreshing Then _wasModified = True
    End Sub
    Private Sub CollectionHasChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        If Not IsRefreshing Then _wasModified = True
    End Sub
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
    End Sub


    ''' <summary>
    ''' Writes the row, then ECUs, floors and group access level floor changes, then the audit
    ''' record, all on the given transaction. The transaction type is taken from the row state
    ''' before the row is added. For example, a detached row gives Created. Exceptions are the only
    ''' failure path, since every path that returns gives True.
    ''' </summary>
    Private Function SaveMembers(ByVal transaction As DbTransaction, ByVal isNewBank As Boolean) As Boolean

        Dim transactionType As SystemTransactionType = New SystemTransactionType

        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        If isNewBank Then
            DAL.Bank.Add(_row)
        End If

        DAL.Bank.Save(_row, transaction)

        If _ecus IsNot Nothing Then _ecus.Save(transaction)

        If _floors IsNot Nothing Then _floors.Save(transaction)


        If _removedFloors.Count > 0 Then
            Me.Parent.ElevatorGroupAccessLevels.RemoveFloors(transaction, _removedFloors)
        End If

        If _newFloors.Count > 0 Then
            Me.Parent.ElevatorGroupAccessLevels.AddFloors(Me, transaction)
        End If

        ' An audit transaction left from an earlier attempt whose save was not accepted is
        ' rejected before a new one is built.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If

        ' An update audit record is written only when some property history exists. A pending
        ' deletion writes its own record instead.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Me.Parent, "", "")
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If

        Return True
    End Function
    ''' <summary>
    ''' Built once and used by the Name setter. Instance initializers run before the constructor
    ''' bodies, so it is ready when a new bank sets its Name.
    ''' </summary>
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
End Class
