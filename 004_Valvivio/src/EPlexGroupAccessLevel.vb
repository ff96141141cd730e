Imports System.Runtime.Serialization

''' <summary>
''' The time zone in which a group has access through an E-Plex door of the site.
''' </summary>
<DataContract()> _
Public Class EPlexGroupAccessLevel
    Inherits GroupAccessLevel
    Implements IEquatable(Of EPlexGroupAccessLevel)

#Region "Fields"

    ''' <summary>
    ''' The key, cached so that Equals and GetHashCode work on a deleted row too.
    ''' </summary>
    Private ReadOnly _ePlexDoorID As Guid
    Private ReadOnly _groupID As Guid
    Private _ePlexDoor As EPlexDoor

#End Region

#Region "Properties"

    ''' <summary>
    ''' The door, found among the doors of the site's door groups.
    ''' </summary>
    <DataMember(Name:="EPlexDoor")> _
    Public ReadOnly Property EPlexDoor() As EPlexDoor
        Get
            If _ePlexDoor Is Nothing Then
                _ePlexDoor = (From dg As DoorGroup In CType(Parent, Site).DoorGroups, d As EPlexDoor In dg.AssignedDoors
                              Where Object.Equals(d.ID, _ePlexDoorID) Select d).FirstOrDefault()
            End If
            Return _ePlexDoor
        End Get
    End Property

    Friend ReadOnly Property EPlexDoorID() As Guid
        Get
            Return _ePlexDoorID
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
        Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        _ePlexDoorID = CType(row("EPlexDoor_ID", version), Guid)
        _groupID = CType(row("Group_ID", version), Guid)
    End Sub

    ''' <summary>
    ''' A new level of the group at the door: no access when the site's default is no access,
    ''' otherwise the Always time zone, the E-Plex form of all-day access.
    ''' </summary>
    Protected Friend Sub New(ByVal door As EPlexDoor, ByVal group As Group, ByVal parent As Site)
        MyBase.New(DAL.EPlexGroupAccessLevel.Create(), parent)
        _row("Site_ID") = parent.ID
        _row("EPlexDoor_ID") = door.ID
        _ePlexDoor = door
        Me.Group = group
        Me.TimeZone = If(parent.DefaultTimeZone = TimeZone.NotApplicable, TimeZone.NotApplicable, TimeZone.Always)
        _ePlexDoorID = door.ID
        _groupID = group.ID
    End Sub

#End Region

#Region "Equality"

    Public Overloads Function Equals(ByVal other As EPlexGroupAccessLevel) As Boolean Implements IEquatable(Of EPlexGroupAccessLevel).Equals
        Return other IsNot Nothing AndAlso _ePlexDoorID = other._ePlexDoorID AndAlso _groupID = other._groupID
    End Function

    Public Overrides Function Equals(ByVal other As Base) As Boolean
        Return Equals(TryCast(other, EPlexGroupAccessLevel))
    End Function

    ''' <summary>
    ''' A level is identified by its door and group, so no single Guid matches it.
    ''' </summary>
    Public Overrides Function Equals(ByVal other As Guid) As Boolean
        Return False
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, EPlexGroupAccessLevel))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _ePlexDoorID.GetHashCode() Xor _groupID.GetHashCode()
    End Function

#End Region

End Class
