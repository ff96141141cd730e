Imports System.Data.Common

''' <summary>
''' A time zone assigned to an E-Plex door group: the doors of the group follow its schedule. The
''' row (DoorGroupSchedules) is keyed by door group and time zone, so two assignments are equal
''' when they link the same pair.
''' </summary>
Public Class DoorGroupSchedule
    Inherits UniqueBase
    Implements IEquatable(Of DoorGroupSchedule)

#Region "Fields"

    ''' <summary>
    ''' The key, cached so that Equals and GetHashCode work on a deleted row too.
    ''' </summary>
    Private ReadOnly _doorGroupID As Guid
    Private ReadOnly _timeZoneID As Guid
    Private _timeZone As TimeZone

    Protected Shared ReadOnly TimeZoneEventArgs As New ComponentModel.PropertyChangedEventArgs("TimeZone")
    Protected Shared ReadOnly PassageModeEventArgs As New ComponentModel.PropertyChangedEventArgs("PassageMode")

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow, ByVal doorGroup As DoorGroup)
        MyBase.New(row, doorGroup)
        Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        _doorGroupID = CType(row("DoorGroup_ID", version), Guid)
        _timeZoneID = CType(row("TimeZone_ID", version), Guid)
    End Sub

    ''' <summary>
    ''' A new assignment of timeZone to the door group, with the default modes.
    ''' </summary>
    Protected Friend Sub New(ByVal doorGroup As DoorGroup, ByVal timeZone As TimeZone)
        Me.New(DAL.DoorGroupSchedule.Create(doorGroup.ID, timeZone.ID), doorGroup)
        _timeZone = timeZone
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The assigned time zone, from the application's list.
    ''' </summary>
    Public ReadOnly Property TimeZone() As TimeZone
        Get
            If _timeZone Is Nothing Then _timeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Equals(x.ID, _timeZoneID))
            Return _timeZone
        End Get
    End Property

    Public ReadOnly Property DoorGroup() As DoorGroup
        Get
            Return DirectCast(Parent, DoorGroup)
        End Get
    End Property

    ''' <summary>
    ''' How the group's doors pass while the time zone is on (None for a new assignment).
    ''' </summary>
    Public Property PassageMode() As Enums.PassageMode
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("PassageMode")) Then Return Enums.PassageMode.None
            Return CType(CInt(_row("PassageMode")), Enums.PassageMode)
        End Get
        Set(ByVal value As Enums.PassageMode)
            _propertyHistory.Add("PassageMode", PassageMode, Me, False, "", True, Nothing)
            _row("PassageMode") = value
            OnPropertyChanged(PassageModeEventArgs)
        End Set
    End Property

#End Region

#Region "Methods"

    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.DoorGroupSchedule.Add(_row)
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.DoorGroupSchedule.Save(_row, transaction)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.DoorGroupSchedule.Delete(_row)
    End Sub

    Friend Overrides Sub AcceptChanges()
        DAL.DoorGroupSchedule.AcceptChanges(_row)
        _propertyHistory.Clear()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        _timeZone = Nothing
        OnPropertyChanged(TimeZoneEventArgs)
        OnPropertyChanged(PassageModeEventArgs)
    End Sub

    Public Overrides Function ToString() As String
        Return If(TimeZone Is Nothing, String.Empty, TimeZone.Name)
    End Function

#End Region

#Region "Equality"

    Public Overloads Function Equals(ByVal other As DoorGroupSchedule) As Boolean Implements IEquatable(Of DoorGroupSchedule).Equals
        Return other IsNot Nothing AndAlso _doorGroupID = other._doorGroupID AndAlso _timeZoneID = other._timeZoneID
    End Function

    Public Overrides Function Equals(ByVal other As Base) As Boolean
        Return Equals(TryCast(other, DoorGroupSchedule))
    End Function

    ''' <summary>
    ''' The row has no ID of its own, so no Guid identifies it.
    ''' </summary>
    Public Overrides Function Equals(ByVal other As Guid) As Boolean
        Return False
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, DoorGroupSchedule))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _doorGroupID.GetHashCode() Xor _timeZoneID.GetHashCode()
    End Function

#End Region

End Class
