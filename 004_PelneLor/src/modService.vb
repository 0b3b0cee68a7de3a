Imports System.Threading

''' <summary>
''' The names the service class calls: the task daemon's start and stop, and the import times.
''' </summary>
Public Module modService

    Private ReadOnly m_osdDaemon As New OrderSyncDaemon

    ''' <summary>
    ''' Checks the databases and starts the scheduled tasks, retrying each minute while the
    ''' databases can't be reached.
    ''' </summary>
    Public Sub Start()
        m_osdDaemon.OnStart()
    End Sub

    Public Sub Stopping()
        m_osdDaemon.OnStop()
    End Sub

    ''' <summary>
    ''' True when dtWhen falls in the minute of one of the times (HH:mm).
    ''' </summary>
    Public Function IsWithIn(ByVal lstTimes As IEnumerable(Of String), ByVal dtWhen As DateTime) As Boolean
        Return lstTimes.Any(Function(strTime) TimeSpan.Parse(strTime) = New TimeSpan(dtWhen.Hour, dtWhen.Minute, 0))
    End Function

    ''' <summary>
    ''' Milliseconds from now to the next of the times (HH:mm); Timeout.Infinite when there is none.
    ''' </summary>
    Public Function GetCountdown(ByVal lstTimes As IEnumerable(Of String)) As Long
        Dim dtNext As DateTime? = New clsSchedule(lstTimes.Select(Function(strTime) TimeSpan.Parse(strTime)).ToArray()).GetNextRun(DateTime.Now)
        Return If(dtNext.HasValue, CLng((dtNext.Value - DateTime.Now).TotalMilliseconds), Timeout.Infinite)
    End Function

End Module
