Imports Valvivio.Enums
Imports Valvivio.HelperClasses

''' <summary>
''' The scheduled tasks of the installation (ApplicationSettings.ScheduledTasks). A created task is
''' written by its own Save; a removed one is deleted from the database at once. The list follows
''' the ScheduledTask table through the DAL's added and removed events.
''' </summary>
Public Class ScheduledTaskList
    Inherits MTObservableCollection(Of ScheduledTask)

    Protected Friend Sub New()
        MyBase.New(DAL.ScheduledTask.GetScheduledTasks())
        AddHandler DAL.ScheduledTask.TaskAdded, AddressOf TaskAddedHandler
        AddHandler DAL.ScheduledTask.TaskRemoved, AddressOf TaskRemovedHandler
    End Sub

    ''' <summary>
    ''' A new task of the given type, listed at once and written by its Save. Needs the Master
    ''' role.
    ''' </summary>
    Public Function Create(ByVal type As ScheduleType) As ScheduledTask
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Master") Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Dim task As New ScheduledTask(type)
        MyBase.InsertItem(Items.Count, task)
        Return task
    End Function

    ''' <summary>
    ''' Needs the Master role. A task never saved just leaves the list; a saved one is deleted
    ''' from the database at once.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Master") Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Dim task As ScheduledTask = Items(index)
        If task.IsNew Then
            task.RejectChanges()
        Else
            task.Delete()
            Try
                task.Save()
            Catch
                task.RejectChanges()
                Throw
            End Try
        End If
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' Reloads the tasks. Without keepChanges, unsaved tasks leave the list and edits are undone
    ''' first.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If Not keepChanges Then
            For Each task As ScheduledTask In Items.ToArray
                If task.IsNew Then
                    task.RejectChanges()
                    MyBase.RemoveItem(Items.IndexOf(task))
                Else
                    task.RejectChanges()
                End If
            Next
        End If

        Dim maxRowVersion As Long = DAL.ScheduledTask.GetMaxRowVersion()
        DAL.ScheduledTask.Populate(keepChanges)
        For Each task As ScheduledTask In Items.ToArray
            task.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Private Sub TaskAddedHandler(ByVal row As DataRow)
        If Items.Any(Function(t) Object.Equals(t.ID, row("ID"))) Then Exit Sub
        MyBase.InsertItem(Items.Count, New ScheduledTask(row))
    End Sub

    Private Sub TaskRemovedHandler(ByVal id As Guid)
        Dim task As ScheduledTask = Items.FirstOrDefault(Function(t) t.ID = id)
        If task IsNot Nothing Then MyBase.RemoveItem(Items.IndexOf(task))
    End Sub

End Class
