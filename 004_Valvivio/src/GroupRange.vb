Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

''' <summary>
''' A run of consecutive groups of a site, from BeginningGroup to EndingGroup by group number: the
''' executive groups of an anti-passback setting, the Present3 groups of an E-Plex door, the
''' groups A and B of a reader's Present3 or a door's dual custody ranges. The range is stored as
''' one link row per group (AntiPassbackGroups, EPlexPresent3Groups, or with its type
''' Present3Groups and DualCustodyGroups), and loaded back as the lowest and highest linked group.
''' </summary>
Public Class GroupRange
    Implements INotifyPropertyChanged

#Region "Fields"

    ''' <summary>
    ''' The owner's change list; an owner that logs the range with its own changes puts its list
    ''' here.
    ''' </summary>
    Friend _propertyHistory As New PropertyHistoryList

    Private ReadOnly _parent As Base
    Private ReadOnly _rangeType As Integer
    Private _beginningGroup As Group
    Private _endingGroup As Group
    Private _originalBeginningGroup As Group
    Private _originalEndingGroup As Group
    Private _isRequired As Boolean
    Private _wasModified As Boolean
    Private _savedRows As New List(Of DataRow)

    Protected Shared ReadOnly BeginningGroupEventArgs As New PropertyChangedEventArgs("BeginningGroup")
    Protected Shared ReadOnly EndingGroupEventArgs As New PropertyChangedEventArgs("EndingGroup")
    Protected Shared ReadOnly IsRequiredEventArgs As New PropertyChangedEventArgs("IsRequired")
    Protected Shared ReadOnly WasModifiedEventArgs As New PropertyChangedEventArgs("WasModified")

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The range of an AntiPassback or an EPlexDoor, loaded from its link rows.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Base)
        _parent = parent
        LoadRange()
    End Sub

    ''' <summary>
    ''' One of the typed ranges of a Present3 (groups A and B) or of a door's dual custody, loaded
    ''' from the owner's links of that type.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Base, ByVal rangeType As Integer)
        _parent = parent
        _rangeType = rangeType
        LoadRange()
    End Sub

#End Region

#Region "Properties"

    Public Property BeginningGroup() As Group
        Get
            Return _beginningGroup
        End Get
        Set(ByVal value As Group)
            If value IsNot Nothing AndAlso _endingGroup IsNot Nothing AndAlso value.Number > _endingGroup.Number Then
                Throw New ValidationException(Utils.GetDataValidationResource("SelectGroupRangeStartLessThanEnd"))
            End If
            _propertyHistory.Add("BeginningGroup", _beginningGroup, Me)
            _beginningGroup = value
            _wasModified = True
            OnPropertyChanged(BeginningGroupEventArgs)
            OnPropertyChanged(WasModifiedEventArgs)
        End Set
    End Property

    Public Property EndingGroup() As Group
        Get
            Return _endingGroup
        End Get
        Set(ByVal value As Group)
            If value IsNot Nothing AndAlso _beginningGroup IsNot Nothing AndAlso value.Number < _beginningGroup.Number Then
                Throw New ValidationException(Utils.GetDataValidationResource("SelectGroupRangeEndGreaterThanStart"))
            End If
            _propertyHistory.Add("EndingGroup", _endingGroup, Me)
            _endingGroup = value
            _wasModified = True
            OnPropertyChanged(EndingGroupEventArgs)
            OnPropertyChanged(WasModifiedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' When set, Validate asks for both ends of the range.
    ''' </summary>
    Public Property IsRequired() As Boolean
        Get
            Return _isRequired
        End Get
        Set(ByVal value As Boolean)
            _isRequired = value
            OnPropertyChanged(IsRequiredEventArgs)
        End Set
    End Property

    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' The site's groups whose numbers lie in the range; empty while either end is missing.
    ''' </summary>
    Public ReadOnly Property Groups() As List(Of Group)
        Get
            If _beginningGroup Is Nothing OrElse _endingGroup Is Nothing OrElse Site Is Nothing Then Return New List(Of Group)
            Return (From g As Group In Site.Groups
                    Where g.Number >= _beginningGroup.Number AndAlso g.Number <= _endingGroup.Number
                    Order By g.Number
                    Select g).ToList()
        End Get
    End Property

    ''' <summary>
    ''' The site the owner belongs to, found up its chain of parents.
    ''' </summary>
    Private ReadOnly Property Site() As Site
        Get
            Dim item As Object = _parent.Parent
            While item IsNot Nothing AndAlso TypeOf item Is Base AndAlso TypeOf item IsNot Site
                item = DirectCast(item, Base).Parent
            End While
            Return TryCast(item, Site)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' A required range needs both ends, the beginning at or below the end.
    ''' </summary>
    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim valid As Boolean = True

        If _isRequired Then
            If _beginningGroup Is Nothing Then
                validationErrors.Add(New ValvivioValidationError(Me, {"BeginningGroup"}, Utils.GetDataValidationResource("ProvideGroupRangeStartGroup")))
                valid = False
            End If
            If _endingGroup Is Nothing Then
                validationErrors.Add(New ValvivioValidationError(Me, {"EndingGroup"}, Utils.GetDataValidationResource("ProvideGroupRangeEndGroup")))
                valid = False
            End If
        End If

        If _beginningGroup IsNot Nothing AndAlso _endingGroup IsNot Nothing AndAlso _beginningGroup.Number > _endingGroup.Number Then
            validationErrors.Add(New ValvivioValidationError(Me, {"BeginningGroup", "EndingGroup"}, Utils.GetDataValidationResource("SelectGroupRangeStartLessThanEnd")))
            valid = False
        End If

        Return valid
    End Function

    ''' <summary>
    ''' Empties the range without checks.
    ''' </summary>
    Public Sub Clear()
        _beginningGroup = Nothing
        _endingGroup = Nothing
        _wasModified = True
    End Sub

    ''' <summary>
    ''' The owner is being deleted: the range is emptied, so the next save removes its links.
    ''' </summary>
    Friend Sub Delete()
        Clear()
    End Sub

    ''' <summary>
    ''' Replaces the owner's links in the database with one link per group of the range, inside
    ''' the transaction.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If Not _wasModified Then Return

        ClearLinksFromDatabase(transaction)

        _savedRows.Clear()
        For Each g As Group In Groups
            _savedRows.Add(CreateLink(g.ID))
        Next
        If _savedRows.Count > 0 Then SaveLinks(_savedRows.ToArray(), transaction)
    End Sub

    Friend Sub AcceptChanges()
        DAL.Common.AcceptChanges(_savedRows.ToArray())
        _savedRows.Clear()
        _originalBeginningGroup = _beginningGroup
        _originalEndingGroup = _endingGroup
        _propertyHistory.Clear()
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Returns the range to its ends as loaded and reloads the owner's links.
    ''' </summary>
    Public Sub RejectChanges()
        For Each row As DataRow In _savedRows
            DAL.Common.RejectChanges(row)
        Next
        _savedRows.Clear()
        _beginningGroup = _originalBeginningGroup
        _endingGroup = _originalEndingGroup
        _propertyHistory.Clear()
        _wasModified = False
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Reloads the range from the database; with keepChanges a modified range keeps its ends.
    ''' </summary>
    Friend Sub Refresh(ByVal keepChanges As Boolean)
        If keepChanges AndAlso _wasModified Then Return
        LoadRange()
        _wasModified = False
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' The owner's row was deleted elsewhere while edited and is saved again as new, so the
    ''' range is saved again too.
    ''' </summary>
    Friend Sub ModifiedRangeWasDeleted()
        _wasModified = True
    End Sub

    Public Sub RaisePropertyChangedEvents()
        OnPropertyChanged(BeginningGroupEventArgs)
        OnPropertyChanged(EndingGroupEventArgs)
        OnPropertyChanged(IsRequiredEventArgs)
        OnPropertyChanged(WasModifiedEventArgs)
    End Sub

    ''' <summary>
    ''' Example: "3 - Staff to 9 - Contractors".
    ''' </summary>
    Public Overrides Function ToString() As String
        If _beginningGroup Is Nothing OrElse _endingGroup Is Nothing Then Return String.Empty
        Return String.Format("{0} - {1}", _beginningGroup, _endingGroup)
    End Function

#End Region

#Region "Links"

    ''' <summary>
    ''' Takes the lowest and highest linked group as the ends of the range.
    ''' </summary>
    Private Sub LoadRange()
        Dim site As Site = Me.Site
        Dim linked As New List(Of Group)

        If site IsNot Nothing Then
            If TypeOf _parent Is AntiPassback Then
                linked.AddRange(DAL.JoinAntiPassbackGroups.GetAntiPassbackGroups(_parent.ID, site))
            ElseIf TypeOf _parent Is EPlexDoor Then
                linked.AddRange(DAL.JoinEPlexPresent3Groups.GetPresent3Groups(_parent.ID, site))
            ElseIf TypeOf _parent Is Present3 OrElse TypeOf _parent Is DualCustody Then
                linked.AddRange(DAL.JoinRangeGroups.GetGroups(_parent, _rangeType, site))
            End If
        End If

        _beginningGroup = linked.OrderBy(Function(g) g.Number).FirstOrDefault()
        _endingGroup = linked.OrderByDescending(Function(g) g.Number).FirstOrDefault()
        _originalBeginningGroup = _beginningGroup
        _originalEndingGroup = _endingGroup
    End Sub

    Private Sub ClearLinksFromDatabase(ByVal transaction As DbTransaction)
        If TypeOf _parent Is AntiPassback Then
            DAL.JoinAntiPassbackGroups.ClearOldRangeFromDatabase(_parent.ID, transaction)
            For Each g As Group In AllSiteGroups()
                DAL.JoinAntiPassbackGroups.RemoveRowFromMemory(_parent.ID, g.ID)
            Next
        ElseIf TypeOf _parent Is EPlexDoor Then
            DAL.JoinEPlexPresent3Groups.ClearOldRangeFromDatabase(_parent.ID, transaction)
            For Each g As Group In AllSiteGroups()
                DAL.JoinEPlexPresent3Groups.RemoveRowFromMemory(_parent.ID, g.ID)
            Next
        ElseIf TypeOf _parent Is Present3 OrElse TypeOf _parent Is DualCustody Then
            DAL.JoinRangeGroups.ClearOldRangeFromDatabase(_parent, _rangeType, transaction)
        End If
    End Sub

    Private Function CreateLink(ByVal groupID As Guid) As DataRow
        If TypeOf _parent Is AntiPassback Then Return DAL.JoinAntiPassbackGroups.Create(_parent.ID, groupID)
        If TypeOf _parent Is Present3 OrElse TypeOf _parent Is DualCustody Then Return DAL.JoinRangeGroups.Create(_parent, groupID, _rangeType)
        Return DAL.JoinEPlexPresent3Groups.Create(_parent.ID, groupID)
    End Function

    Private Sub SaveLinks(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        If TypeOf _parent Is AntiPassback Then
            DAL.JoinAntiPassbackGroups.Save(rows, transaction)
        ElseIf TypeOf _parent Is Present3 OrElse TypeOf _parent Is DualCustody Then
            DAL.JoinRangeGroups.Save(rows, transaction)
        Else
            DAL.JoinEPlexPresent3Groups.Save(rows, transaction)
        End If
    End Sub

    Private Function AllSiteGroups() As IEnumerable(Of Group)
        If Site Is Nothing Then Return Enumerable.Empty(Of Group)()
        Return Site.Groups.ToList()
    End Function

#End Region

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

#End Region

End Class
