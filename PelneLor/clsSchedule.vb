''' <summary>
''' When a scheduled task runs next: every N minutes, every TimeSpan, once a day, or at a list of
''' times of day.
''' </summary>
Public Class clsSchedule

    Public Enum enuIntervals
        Daily
    End Enum

    Private ReadOnly m_tsInterval As TimeSpan
    Private ReadOnly m_tsTimes As TimeSpan()

    Public Sub New(ByVal intMinutes As Integer)
        Me.New(TimeSpan.FromMinutes(intMinutes))
    End Sub

    Public Sub New(ByVal tsInterval As TimeSpan)
        m_tsInterval = tsInterval
    End Sub

    Public Sub New(ByVal enuInterval As enuIntervals)
        Me.New(TimeSpan.FromDays(1))
    End Sub

    Public Sub New(ByVal tsTimes As TimeSpan())
        m_tsTimes = tsTimes
    End Sub

    ''' <summary>
    ''' The first run after dtFrom; Nothing for an empty list of times.
    ''' </summary>
    Public Function GetNextRun(ByVal dtFrom As DateTime) As DateTime?
        If m_tsTimes Is Nothing Then Return dtFrom.Add(m_tsInterval)

        Dim dtNext As DateTime? = Nothing
        For Each tsTime In m_tsTimes
            Dim dtRun As DateTime = dtFrom.Date.Add(tsTime)
            If dtRun <= dtFrom Then dtRun = dtRun.AddDays(1)
            If Not dtNext.HasValue OrElse dtRun < dtNext.Value Then dtNext = dtRun
        Next
        Return dtNext
    End Function

End Class
