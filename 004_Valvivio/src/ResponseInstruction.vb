Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' What the operator is told to do about the events of a setting, and where.
''' </summary>
Public Class ResponseInstruction
    Inherits UniqueBase

    ''' <summary>
    ''' These shared event arguments are reused by the setters and by RaisePropertyChangedEvents, so
    ''' no new arguments are made on each change.
    ''' </summary>
    Protected Shared ReadOnly InstructionsEventArgs As New PropertyChangedEventArgs("Instructions")
    Protected Shared ReadOnly LocationEventArgs As New PropertyChangedEventArgs("Location")
    Protected Shared ReadOnly MapEventArgs As New PropertyChangedEventArgs("Map")

    ''' <summary>
    ''' Raised when the instruction is edited.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

    ''' <summary>
    ''' These lists are created on first read. While they are Nothing, WasModified, Save,
    ''' AcceptChanges and RejectChanges treat them as empty.
    ''' </summary>
    Private _contacts As ObservableCollection(Of Contact)
    Private _emergencyContacts As ObservableCollection(Of EmergencyContact)
    ''' <summary>
    ''' Contacts that had been saved and were then removed from the lists are kept here, marked
    ''' deleted, so that the next Save writes their deletes. AcceptChanges and RejectChanges clear
    ''' these lists.
    ''' </summary>
    Private ReadOnly _deletedContacts As New List(Of Contact)
    Private ReadOnly _deletedEmergencyContacts As New List(Of EmergencyContact)

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        ' A new instruction gets a fresh row made for the settings' ID. Its contact lists start
        ' empty, because IsNew skips reading the join tables.
        MyBase.New(DAL.ResponseInstruction.Create(parentTransactionSettings.ID), parentTransactionSettings)
    End Sub

    Public Property Instructions() As String
        Get
            ' A DBNull column reads as Nothing, and the setter writes Nothing back as DBNull.
            Return If(IsDBNull(_row("Instruction")), Nothing, _row("Instruction").ToString)
        End Get
        Set(ByVal value As String)
            ' The old value is recorded before the row is written. PropertyHistoryList keeps only
            ' the first entry per property and item, so after several edits the log still holds
            ' the value the instruction was loaded with. Each setter then raises both
            ' PropertyChanged and ItemChanged.
            _propertyHistory.Add("Instructions", Instructions, Me, False, "", True, Nothing)
            _row("Instruction") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(InstructionsEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' The same text as Instructions, under the name the response reports read.
    ''' </summary>
    Public ReadOnly Property Instruction() As String
        Get
            Return Instructions
        End Get
    End Property

    ''' <summary>
    ''' Location is limited to 255 characters, with the message taken from the LengthLocation
    ''' resource.
    ''' </summary>
    <StringLength(255, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthLocation")>
    Public Property Location() As String
        Get
            Return If(IsDBNull(_row("Location")), Nothing, _row("Location").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Location", Location, Me, False, "", True, Nothing)
            _row("Location") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(LocationEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' The map of the setting's site shown with the instruction; Nothing when none is chosen.
    ''' </summary>
    Public Property Map() As Map
        Get
            If IsDBNull(_row("Map_ID")) Then Return Nothing
            ' The map is looked up among the Maps of the site that owns the settings, matched by
            ' ID. If no map there has the stored ID, the result is Nothing even though the column
            ' is set.
            Return DirectCast(DirectCast(Parent, TransactionSettings).Parent, Site).Maps.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Map_ID")))
        End Get
        Set(ByVal value As Map)
            ' The history records the old Map object, not its ID.
            _propertyHistory.Add("Map", Map, Me, False, "", True, Nothing)
            _row("Map_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(MapEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' The people to call. A contact removed from the list is deleted with the next save.
    ''' </summary>
    Public ReadOnly Property Contacts() As ObservableCollection(Of Contact)
        Get
            If _contacts Is Nothing Then
                ' The CollectionChanged handler is attached only after the loaded contacts are in
                ' the list, so loading them records no change.
                _contacts = New ObservableCollection(Of Contact)(If(IsNew, Enumerable.Empty(Of Contact)(), DAL.JoinResponseInstructionContacts.GetResponseInstructionContacts(Me).ToList()))
                AddHandler _contacts.CollectionChanged, AddressOf ContactsChanged
            End If
            Return _contacts
        End Get
    End Property

    ''' <summary>
    ''' The emergency services to call. One removed from the list is deleted with the next save.
    ''' </summary>
    Public ReadOnly Property EmergencyContacts() As ObservableCollection(Of EmergencyContact)
        Get
            If _emergencyContacts Is Nothing Then
                _emergencyContacts = New ObservableCollection(Of EmergencyContact)(If(IsNew, Enumerable.Empty(Of EmergencyContact)(), DAL.EmergencyContact.GetEmergencyContacts(Me).ToList()))
                AddHandler _emergencyContacts.CollectionChanged, AddressOf EmergencyContactsChanged
            End If
            Return _emergencyContacts
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' The instruction counts as modified if its own row changed, if any deletes are
            ' pending, or if any loaded contact is modified. Lists never read add nothing.
            Return MyBase.WasModified OrElse _deletedContacts.Count > 0 OrElse _deletedEmergencyContacts.Count > 0 OrElse
                   (_contacts IsNot Nothing AndAlso _contacts.Any(Function(x) x.WasModified)) OrElse
                   (_emergencyContacts IsNot Nothing AndAlso _emergencyContacts.Any(Function(x) x.WasModified))
        End Get
    End Property

    ''' <summary>
    ''' Writes the instruction, then its removed, new and changed contacts.
    ''' </summary>
    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        ' The instruction row is written before its contacts. In each loop, contacts pending
        ' deletion come before those still in the list.
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.ResponseInstruction.Save(_row, transaction)

        ' If(_contacts, Empty) skips lists that were never read, since they hold no changes.
        For Each item As Contact In _deletedContacts.Concat(If(_contacts, Enumerable.Empty(Of Contact)()))
            item.Save(transaction)
        Next
        For Each item As EmergencyContact In _deletedEmergencyContacts.Concat(If(_emergencyContacts, Enumerable.Empty(Of EmergencyContact)()))
            item.Save(transaction)
        Next
    End Sub

    ''' <summary>
    ''' Marks the instruction and its contacts deleted; Save writes it.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        ' Contacts are removed one by one so that ContactsChanged handles each one. Reading
        ' Contacts here loads a list not yet read, so saved contacts are marked deleted as well.
        ' ToList copies the list because it changes during the loop.
        For Each item As Contact In Contacts.ToList()
            Contacts.Remove(item)
        Next
        For Each item As EmergencyContact In EmergencyContacts.ToList()
            EmergencyContacts.Remove(item)
        Next
        ' The contacts are marked first, and the instruction's own row is deleted last.
        MyBase.Delete()
    End Sub

    Friend Overrides Sub AcceptChanges()
        ' Deleted contacts are accepted too, before the pending lists are cleared, so their rows
        ' leave the table.
        For Each item As Contact In _deletedContacts.Concat(If(_contacts, Enumerable.Empty(Of Contact)()))
            item.AcceptChanges()
        Next
        For Each item As EmergencyContact In _deletedEmergencyContacts.Concat(If(_emergencyContacts, Enumerable.Empty(Of EmergencyContact)()))
            item.AcceptChanges()
        Next
        _deletedContacts.Clear()
        _deletedEmergencyContacts.Clear()
        MyBase.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Only removed items need bookkeeping. Added contacts are saved from the list itself, while
    ''' ItemChanged is raised for any change to the collection.
    ''' </summary>
    Private Sub ContactsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            For Each item As Contact In e.OldItems
                ' A contact that was never saved is dropped by rejecting its changes. A saved one
                ' is marked deleted and kept until the next save.
                If item.IsNew Then
                    item.RejectChanges()
                Else
                    item.Delete()
                    _deletedContacts.Add(item)
                End If
            Next
        End If
        RaiseEvent ItemChanged(Me)
    End Sub

    Private Sub EmergencyContactsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            For Each item As EmergencyContact In e.OldItems
                If item.IsNew Then
                    item.RejectChanges()
                Else
                    item.Delete()
                    _deletedEmergencyContacts.Add(item)
                End If
            Next
        End If
        RaiseEvent ItemChanged(Me)
    End Sub

    ''' <summary>
    ''' Reloads the setting's instruction row; with keepChanges the local edits stay.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' The row version is taken before the reload so that CheckForChanges can compare it with
        ' what Populate brings in.
        Dim currentRowVersion As Long = OriginalRowVersion
        DAL.ResponseInstruction.Populate(DirectCast(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)
        ' A detached row is no longer in the table, so there is nothing to compare.
        If _row.RowState <> DataRowState.Detached Then CheckForChanges(currentRowVersion)
    End Sub

    ''' <summary>
    ''' Drops the pending changes; the contacts are read again on next use.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        ' Rejecting the contacts pending deletion brings their rows back before the lists are
        ' dropped.
        For Each item As Contact In _deletedContacts.Concat(If(_contacts, Enumerable.Empty(Of Contact)()))
            item.RejectChanges()
        Next
        For Each item As EmergencyContact In _deletedEmergencyContacts.Concat(If(_emergencyContacts, Enumerable.Empty(Of EmergencyContact)()))
            item.RejectChanges()
        Next
        _deletedContacts.Clear()
        _deletedEmergencyContacts.Clear()
        ' The handlers are removed before the collections are dropped, so the old collections no
        ' longer call back. Setting them to Nothing makes the next read load them again.
        If _contacts IsNot Nothing Then RemoveHandler _contacts.CollectionChanged, AddressOf ContactsChanged
        If _emergencyContacts IsNot Nothing Then RemoveHandler _emergencyContacts.CollectionChanged, AddressOf EmergencyContactsChanged
        _contacts = Nothing
        _emergencyContacts = Nothing
        ' After the base rejects the row, every property is announced, since any of them may have
        ' gone back to its loaded value.
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' The three properties of this class are added to those raised by the base.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(InstructionsEventArgs)
        OnPropertyChanged(LocationEventArgs)
        OnPropertyChanged(MapEventArgs)
    End Sub

End Class
