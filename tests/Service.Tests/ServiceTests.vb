Imports System.Threading
Imports PelneLor
Imports Valtatia.Logging
Imports Xunit

Public Class ServiceTests

    <Fact>
    Public Sub ScheduleGivesTheNextRun()
        Dim dtFrom As New DateTime(2026, 3, 2, 7, 0, 0)
        Assert.Equal(dtFrom.AddMinutes(5), New clsSchedule(5).GetNextRun(dtFrom).Value)
        Assert.Equal(dtFrom.AddHours(3), New clsSchedule(New TimeSpan(3, 0, 0)).GetNextRun(dtFrom).Value)
        Assert.Equal(dtFrom.AddDays(1), New clsSchedule(clsSchedule.enuIntervals.Daily).GetNextRun(dtFrom).Value)

        Dim schTimes As New clsSchedule({New TimeSpan(18, 0, 0), New TimeSpan(6, 0, 0)})
        Assert.Equal(New DateTime(2026, 3, 2, 18, 0, 0), schTimes.GetNextRun(dtFrom).Value)
        Assert.Equal(New DateTime(2026, 3, 3, 6, 0, 0), schTimes.GetNextRun(New DateTime(2026, 3, 2, 18, 0, 0)).Value)
        Assert.Null(New clsSchedule(New TimeSpan() {}).GetNextRun(dtFrom))
    End Sub

    <Fact>
    Public Sub ImportTimesWindowAndCountdown()
        Assert.True(IsWithIn({"06:30"}, New DateTime(2026, 3, 2, 6, 30, 45)))
        Assert.False(IsWithIn({"06:30"}, New DateTime(2026, 3, 2, 6, 31, 0)))
        Assert.Equal(CLng(Timeout.Infinite), GetCountdown(New String() {}))

        Dim lngCountdown = GetCountdown({DateTime.Now.AddMinutes(2).ToString("HH:mm")})
        Assert.InRange(lngCountdown, 60000L, 120000L)
    End Sub

    Private Class RecordingTask
        Inherits clsTaskBase

        Public ReadOnly Runs As New List(Of String)

        Public Sub New(Optional schSchedule As clsSchedule = Nothing)
            MyBase.New("Test", "Recording", schSchedule)
        End Sub

        Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
            Return New List(Of SupplierEntry) From {
                New SMSOrderImportSupplier With {.Name = "fails", .Enable = True},
                New SMSOrderImportSupplier With {.Name = "off", .Enable = False},
                New SMSOrderImportSupplier With {.Name = "on", .Enable = True}}
        End Function

        Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
            Return DirectCast(seSupplier, SMSOrderImportSupplier).Enable
        End Function

        Protected Overrides Sub TaskProc(seSupplier As SupplierEntry, blnIsManualRun As Boolean)
            SyncLock Runs
                Runs.Add(seSupplier.Name)
            End SyncLock
            If seSupplier.Name = "fails" Then Throw New InvalidOperationException("supplier failed")
        End Sub
    End Class

    <Fact>
    Public Sub TaskRunsOnlyForEnabledSuppliersAndPastAFailingOne()
        Dim tTask As New RecordingTask
        tTask.RunAsync(True).Wait()
        Assert.Equal({"fails", "on"}, tTask.Runs)
    End Sub

    <Fact>
    Public Sub EnabledScheduleRunsTheTaskUntilDisabled()
        Dim tTask As New RecordingTask(New clsSchedule(TimeSpan.FromMilliseconds(50)))
        tTask.ScheduleEnabled = True
        Dim swWait = Stopwatch.StartNew()
        While tTask.Runs.Count < 4 AndAlso swWait.ElapsedMilliseconds < 5000
            Thread.Sleep(20)
        End While
        tTask.ScheduleEnabled = False
        Thread.Sleep(200)
        Dim intRuns = tTask.Runs.Count
        Thread.Sleep(300)

        Assert.True(intRuns >= 4)
        Assert.Equal(intRuns, tTask.Runs.Count)
    End Sub

    Private Class StartedListener
        Implements ILogListener

        Public ReadOnly Started As New ManualResetEventSlim

        Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
            Get
                Return LogLevel.DEBUG
            End Get
        End Property

        Public Sub WriteLog(leEntry As LogEntry) Implements ILogListener.WriteLog
            If leEntry.Text = "Daemon started" Then Started.Set()
        End Sub
    End Class

    ''' <summary>
    ''' A start that fails (here a report time that does not parse, so the tasks cannot be made) is
    ''' retried each minute until it succeeds.
    ''' </summary>
    <Fact>
    Public Sub DaemonRetriesAFailedStartEachMinute()
        Dim slStarted As New StartedListener
        Log.AddListener(slStarted)
        Settings = New clsSettings
        Settings.SpotlessOrdersReportTimes.Add("not a time")

        Dim osdDaemon As New OrderSyncDaemon
        Try
            osdDaemon.OnStart()
            Assert.False(slStarted.Started.IsSet)

            Settings.SpotlessOrdersReportTimes(0) = "06:00"
            Assert.True(slStarted.Started.Wait(TimeSpan.FromSeconds(75)))
        Finally
            osdDaemon.OnStop()
        End Try
    End Sub

End Class
