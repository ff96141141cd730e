' Tracks which optional fields are attached to one contact. Additions and removals are staged in
' two dictionaries keyed by field until Save writes the matching join rows inside a database
' transaction. Add and Remove cancel each other, so a field added and then removed before saving
' leaves nothing to write. Save also builds history entries describing the change, and
' AcceptChanges or RejectChanges must follow to clear the staged rows and those entries. Handlers
' subscribed in the constructor keep the list in line with join rows added or deleted elsewhere
' and with optional fields deleted from person or site lists.
Imports System.Text
Imports Valvivio.Debug
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports Valvivio.HelperClasses

Public Class ContactOptionalFieldList
    Inherits MTObservableCollection(Of OptionalField)

    ''' <summary>
    ''' Add compares the current count for equality with this cap, so a contact holds at most two
    ''' fields.
    ''' </summary>
    Private Const maxOptionalFields As Integer = 2
    ''' <summary>
    ''' High-water mark from CommonOptionalField.GetMaxRowVersion, set by AcceptChanges and
    ''' CheckForChanges and passed to each item's CheckForChanges; it is zero until one of them
    ''' runs.
    ''' </summary>
    Private maxRowVersion As Long
    Private parent As Contact
    ''' <summary>
    ''' addedRows pairs each field added since the last accept with the row from
    ''' JoinContactOptionalFields.Create; deletedRows pairs each removed field with the row returned
    ''' by Find.
    ''' </summary>
    Private addedRows As New Dictionary(Of OptionalField, DataRow)
    Private deletedRows As New Dictionary(Of OptionalField, DataRow)

#Region "Events"

    ''' <summary>
    ''' Add and Remove raise this before the base collection changes, so handlers still see the old
    ''' contents.
    ''' </summary>
    Public Event ContactOptionalFieldsChanged(ByVal sender As Object)
#End Region

    ''' <summary>
    ''' Only the added-fields history entry goes into this list; the deleted-fields entry is held
    ''' and saved on its own.
    ''' </summary>
    Private _systemTransactions As New SystemTransactionList
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

#Region "Constructors"

    Protected Friend Sub New(ByVal parentContact As Contact)
        ' The base list is filled from join data for this contact, with the Site reached through
        ' the cast chain Contact, ResponseInstruction, TransactionSettings, Site; a parent of
        ' another type makes the cast throw.
        MyBase.New(JoinContactOptionalFields.GetContactOptionalFields(CType(CType(CType(parentContact.Parent, ResponseInstruction).Parent, TransactionSettings).Parent, Site), parentContact.ID))
        parent = parentContact

        AddHandler JoinContactOptionalFields.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler JoinContactOptionalFields.RowDeletedEvent, AddressOf RowDeletedEventHandler
        AddHandler DAL.PersonOptionalFields.PersonOptionalFieldDeleted, AddressOf OptionalFieldRemoved
        AddHandler PersonOptionalFieldsSite.PersonOptionalFieldDeleted, AddressOf OptionalFieldRemoved
    End Sub

#End Region

    ''' <summary>
    ''' Checks run in order: null, duplicate, then the cap.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As OptionalField)
        If item Is Nothing Then
            Throw New ArgumentNullException(paramName:="item", message:="Please provide an optional field")
        ElseIf MyBase.Contains(item) Then
            Throw New ArgumentException("This optional field already exists")
        ElseIf Items.Count = maxOptionalFields Then
            Throw New ArgumentOutOfRangeException(paramName:="item", message:=String.Format("{0} ({1})", Utils.GetResource("ReachedMaxContactOptionalFields"), maxOptionalFields))
        End If
        ' Example: removing field A puts A in deletedRows; adding A back drops that entry and
        ' creates no new row, so Save writes nothing for A.
        If deletedRows.ContainsKey(item) Then
            deletedRows.Remove(item)
        Else
            addedRows.Add(item, JoinContactOptionalFields.Create(parent.ID, item.ID))
        End If

        RaiseEvent ContactOptionalFieldsChanged(Me)
        MyBase.Add(item)
    End Sub

    ''' <summary>
    ''' A field not in the list returns False without staging anything or raising the event.
    ''' </summary>
    Public Overloads Function Remove(ByVal item As OptionalField) As Boolean
        If item Is Nothing Then
            Throw New ArgumentNullException(paramName:="item", message:="Please provide an optional field")
        ElseIf Not MyBase.Contains(item) Then
            Return False
        End If
        ' Mirrors Add: undoing an unsaved addition just drops its pending row.
        If addedRows.ContainsKey(item) Then
            addedRows.Remove(item)
        Else
            deletedRows.Add(item, JoinContactOptionalFields.Find(parent.ID, item.ID))
        End If

        RaiseEvent ContactOptionalFieldsChanged(Me)
        Return MyBase.Remove(item)
    End Function

    ''' <summary>
    ''' Deletions are written first, then additions, then the history entries. The Is Nothing checks
    ''' mean a second Save before AcceptChanges reuses the first entries and their messages.
    ''' </summary>
    Friend Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
        If deletedRows.Count > 0 Then
            Dim msgStringBuilder As New StringBuilder()
            msgStringBuilder.Append(String.Format("Optional Field(s) Removed From Contact ({0}): ", parent.Person.Name) & Environment.NewLine)
            Dim removedFields As New List(Of OptionalField)
            For Each row As KeyValuePair(Of OptionalField, DataRow) In deletedRows
                removedFields.Add(row.Key)
                msgStringBuilder.AppendLine(row.Key.Name)
                ' The row is marked deleted and then written in the caller's transaction.
                JoinContactOptionalFields.Delete(row.Value)
                JoinContactOptionalFields.Save(row.Value, transaction)
            Next

            If _deletedSystemTransaction Is Nothing Then
                Dim systemTransactionObjects As New List(Of Object)
                ' By the constructor's cast chain, parent.Parent.Parent is the TransactionSettings
                ' and one level higher is the Site.
                systemTransactionObjects.Add(parent.Parent.Parent)
                systemTransactionObjects.AddRange(removedFields)

                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, systemTransactionObjects, Nothing, CType(parent.Parent.Parent.Parent, Site), msgStringBuilder.ToString(), "")
            End If
        End If

        If addedRows.Count > 0 Then
            ' create system transaction
            Dim msgStringBuilder As New StringBuilder()
            msgStringBuilder.Append(String.Format("Optional Field(s) Added to Contact ({0}): ", parent.Person.Name) & Environment.NewLine)
            Dim addedFields As New List(Of OptionalField)

            For Each row As KeyValuePair(Of OptionalField, DataRow) In addedRows
                addedFields.Add(row.Key)
                msgStringBuilder.AppendLine(row.Key.Name)
                ' Only rows with pending state are added and saved, but every staged field is
                ' still named in the message.
                If row.Value.RowState <> DataRowState.Unchanged Then
                    JoinContactOptionalFields.Add(row.Value)
                    JoinContactOptionalFields.Save(row.Value, transaction)
                End If
            Next

            If _addedSystemTransaction Is Nothing Then
                Dim systemTransactionObjects As New List(Of Object)
                systemTransactionObjects.Add(parent.Parent.Parent)
                systemTransactionObjects.AddRange(addedFields)

                _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, systemTransactionObjects, Nothing, CType(parent.Parent.Parent.Parent, Site), msgStringBuilder.ToString(), "")
                ' The deleted-fields entry is not in this list, which is why it is saved
                ' separately below.
                _systemTransactions.Add(_addedSystemTransaction)
            End If
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
        _systemTransactions.Save(transaction)
    End Sub

    ''' <summary>
    ''' Stages every current field for deletion, or drops it if it was only a pending addition,
    ''' marks each deletion row, then empties the list without raising ContactOptionalFieldsChanged.
    ''' </summary>
    Friend Sub Delete()
        For Each item As OptionalField In Items
            If addedRows.ContainsKey(item) Then
                addedRows.Remove(item)
            Else
                deletedRows.Add(item, JoinContactOptionalFields.Find(parent.ID, item.ID))
            End If
        Next
        For Each row As DataRow In deletedRows.Values
            JoinContactOptionalFields.Delete(row)
        Next
        addedRows.Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' Commits the staged rows and history entries after Save, leaving no pending changes.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each row As KeyValuePair(Of OptionalField, DataRow) In deletedRows
            JoinContactOptionalFields.AcceptChanges(row.Value)
        Next
        For Each row As KeyValuePair(Of OptionalField, DataRow) In addedRows
            If row.Value.RowState <> DataRowState.Unchanged Then
                JoinContactOptionalFields.AcceptChanges(row.Value)
            End If
        Next

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.AcceptChanges()
            _addedSystemTransaction = Nothing
            _systemTransactions.Clear()
        End If

        addedRows.Clear()
        deletedRows.Clear()
        ' Advancing the mark makes the next CheckForChanges compare against the versions current
        ' at this commit.
        maxRowVersion = CommonOptionalField.GetMaxRowVersion()
    End Sub

    Friend Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' keepChanges is passed through to Populate before each item is checked for changes.
        JoinContactOptionalFields.Populate(parent.ID, keepChanges, False)

        CheckForChanges()
    End Sub

    Friend Sub CheckForChanges()
        ' Each item is compared against the previous mark, and only then is the mark advanced.
        For Each item As OptionalField In Items
            item.CheckForChanges(maxRowVersion)
        Next

        maxRowVersion = CommonOptionalField.GetMaxRowVersion()
    End Sub

    ''' <summary>
    ''' Undoes staging through MyBase, so nothing is restaged and no event is raised: pending
    ''' additions leave the list and pending deletions return to it.
    ''' </summary>
    Friend Sub RejectChanges()
        For Each item As OptionalField In addedRows.Keys
            item.RejectChanges()
            MyBase.Remove(item)
        Next
        addedRows.Clear()
        For Each item As OptionalField In deletedRows.Keys
            item.RejectChanges()
            ' The row from Find may be Nothing, so it is only rolled back when present.
            If deletedRows(item) IsNot Nothing Then deletedRows(item).RejectChanges()
            MyBase.Add(item)
        Next
        deletedRows.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.RejectChanges()
            _addedSystemTransaction = Nothing
            _systemTransactions.Clear()
        End If
    End Sub

#Region "PersonOptionalFieldDeleted Event Handler"

    ''' <summary>
    ''' Goes through the public Remove, so the removal is staged as a deletion and the change event
    ''' is raised.
    ''' </summary>
    Private Sub OptionalFieldRemoved(ByVal optionalFieldID As Guid, ByVal e As System.EventArgs)
        Dim item = Me.FirstOrDefault(Function(x) x.ID = optionalFieldID)
        If item IsNot Nothing Then Me.Remove(item)
    End Sub

#End Region

#Region "RowAdded Event Handler"

    Private Sub RowAddedEventHandler(ByVal contactID As Guid, ByVal optionalFieldID As Guid)
        ' Reacts only to rows for this contact whose field is not already listed. The field is
        ' looked up first in the application-wide common list and then in the site's own list.
        If contactID = parent.ID AndAlso Items.FirstOrDefault(Function(x) x.ID = optionalFieldID) Is Nothing Then
            Dim item = ApplicationSettings.CommonOptionalFields.FirstOrDefault(Function(x) x.ID = optionalFieldID)
            If item Is Nothing Then
                Dim contactSite = CType(CType(parent.Parent, ResponseInstruction).Parent, TransactionSettings).Parent
                If contactSite IsNot Nothing Then
                    item = CType(contactSite, Site).OptionalFields.FirstOrDefault(Function(x) x.ID = optionalFieldID)
                End If
            End If

            ' Added through MyBase because the row already exists, so nothing is staged.
            If item IsNot Nothing Then MyBase.Add(item)
        End If
    End Sub

#End Region

#Region "RowDeleted Event Handler"

    Private Sub RowDeletedEventHandler(ByVal contactID As Guid, ByVal optionalFieldID As Guid)
        If contactID = parent.ID Then
            Dim item As OptionalField = Nothing
            ' If the field is present, a pending addition is dropped and the field removed
            ' unstaged; otherwise any pending deletion is dropped, since its row is already gone.
            item = parent.OptionalFields.FirstOrDefault(Function(x) x.ID = optionalFieldID)
            If item IsNot Nothing Then
                If addedRows.ContainsKey(item) Then addedRows.Remove(item)
                MyBase.Remove(item)
            Else
                item = deletedRows.Keys.FirstOrDefault(Function(x) x.ID = optionalFieldID)
                If item IsNot Nothing Then deletedRows.Remove(item)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Same handling as RowDeletedEventHandler, but the search runs over this list's own items.
    ''' </summary>
    Friend Sub PersonOptionalFieldRemoved(ByVal optionalFieldID As Guid)
        Dim item As OptionalField = Nothing
        item = Items.FirstOrDefault(Function(x) x.ID = optionalFieldID)
        If item IsNot Nothing Then
            If addedRows.ContainsKey(item) Then addedRows.Remove(item)
            MyBase.Remove(item)
        Else
            item = deletedRows.Keys.FirstOrDefault(Function(x) x.ID = optionalFieldID)
            If item IsNot Nothing Then deletedRows.Remove(item)
        End If
    End Sub

    ''' <summary>
    ''' Removes the field from the base list without staging a row or raising the change event.
    ''' </summary>
    Private Sub FieldRejectedEventHandler(ByVal item As OptionalField, ByVal e As System.EventArgs)
        MyBase.Remove(item)
    End Sub
End Class
