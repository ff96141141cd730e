Imports System.Runtime.Serialization

''' <summary>
''' The time zone in which a group has access to a floor of an elevator bank of the site.
''' </summary>
<DataContract()> _
Public Class ElevatorGroupAccessLevel
    Inherits GroupAccessLevel
    Implements IEquatable(Of ElevatorGroupAccessLevel)

#Region "Fields"

    ''' <summary>
    ''' The key, cached so that Equals and GetHashCode work on a deleted row too.
    ''' </summary>
    Private ReadOnly _floorID As Guid
    Private ReadOnly _groupID As Guid
    Private _floor As Floor

#End Region

#Region "Properties"

    ''' <summary>
    ''' The floor, found among the floors of the site's banks.
    ''' </summary>
    <DataMember(Name:="Floor")> _
    Public ReadOnly Property Floor() As Floor
        Get
            If _floor Is Nothing Then
                _floor = (From b As Bank In CType(Parent, Site).Banks, f As Floor In b.Floors
                          Where Object.Equals(f.ID, _floorID) Select f).FirstOrDefault()
            End If
            Return _floor
        End Get
    End Property

    Friend ReadOnly Property FloorID() As Guid
        Get
            Return _floorID
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
        Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        _floorID = CType(row("Floor_ID", version), Guid)
        _groupID = CType(row("Group_ID", version), Guid)
    End Sub

    ''' <summary>
    ''' A new level of the group at the floor, in the site's default time zone.
    ''' </summary>
    Protected Friend Sub New(ByVal floor As Floor, ByVal group As Group, ByVal parent As Site)
        MyBase.New(DAL.ElevatorGroupAccessLevel.Create(), parent)
        _row("Site_ID") = parent.ID
        _row("Floor_ID") = floor.ID
        _floor = floor
        Me.Group = group
        Me.TimeZone = parent.DefaultTimeZone
        _floorID = floor.ID
        _groupID = group.ID
    End Sub

#End Region

#Region "Equality"

    Public Overloads Function Equals(ByVal other As ElevatorGroupAccessLevel) As Boolean Implements IEquatable(Of ElevatorGroupAccessLevel).Equals
        Return other IsNot Nothing AndAlso _floorID = other._floorID AndAlso _groupID = other._groupID
    End Function

    Public Overrides Function Equals(ByVal other As Base) As Boolean
        Return Equals(TryCast(other, ElevatorGroupAccessLevel))
    End Function

    ''' <summary>
    ''' A level is identified by its floor and group, so no single Guid matches it.
    ''' </summary>
    Public Overrides Function Equals(ByVal other As Guid) As Boolean
        Return False
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, ElevatorGroupAccessLevel))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _floorID.GetHashCode() Xor _groupID.GetHashCode()
    End Function

#End Region

End Class
