Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' The Present3 settings of an ACU reader: how presenting a card three times acts on the door
''' (Mode), the card groups allowed to do it (groups A and B) and the schedules it toggles.
''' ItemChanged tells the reader of an edit, so that the reader is saved with it.
''' </summary>
Public Class Present3
    Inherits UniqueBase

    ''' <summary>
    ''' Range type codes that NewRange hands to each GroupRange, so that group A's range is created
    ''' with 0 and group B's with 1.
    ''' </summary>
    Friend Const GroupARangeType As Integer = 0
    Friend Const GroupBRangeType As Integer = 1

    ''' <summary>
    ''' Raised by the Mode setter, by RangeChanged when a range's BeginningGroup or EndingGroup
    ''' changes, and by any change to the toggled schedule collection.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

    Private ReadOnly _name As String
    Private _groupA As GroupRange
    Private _groupB As GroupRange
    Private _toggleTimeZones As TimeZoneList
    ''' <summary>
    ''' The row version last announced. CheckForChanges re-raises the property events when
    ''' OriginalRowVersion differs from it, and AcceptChanges sets it back to OriginalRowVersion.
    ''' </summary>
    Private _currentRowVersion As Long
    ''' <summary>
    ''' Built once with MemberName "Mode", so Validator.ValidateProperty checks the Required and
    ''' EnumDataType attributes on Mode. A value outside Present3Mode throws before the row is
    ''' touched.
    ''' </summary>
    Private ModeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Mode"}

    Protected Shared ReadOnly ModeEventArgs As New PropertyChangedEventArgs("Mode")

#Region " Constructors "

    ''' <summary>
    ''' The stored settings of a reader.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Reader)
        MyBase.New(row, parent)
        ' Starts at the stored version, so a later CheckForChanges stays quiet until a reload
        ' brings a different row version.
        _currentRowVersion = OriginalRowVersion
    End Sub

    ''' <summary>
    ''' New, unused settings of a new reader, whose change list they share; name labels them in
    ''' the system log.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Reader, ByVal name As String, ByVal propertyHistory As PropertyHistoryList)
        MyBase.New(DAL.Present3.Create(), parent)
        _name = name
        ' Shares the reader's change list, so these edits are logged together with the reader's
        ' own. NewRange passes the same list on to each group range.
        _propertyHistory = propertyHistory
        ' Written straight into the row rather than through the Mode setter, so no history entry
        ' is added and ItemChanged is not raised.
        _row("Mode") = Present3Mode.NotUsed
        _currentRowVersion = -1
    End Sub

#End Region

#Region " Properties "

    Public Shadows ReadOnly Property Parent() As Reader
        Get
            Return CType(MyBase.Parent, Reader)
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredPresent3Mode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(Present3Mode), ErrorMessageResourceName:="RequiredPresent3Mode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Mode() As Present3Mode
        Get
            ' The values of a deleted DataRow cannot be read, so a deleted row and an empty column
            ' both read as NotUsed.
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Mode")) Then Return Present3Mode.NotUsed
            Return CType(CInt(_row("Mode")), Present3Mode)
        End Get
        Set(ByVal value As Present3Mode)
            ' Validation comes before the history entry, so an invalid value leaves both the
            ' history and the row unchanged.
            Validator.ValidateProperty(value, ModeValidationContext)
            ' Mode still returns the old value at this point; the entry reads the new value from
            ' this object when it is written out.
            _propertyHistory.Add("Present3Mode", Mode, Me, False, "", True, Nothing)
            _row("Mode") = value
            OnPropertyChanged(ModeEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    Public ReadOnly Property GroupA() As GroupRange
        Get
            ' Created on first read. Until then the range is not in LoadedRanges, so it is not
            ' validated, saved, refreshed or reset.
            If _groupA Is Nothing Then _groupA = NewRange(GroupARangeType)
            Return _groupA
        End Get
    End Property

    Public ReadOnly Property GroupB() As GroupRange
        Get
            If _groupB Is Nothing Then _groupB = NewRange(GroupBRangeType)
            Return _groupB
        End Get
    End Property

    ''' <summary>
    ''' The schedules a Present3 toggles.
    ''' </summary>
    Public ReadOnly Property ToggleTimeZones() As TimeZoneList
        Get
            If _toggleTimeZones Is Nothing Then
                _toggleTimeZones = New TimeZoneList(Me)
                ' The handler is attached only when the list is created, so each list is hooked
                ' once.
                AddHandler _toggleTimeZones.CollectionChanged, AddressOf ToggleTimeZonesChanged
            End If
            Return _toggleTimeZones
        End Get
    End Property

    Private Function NewRange(ByVal rangeType As Integer) As GroupRange
        Dim range As New GroupRange(Me, rangeType)
        ' Every range logs into the same change list as these settings.
        range._propertyHistory = _propertyHistory
        AddHandler range.PropertyChanged, AddressOf RangeChanged
        Return range
    End Function

    Private ReadOnly Property LoadedRanges() As IEnumerable(Of GroupRange)
        Get
            ' Only ranges that have already been created; one that was never read yields nothing.
            Return New GroupRange() {_groupA, _groupB}.Where(Function(r) r IsNot Nothing)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' Changes in the toggled schedules are not part of this result.
            Return MyBase.WasModified OrElse LoadedRanges.Any(Function(r) r.WasModified)
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        ' Counts the errors already present. The result is True only if no new error was added.
        ' For example, a list that comes in with 2 errors and gets 1 more from a range ends with
        ' 3, which is not 2, so the result is False.
        Dim count As Integer = validationErrors.Count
        MyBase.Validate(validationErrors)
        For Each range As GroupRange In LoadedRanges
            range.Validate(validationErrors)
        Next
        Return validationErrors.Count = count
    End Function

    ''' <summary>
    ''' Writes the settings, their group ranges and toggled schedules in the reader's transaction.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        ' The own row is written only when it changed itself. The ranges and schedules are saved
        ' anyway, and each decides for itself what to write.
        If MyBase.WasModified Then
            ' A deleted row skips PreSave and Add; DAL.Present3.Save then writes the deletion.
            If _row.RowState <> DataRowState.Deleted Then
                PreSave()
                DAL.Present3.Add(_row)
            End If
            DAL.Present3.Save(_row, transaction)
        End If
        For Each range As GroupRange In LoadedRanges
            range.Save(transaction)
        Next
        If _toggleTimeZones IsNot Nothing Then _toggleTimeZones.Save(transaction)
    End Sub

    Friend Overrides Sub AcceptChanges()
        ' A detached row has nothing to accept, so only the children are accepted.
        If _row.RowState <> DataRowState.Detached Then DAL.Common.AcceptChanges(_row)
        For Each range As GroupRange In LoadedRanges
            range.AcceptChanges()
        Next
        If _toggleTimeZones IsNot Nothing Then _toggleTimeZones.AcceptChanges()
        _currentRowVersion = OriginalRowVersion
    End Sub

    Public Overrides Sub RejectChanges()
        DAL.Common.RejectChanges(_row)
        For Each range As GroupRange In LoadedRanges
            range.RejectChanges()
        Next
        If _toggleTimeZones IsNot Nothing Then _toggleTimeZones.RejectChanges()
        ' The events are raised only while the row is still attached.
        If _row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Announces the settings again when the reloaded row is newer than the one last seen.
    ''' </summary>
    Friend Overloads Sub CheckForChanges()
        If OriginalRowVersion <> _currentRowVersion Then
            _currentRowVersion = OriginalRowVersion
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the settings, their group ranges and toggled schedules; with keepChanges local
    ''' edits stay.
    ''' </summary>
    Friend Sub Refresh(ByVal keepChanges As Boolean)
        ' New settings have no stored row, so only the children are reloaded. CheckForChanges then
        ' compares the row version afterwards.
        If Not IsNew Then DAL.Present3.Populate(ID, keepChanges)
        For Each range As GroupRange In LoadedRanges
            range.Refresh(keepChanges)
        Next
        If _toggleTimeZones IsNot Nothing Then _toggleTimeZones.Refresh(keepChanges)
        CheckForChanges()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(ModeEventArgs)
    End Sub

    Private Sub RangeChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Other property notifications from a range do not mark the reader as changed.
        If e.PropertyName = "BeginningGroup" OrElse e.PropertyName = "EndingGroup" Then RaiseEvent ItemChanged(Me)
    End Sub

    Private Sub ToggleTimeZonesChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        RaiseEvent ItemChanged(Me)
    End Sub

    Public Overrides Function ToString() As String
        ' Settings loaded from a row have no name, so ToString returns an empty string for them.
        Return If(_name, String.Empty)
    End Function

#End Region

End Class
