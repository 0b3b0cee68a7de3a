Imports System
Imports System.Threading
Imports Valtatia.Logging

Public Class OrderSyncDaemon

    Private m_tmTasks As clsTaskManager
    Private m_mStartupMutex As Mutex
    Private m_tStartupTimer As System.Threading.Timer

#Region "Startup & shutdown"

    Public Sub OnStart()
        ' Any exception from TryStart lands in the Catch below, which starts a timer that first
        ' fires after one minute and then every minute.
        Try
            'Try & start immediately
            Log.LogInfo("Attempting immediate start of service tasks")

            m_mStartupMutex = New Mutex()
            ' A zero timeout means no waiting: if a start attempt already holds the mutex, this
            ' call skips it rather than queueing a second one.
            If m_mStartupMutex.WaitOne(0) Then
                Try
                    TryStart()
                Finally
                    m_mStartupMutex.ReleaseMutex()
                End Try
            End If
        Catch
            'Probably error connecting to the database
            Log.LogWarning("Error starting service tasks. Database may not be contactable yet. Service will retry periodically before starting tasks.")

            'Setup a timer and try again
            m_tStartupTimer = New System.Threading.Timer(AddressOf StartupTimerElapsed, Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))
        End Try
    End Sub

    Public Sub OnStop()
        Log.LogInfo("Stopping daemon")

        'Dispose our task manager
        If m_tmTasks IsNot Nothing Then
            ' The tasks are cleared before the reference is dropped.
            m_tmTasks.ClearTasks()
            m_tmTasks = Nothing
        End If

        'Dispose of the startup mutex
        If m_mStartupMutex IsNot Nothing Then
            m_mStartupMutex.Dispose()
            m_mStartupMutex = Nothing
        End If

        'Dispose of the startup timer
        If m_tStartupTimer IsNot Nothing Then
            m_tStartupTimer.Dispose()
            m_tStartupTimer = Nothing
        End If

        Log.LogInfo("Daemon stopped")
    End Sub

    Private Sub StartupTimerElapsed()
        ' A tick that finds the mutex held returns at once, so a slow attempt is never run
        ' alongside another.
        If m_mStartupMutex.WaitOne(0) Then
            Try
                ' If this throws, the timer disposal below is skipped and the timer keeps
                ' retrying.
                TryStart()

                'We were successful, so disposing it will have no effect
                m_tStartupTimer.Dispose()
                m_tStartupTimer = Nothing
            Catch
                'Still can't connect - ignore
            Finally
                m_mStartupMutex.ReleaseMutex()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' CheckDatabase sits outside the inner Try, so if it fails no task manager has been created
    ''' yet.
    ''' </summary>
    Private Sub TryStart()
        'Check and update database if necessary
        DatabaseUpgrade.CheckDatabase()

        ' On failure the partly built manager is cleared and reset to Nothing before rethrowing,
        ' so no half-started tasks remain.
        Try
            'Create our tasks
            m_tmTasks = New clsTaskManager

            ' Each task is added to the manager before its scheduler is enabled.
            For Each tTask As clsTaskBase In clsTaskBase.CreateTasks()
                'Add it to the task manager
                m_tmTasks.AddTask(tTask)

                'Begin enabling the scheduler
                tTask.ScheduleEnabled = True
            Next

            Log.LogInfo("Daemon started")
        Catch
            'Something went wrong: dispose of the task manager and pass the exception back to the service
            If m_tmTasks IsNot Nothing Then
                m_tmTasks.ClearTasks()
                m_tmTasks = Nothing
            End If

            Throw
        End Try
    End Sub

#End Region
End Class
