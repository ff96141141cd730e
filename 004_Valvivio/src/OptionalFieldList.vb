Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.HelperClasses

''' <summary>
''' Optional fields: either the fields defined for the installation (the common ones, kept for
''' every person, or the site ones, kept per site), or the site fields a site uses. A site's list
''' records which fields are assigned to it; the definition lists create and delete fields.
''' </summary>
Public Class OptionalFieldList
    Inherits MTObservableCollection(Of OptionalField)
    Implements IDisposable

    ''' <summary>
    ''' Only read when _site is Nothing; it picks the common definitions (True) or the site
    ''' definitions (False).
    ''' </summary>
    Private _isGlobal As Boolean
    ''' <summary>
    ''' When set, the list holds a site's assignments; every branch tests _site first, so it
    ''' overrides _isGlobal.
    ''' </summary>
    Private _site As Site
    ''' <summary>
    ''' Saved definitions removed since the last save: they are marked deleted, written by Save,
    ''' disposed by AcceptChanges and put back by RejectChanges.
    ''' </summary>
    Private _removedFields As New List(Of OptionalField)
    ''' <summary>
    ''' For a site's list, the assignment rows added or removed since the last save.
    ''' </summary>
    Private _changedAssignments As New List(Of DataRow)
    ''' <summary>
    ''' While True, InsertItem and RemoveItem skip their bookkeeping, so loading, rejecting,
    ''' refreshing and disposing change only the visible list and create no assignment rows or
    ''' deletions.
    ''' </summary>
    Private _isLoading As Boolean
    Private disposedValue As Boolean

#Region "Constructors"
    ''' <summary>
    ''' The definitions of the common (isGlobal) or the site optional fields.
    ''' </summary>
    Protected Friend Sub New(ByVal isGlobal As Boolean)
        _isGlobal = isGlobal
        ' Load runs only after _site or _isGlobal is set, because it branches on them.
        Load()
    End Sub

    ''' <summary>
    ''' The site optional fields assigned to the site.
    ''' </summary>
    Protected Friend Sub New(ByVal site As Site)
        _site = site
        Load()
    End Sub

    Private Sub Load()
        _isLoading = True
        Dim fields As IEnumerable(Of OptionalField)
        If _site IsNot Nothing Then
            ' A site not yet saved can have no stored assignments, so its list starts empty
            ' without asking the database.
            fields = If(_site.IsNew, Enumerable.Empty(Of OptionalField)(), DAL.JoinSiteOptionalFields.GetSiteOptionalFields(_site))
        ElseIf _isGlobal Then
            fields = DAL.CommonOptionalField.GetOptionalFields()
        Else
            fields = DAL.SiteOptionalField.GetOptionalFields()
        End If
        For Each field As OptionalField In fields.ToList
            ' Calling MyBase.InsertItem bypasses this class's override, so loading records no
            ' assignment or removal; the Contains test drops a field met twice.
            If Not Contains(field) Then MyBase.InsertItem(Count, field)
        Next
        _isLoading = False
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The site of a site's list; Nothing for the definition lists.
    ''' </summary>
    Public ReadOnly Property Parent As Site
        Get
            Return _site
        End Get
    End Property

    Public ReadOnly Property WasModified As Boolean
        Get
            ' A site's list counts only assignment changes; edits to the field definitions
            ' themselves show in the definition lists.
            If _site IsNot Nothing Then Return _changedAssignments.Count > 0
            ' A new field counts as a change even before any property of it is edited.
            Return _removedFields.Count > 0 OrElse Items.Any(Function(f) f.IsNew OrElse f.WasModified)
        End Get
    End Property
#End Region

#Region "Changes"
    ''' <summary>
    ''' A new field definition, named "Optional field # n".
    ''' </summary>
    Public Function Create() As OptionalField
        If _site IsNot Nothing Then Throw New InvalidOperationException("Fields are defined in the installation's lists, and assigned to a site by adding them.")
        CheckPermission()
        ' The number is the list's count plus one: with three fields listed, the new one ends in
        ' "# 4".
        Dim result As New OptionalField(String.Format("{0} # {1}", Utils.GetResource("OptionalField"), Count + 1), _isGlobal)
        ' The handler lets a new field that is rejected leave the list by itself.
        AddHandler result.OptionalFieldRejected, AddressOf FieldRejected
        Add(result)
        Return result
    End Function

    Private Shared Sub CheckPermission()
        ' Both the principal's type and the role must hold; any other principal is refused even if
        ' it reports the role.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("Edit-OptionalFields") Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As OptionalField)
        ' Nothing and a field already listed are ignored, so a field is never listed or assigned
        ' twice.
        If item Is Nothing OrElse Contains(item) Then Return
        If Not _isLoading Then
            If _site IsNot Nothing Then
                Dim assignment As DataRow = DAL.JoinSiteOptionalFields.Find(_site.ID, item.ID)
                ' A field removed and re-added before saving gets its deleted row back, and since
                ' nothing changed on balance the row stops being tracked.
                If assignment IsNot Nothing AndAlso assignment.RowState = DataRowState.Deleted Then
                    assignment.RejectChanges()
                    _changedAssignments.Remove(assignment)
                Else
                    assignment = DAL.JoinSiteOptionalFields.Create(_site.ID, item.ID)
                    DAL.JoinSiteOptionalFields.Add(assignment)
                    _changedAssignments.Add(assignment)
                End If
            ElseIf _removedFields.Contains(item) Then
                _removedFields.Remove(item)
                item.RejectChanges()
            End If
        End If
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' A site's list drops the assignment; a definition list deletes the field when saved.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' The item is read before removal because the base call drops it from Items.
        Dim item As OptionalField = Items(index)
        If Not _isLoading Then
            If _site IsNot Nothing Then
                Dim assignment As DataRow = DAL.JoinSiteOptionalFields.Find(_site.ID, item.ID)
                If assignment IsNot Nothing Then
                    ' An assignment both added and removed before any save is no change to write,
                    ' so it stops being tracked.
                    If assignment.RowState = DataRowState.Added Then
                        _changedAssignments.Remove(assignment)
                    ElseIf Not _changedAssignments.Contains(assignment) Then
                        _changedAssignments.Add(assignment)
                    End If
                    DAL.JoinSiteOptionalFields.Delete(assignment)
                End If
            ElseIf item.IsNew Then
                ' A field never saved has nothing to delete; it only stops listening for its
                ' rejection.
                RemoveHandler item.OptionalFieldRejected, AddressOf FieldRejected
            Else
                ' Permission is checked only here, when a saved definition is to be deleted.
                CheckPermission()
                item.Delete()
                _removedFields.Add(item)
            End If
        End If
        MyBase.RemoveItem(index)
    End Sub

    Private Sub FieldRejected(ByVal item As OptionalField)
        RemoveHandler item.OptionalFieldRejected, AddressOf FieldRejected
        If Contains(item) Then
            ' The flag keeps the removal free of bookkeeping: a rejected new field has nothing to
            ' undo.
            _isLoading = True
            MyBase.RemoveItem(IndexOf(item))
            _isLoading = False
        End If
    End Sub

    ''' <summary>
    ''' When the site is deleted, its assignments go with it.
    ''' </summary>
    Friend Sub Delete()
        ' A copy is walked because each Remove changes Items; every Remove goes through RemoveItem
        ' and so marks the site's assignments deleted.
        For Each item As OptionalField In Items.ToList
            Remove(item)
        Next
    End Sub
#End Region

#Region "Save"
    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' With Nothing, errors go to a local list and only the result is returned.
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        ' Site lists validate nothing; the result is then False only if the caller's list already
        ' held errors.
        If _site Is Nothing Then
            For Each item As OptionalField In Items
                item.Validate(validationErrors)
            Next
        End If
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Writes the assignments of a site, or the deleted, new and changed field definitions.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _site IsNot Nothing Then
            ' Added and deleted assignment rows are written in one call.
            DAL.JoinSiteOptionalFields.Save(_changedAssignments.ToArray, transaction)
            Return
        End If
        ' Deletions are written before new and changed definitions.
        For Each removed As OptionalField In _removedFields
            removed.Save(transaction)
        Next
        For Each item As OptionalField In Items
            If item.IsNew OrElse item.WasModified Then item.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        If _site IsNot Nothing Then
            ' The same rows that were saved are accepted, then tracking starts afresh.
            DAL.JoinSiteOptionalFields.AcceptChanges(_changedAssignments.ToArray)
            _changedAssignments.Clear()
            Return
        End If
        For Each removed As OptionalField In _removedFields
            removed.AcceptChanges()
            ' A removed field is disposed once its deletion is accepted, since no list holds it
            ' any more.
            removed.Dispose()
        Next
        _removedFields.Clear()
        For Each item As OptionalField In Items
            item.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' Undoes the changes since the last save: removed entries come back, added ones leave.
    ''' </summary>
    Public Sub RejectChanges()
        _isLoading = True
        If _site IsNot Nothing Then
            For Each assignment As DataRow In _changedAssignments
                ' A deleted row's current values cannot be read, so the field ID is taken from its
                ' original version.
                Dim fieldID As Object = assignment("OptionalField_ID", If(assignment.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
                ' The state is read before RejectChanges, which settles the row and hides whether
                ' it was added.
                Dim wasAdded As Boolean = assignment.RowState = DataRowState.Added
                assignment.RejectChanges()
                ' An added assignment's field is still listed here; a removed one's field is
                ' looked up among the installation's site field definitions.
                Dim field As OptionalField = If(wasAdded, Items.FirstOrDefault(Function(f) Object.Equals(f.ID, fieldID)),
                                                ApplicationSettings.SiteOptionalFields.FirstOrDefault(Function(f) Object.Equals(f.ID, fieldID)))
                ' A field no longer defined is skipped; its row is still rejected.
                If field Is Nothing Then Continue For
                If wasAdded Then
                    If Contains(field) Then MyBase.RemoveItem(IndexOf(field))
                ElseIf Not Contains(field) Then
                    MyBase.InsertItem(Count, field)
                End If
            Next
            _changedAssignments.Clear()
        Else
            For Each removed As OptionalField In _removedFields
                removed.RejectChanges()
                MyBase.InsertItem(Count, removed)
            Next
            _removedFields.Clear()
            ' A copy is walked so that a rejected new field leaving through FieldRejected does not
            ' break the loop.
            For Each item As OptionalField In Items.ToList
                item.RejectChanges()
            Next
        End If
        _isLoading = False
    End Sub

    ''' <summary>
    ''' Reloads the list from the database; with keepChanges, unsaved changes stay.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' Without keepChanges, pending changes are dropped first so the list matches the database.
        If Not keepChanges Then RejectChanges()
        Dim fields As List(Of OptionalField)
        If _site IsNot Nothing Then
            ' A new site has nothing stored to reload.
            If _site.IsNew Then Return
            fields = DAL.JoinSiteOptionalFields.GetSiteOptionalFields(_site).ToList
        ElseIf _isGlobal Then
            fields = DAL.CommonOptionalField.GetOptionalFields().ToList
        Else
            fields = DAL.SiteOptionalField.GetOptionalFields().ToList
        End If

        _isLoading = True
        For Each item As OptionalField In Items.ToList
            If item.IsNew Then Continue For
            ' A listed field missing from the database leaves, unless keepChanges holds and it has
            ' unsaved edits.
            If Not fields.Any(Function(f) f.ID = item.ID) AndAlso Not (keepChanges AndAlso item.WasModified) Then
                MyBase.RemoveItem(IndexOf(item))
            End If
        Next
        For Each field As OptionalField In fields
            ' A field removed here but still in the database is not added back, so its pending
            ' deletion stands.
            If Not Items.Any(Function(i) i.ID = field.ID) AndAlso Not _removedFields.Any(Function(r) r.ID = field.ID) Then MyBase.InsertItem(Count, field)
        Next
        _isLoading = False
    End Sub
#End Region

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue AndAlso disposing Then
            ' The flag stays True, so any later change to the disposed list does no bookkeeping.
            _isLoading = True
            MyBase.ClearItems()
            _removedFields.Clear()
            _changedAssignments.Clear()
        End If
        ' Set in every case, so a second Dispose does nothing.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
