' Presents one door group and time zone pair as a single on/off assignment that a bound control
' can toggle. Reading IsAssigned searches the group's schedules for one matching the time zone.
' Setting IsAssigned creates or removes that schedule and shows any error in a message box.
' Refresh lets outside code re-notify bindings after the schedules change elsewhere.
Imports System.ComponentModel
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView
Imports System.ComponentModel.DataAnnotations
Friend Class ScheduleAssignmentViewModel
    Inherits ViewModelBase
    ''' <summary>
    ''' Set only in the constructor, so each instance stays tied to one pair.
    ''' </summary>
    Private _timeZone As TimeZone
    Private _doorGroup As DoorGroup
    Private _doorGroupSch As DoorGroupSchedule
#Region "Event Args"
    ''' <summary>
    ''' Shared instances are reused for every notification instead of being allocated on each raise.
    ''' </summary>
    Private Shared DoorGroupSchEventArgs As New PropertyChangedEventArgs("DoorGroupSch")
    Private Shared IsAssignedEventArgs As New PropertyChangedEventArgs("IsAssigned")

#End Region

#Region "Properties"
    Public ReadOnly Property AssignedTimeZone As TimeZone
        Get
            Return _timeZone
        End Get
    End Property

    Public ReadOnly Property DoorGroupSch As DoorGroupSchedule
        Get
            ' Searched fresh on each read, so it tracks the live collection and returns Nothing
            ' when no schedule matches.
            Return DoorGroup.Schedules.FirstOrDefault(Function(t) t.TimeZone = AssignedTimeZone)
        End Get

    End Property
    Public ReadOnly Property DoorGroup As DoorGroup
        Get
            Return _doorGroup

        End Get
      
    End Property
    Public Property IsAssigned As Boolean
        Get
            If DoorGroup Is Nothing OrElse AssignedTimeZone Is Nothing Then Return False
            Dim sched As DoorGroupSchedule = DoorGroup.Schedules.FirstOrDefault(Function(t) t.TimeZone = AssignedTimeZone)
            If sched Is Nothing Then
                Return False
            End If
            Return True
        End Get
        Set(value As Boolean)

            ' Leaving here skips the notifications below.
            If DoorGroup Is Nothing OrElse AssignedTimeZone Is Nothing Then Exit Property
            Try
                If value Then
                    Dim sched As DoorGroupSchedule = DoorGroup.Schedules.FirstOrDefault(Function(t) t.TimeZone = AssignedTimeZone)
                    If sched IsNot Nothing Then
                        ' The schedule already exists, so Create is skipped and no duplicate is
                        ' added.
                        Exit Try
                    End If
                    ' Create can throw a ValidationException, which is shown under the
                    ' "Overlapping" title resource, or an ArgumentOutOfRangeException.
                    DoorGroup.Schedules.Create(AssignedTimeZone, False)
                Else
                    If DoorGroupSch IsNot Nothing Then
                        DoorGroup.Schedules.Remove(DoorGroupSch)

                    End If
                End If

            Catch ve As ValidationException
                MessageBox.Show(String.Format("{0}: {1}", AssignedTimeZone.Name, ve.Message), CStr(ResourceTools.LocalizationExtension.GetResource("Overlapping", Nothing)), MessageBoxButton.OK, MessageBoxImage.Information)
            Catch aoore As ArgumentOutOfRangeException
                MessageBox.Show(String.Format("{0}: {1}", AssignedTimeZone.Name, aoore.Message), CStr(ResourceTools.LocalizationExtension.GetResource("ErrorPrompt", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("ErrorAssigningSchedule", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("ErrorPrompt", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

            ' Raised whether or not the change succeeded, so a bound check box re-reads the real
            ' state and reverts after a failed create.
            RaisePropertyChangedEvent(Me, IsAssignedEventArgs)
            RaisePropertyChangedEvent(Me, DoorGroupSchEventArgs)
        End Set
    End Property
#End Region
    Sub New(ByVal DG As DoorGroup, ByVal tz As TimeZone)
        _doorGroup = DG
        _timeZone = tz
    End Sub
    ''' <summary>
    ''' Always returns True.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Dim ret As Boolean = True


        Return ret
    End Function
    Public Sub Refresh()
        RaisePropertyChangedEvent(Me, DoorGroupSchEventArgs)
        RaisePropertyChangedEvent(Me, IsAssignedEventArgs)
    End Sub
End Class
