''' <summary>
''' Holds the service's scheduled tasks.
''' </summary>
Public Class clsTaskManager

    Public ReadOnly Property Tasks As New List(Of clsTaskBase)

    Public Sub AddTask(ByVal tTask As clsTaskBase)
        Tasks.Add(tTask)
    End Sub

    ''' <summary>
    ''' Stops every task's schedule and forgets the tasks.
    ''' </summary>
    Public Sub ClearTasks()
        For Each tTask In Tasks
            tTask.ScheduleEnabled = False
        Next
        Tasks.Clear()
    End Sub

End Class
