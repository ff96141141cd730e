Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' The schedule tab of a door group: one ScheduleAssignmentViewModel for each schedule of the
''' door group's site, ticked when the door group follows it. DoorGroupSetup keeps DoorGroup set
''' to the door group it shows.
''' </summary>
Friend Class DoorGroupScheduleAssignmentViewModel
    Inherits ViewModelBase

    Private _doorGroup As DoorGroup
    Private ReadOnly _assignments As New ObservableCollection(Of ScheduleAssignmentViewModel)

    Private Shared DoorGroupPropertyChangedEventArgs As New PropertyChangedEventArgs("DoorGroup")
    Private Shared HasAssignmentsPropertyChangedEventArgs As New PropertyChangedEventArgs("HasAssignments")

    Public Property DoorGroup As DoorGroup
        Get
            Return _doorGroup
        End Get
        Set(value As DoorGroup)
            _doorGroup = value
            _assignments.Clear()
            If _doorGroup IsNot Nothing AndAlso _doorGroup.Parent IsNot Nothing AndAlso _doorGroup.Parent.TimeZones IsNot Nothing Then
                For Each settings In _doorGroup.Parent.TimeZones
                    _assignments.Add(New ScheduleAssignmentViewModel(_doorGroup, settings.TimeZone))
                Next
            End If
            RaisePropertyChangedEvent(Me, DoorGroupPropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, HasAssignmentsPropertyChangedEventArgs)
        End Set
    End Property

    Public ReadOnly Property Assignments As ObservableCollection(Of ScheduleAssignmentViewModel)
        Get
            Return _assignments
        End Get
    End Property

    ''' <summary>
    ''' The schedule tab shows only while the door group's site has schedules to assign.
    ''' </summary>
    Public ReadOnly Property HasAssignments As Boolean
        Get
            Return _assignments.Count > 0
        End Get
    End Property

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

End Class
