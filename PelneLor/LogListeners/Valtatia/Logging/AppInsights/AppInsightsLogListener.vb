' Forwards log entries to Application Insights on a background thread, so WriteLog only splits and
' queues text while the telemetry calls run elsewhere. WriteLog splits an entry's text into lines
' and queues one LogLine per line under a lock on the queue, then signals an event. The submit
' thread wakes, drains the whole queue under the same lock, and sends each line outside the lock
' as exception or trace telemetry. Those sends go through the TelemetryClient held by the shared
' AppInsightsTraceTelemetry singleton, which only the settings constructor initialises. Dispose
' signals the exit event and blocks until the thread reports it has finished before releasing the
' wait handles.
Imports System.Threading
Imports Valtatia.Logging.LogLevel
Imports Microsoft.ApplicationInsights.DataContracts
Imports Valtatia.Logging

Namespace LogListeners.Valtatia.Logging.AppInsights
    Public Class AppInsightsLogListener
        Implements ILogListener, IDisposable

        ''' <summary>
        ''' One queued output line; severity is converted once at construction, and a Nothing
        ''' property dictionary becomes an empty one so SubmitLogs can iterate without a null check.
        ''' </summary>
        Private Class LogLine
            Private m_severityLevel As SeverityLevel
            Public Property Text As String
            Public Property Ex As Exception
            Public Property AppInsightCustomProperties As Dictionary(Of String, String)

            Public Sub New(intLevel As Integer, strText As String, objEx As Exception, dicAppInsightCustomProperties As Dictionary(Of String, String))
                SetSeverityLevel(intLevel)
                Text = strText
                Me.Ex = objEx
                Me.AppInsightCustomProperties = If(dicAppInsightCustomProperties, New Dictionary(Of String, String)())
            End Sub

            Public Property LogSeverityLevel As SeverityLevel
                Get
                    Return m_severityLevel
                End Get

                Private Set
                    m_severityLevel = value
                End Set
            End Property

            ''' <summary>
            ''' Each of the five handled LogLevel members maps to one SeverityLevel, e.g.
            ''' lvFrffDebug gives Verbose. Any other integer throws ArgumentException from the
            ''' constructor, so in WriteLog the first line fails and nothing from that entry is
            ''' queued or signalled.
            ''' </summary>
            Private Sub SetSeverityLevel(intLevel As Integer)
                Dim valtatiaLogLevel As LogLevel = CType(intLevel, LogLevel)

                Select Case valtatiaLogLevel
                    Case LogLevel.lvFrffDebug
                        LogSeverityLevel = SeverityLevel.Verbose
                    Case LogLevel.lvFrffInfo
                        LogSeverityLevel = SeverityLevel.Information
                    Case LogLevel.lvFrffWarning
                        LogSeverityLevel = SeverityLevel.Warning
                    Case LogLevel.lvFrffError
                        LogSeverityLevel = SeverityLevel.Error
                    Case LogLevel.lvFrffCritical
                        LogSeverityLevel = SeverityLevel.Critical
                    Case Else
                        Throw New ArgumentException($"The enum member {valtatiaLogLevel} was not found in the LogLevel enum")
                End Select
            End Sub

        End Class

        ''' <summary>
        ''' Shared between WriteLog callers and the submit thread; every access happens inside
        ''' SyncLock on this queue object.
        ''' </summary>
        Private m_qLogQueue As New Queue(Of LogLine)
        Private _minLogLevel As LogLevel

        Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
            Get
                Return _minLogLevel
            End Get
        End Property

        Public Sub New()
            Me.New(lvFrffInfo)
        End Sub

        ''' <summary>
        ''' Auto-reset, so several WriteLog calls before the thread wakes collapse into one wake,
        ''' which is enough because each wake drains everything queued.
        ''' </summary>
        Private m_areEntryWaiting As AutoResetEvent
        Private m_mreExitThread As ManualResetEvent
        Private m_mreThreadExited As ManualResetEvent
        Private m_tSubmitThread As Thread

        Public Sub New(llLevel As LogLevel)
            _minLogLevel = llLevel

            m_areEntryWaiting = New AutoResetEvent(False)
            m_mreExitThread = New ManualResetEvent(False)
            m_mreThreadExited = New ManualResetEvent(False)

            ' Runs from construction onwards; as a background thread it does not keep the process
            ' alive if Dispose is never called.
            m_tSubmitThread = New Thread(AddressOf SubmitThread)
            m_tSubmitThread.Name = "Log Submit Thread"
            m_tSubmitThread.IsBackground = True
            m_tSubmitThread.Start()
        End Sub

        Public Sub New(llLevel As LogLevel, clsSettings As clsSettings)
            Me.New(llLevel)
            ' The client lives in a shared singleton, so one Initialise call serves every listener
            ' instance, and a later call replaces the client for all of them.
            AppInsightsTraceTelemetry.Instance.Initialise(clsSettings)
        End Sub

        Public Sub WriteLog(leEntry As LogEntry) Implements ILogListener.WriteLog
            Dim lstLines As New List(Of String)

            ' Indent is 0 here, so lines are queued without a prefix.
            Call BuildLog(lstLines, leEntry.Text)

            SyncLock m_qLogQueue
                For Each strLogLine As String In lstLines
                    m_qLogQueue.Enqueue(New LogLine(leEntry.Level, strLogLine, leEntry.Exception, leEntry.CustomProperties))
                Next

                ' Set after enqueueing and still inside the lock, so by the time the thread can
                ' take the lock the new lines are already in the queue.
                m_areEntryWaiting.Set()
            End SyncLock
        End Sub

        Private Sub BuildLog(lstLines As List(Of String), strText As String)
            Call AddText(lstLines, 0, strText)
        End Sub

        Private Sub AddText(lstLines As List(Of String), intIndentSize As Integer, strText As String)
            ' Only the CRLF pair separates lines, and empty pieces are dropped: "a" & vbCrLf &
            ' vbCrLf & "b" gives "a" and "b", and a bare LF stays inside a line. Empty text or
            ' text made only of CRLFs yields no lines.
            Dim strParts As String() = strText.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

            For Each strPart As String In strParts
                Call lstLines.Add(New String(CChar(" "), intIndentSize) + strPart)
            Next
        End Sub

        ''' <summary>
        ''' The bare Catch swallows any exception from waiting or submitting and the outer loop
        ''' restarts the wait. A batch that failed part way is not retried, because lstLogs is
        ''' cleared on the next wake. Only index 1 ends the loop.
        ''' </summary>
        Private Sub SubmitThread()
            Dim index As Integer
            Dim lstLogs As New List(Of LogLine)()

            Do
                Try
                    Do
                        ' WaitAny returns the lowest signalled index, so if entries and exit are
                        ' both signalled, the queue is drained first. The manual-reset exit event
                        ' stays set and ends the loop on the next pass.
                        index = WaitHandle.WaitAny({m_areEntryWaiting, m_mreExitThread})

                        If index = 0 Then
                            ' Build the list of logs to submit.
                            SyncLock m_qLogQueue
                                ' The list is reused across wakes and cleared while the lock is
                                ' held.
                                lstLogs.Clear()

                                While m_qLogQueue.Count > 0
                                    lstLogs.Add(m_qLogQueue.Dequeue())
                                End While
                            End SyncLock

                            ' Submit the logs
                            SubmitLogs(lstLogs)
                        ElseIf index = 1 Then
                            ' Time to exit normally
                            Exit Do
                        End If
                    Loop
                Catch
                End Try
            Loop While index <> 1

            m_mreThreadExited.Set()
        End Sub

        Private Sub SubmitLogs(lstLogs As List(Of LogLine))
            For Each ll As LogLine In lstLogs
                ' Only Error or Critical lines that carry an exception become exception telemetry;
                ' a Warning with an exception goes out as a trace without the exception object.
                If (ll.LogSeverityLevel = SeverityLevel.Error OrElse
                    ll.LogSeverityLevel = SeverityLevel.Critical) AndAlso
                   ll.Ex IsNot Nothing Then
                    Dim et As ExceptionTelemetry = New ExceptionTelemetry With {
                        .SeverityLevel = ll.LogSeverityLevel,
                        .Exception = ll.Ex,
                        .Message = ll.Text
                    }

                    For Each prop In ll.AppInsightCustomProperties
                        et.Properties.Add(prop.Key, prop.Value)
                    Next

                    AppInsightsTraceTelemetry.Instance.AppInsightsLogger.TrackException(et)
                Else
                    ' With only Case Else, every remaining line takes this branch.
                    Select Case ll.LogSeverityLevel
                        Case Else
                            Dim tt As TraceTelemetry = New TraceTelemetry With {
                                .SeverityLevel = ll.LogSeverityLevel,
                                .Message = ll.Text
                            }
                            For Each prop In ll.AppInsightCustomProperties
                                tt.Properties.Add(prop.Key, prop.Value)
                            Next
                            AppInsightsTraceTelemetry.Instance.AppInsightsLogger.TrackTrace(tt)
                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' Precondition: WriteLog must not be called after Dispose, because the entry event is then
        ''' Nothing; lines queued after the final drain are not sent.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not m_blnDisposed Then
                If disposing Then
                    '-- Signal to our thread that it is time to exit 
                    '-- (but only if it is not already waiting to submit the report).
                    m_mreExitThread.Set()

                    '-- Wait for the submit thread to exit.
                    m_mreThreadExited.WaitOne()

                    '-- Release our resources.
                    m_mreExitThread.Dispose()
                    m_mreExitThread = Nothing

                    m_mreThreadExited.Dispose()
                    m_mreThreadExited = Nothing

                    m_areEntryWaiting.Dispose()
                    m_areEntryWaiting = Nothing
                End If

            End If
            m_blnDisposed = True
        End Sub


        ''' <summary>
        ''' Guards against a second Dispose disposing the handles twice.
        ''' </summary>
        Private m_blnDisposed As Boolean
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

    End Class

    ''' <summary>
    ''' Lazy singleton with ExecutionAndPublication, so the instance is created exactly once even
    ''' under concurrent first access; the client field is Shared and the last Initialise wins.
    ''' </summary>
    Friend NotInheritable Class AppInsightsTraceTelemetry
        Private Shared m_traceTelemetry As Microsoft.ApplicationInsights.TelemetryClient
        Private Shared ReadOnly m_ttInstance As New Lazy(Of AppInsightsTraceTelemetry)(Function() New AppInsightsTraceTelemetry(), Threading.LazyThreadSafetyMode.ExecutionAndPublication)

        Public Shared ReadOnly Property Instance As AppInsightsTraceTelemetry
            Get
                Return m_ttInstance.Value
            End Get
        End Property

        Private Sub New()
        End Sub

        Public Sub Initialise(clsSettings As clsSettings)
            ' Both branches build a default configuration and differ only in which settings
            ' connection string they use, chosen by EnvironmentHelper.IsDebug.
            If EnvironmentHelper.IsDebug Then
                Dim telemetryConfiguration As Microsoft.ApplicationInsights.Extensibility.TelemetryConfiguration = Microsoft.ApplicationInsights.Extensibility.TelemetryConfiguration.CreateDefault

                telemetryConfiguration.ConnectionString = clsSettings.AppInsightsConnectionStringDev
                m_traceTelemetry = New Microsoft.ApplicationInsights.TelemetryClient(telemetryConfiguration)
            Else
                Dim telemetryConfiguration As Microsoft.ApplicationInsights.Extensibility.TelemetryConfiguration = Microsoft.ApplicationInsights.Extensibility.TelemetryConfiguration.CreateDefault

                telemetryConfiguration.ConnectionString = clsSettings.AppInsightsConnectionStringProd
                m_traceTelemetry = New Microsoft.ApplicationInsights.TelemetryClient(telemetryConfiguration)
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing until Initialise has run at least once.
        ''' </summary>
        Public ReadOnly Property AppInsightsLogger As Microsoft.ApplicationInsights.TelemetryClient
            Get
                Return m_traceTelemetry
            End Get
        End Property

    End Class
End Namespace
