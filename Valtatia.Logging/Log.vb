''' <summary>
''' Sends each log entry to every registered listener whose MinLogLevel is at or below the entry's
''' level. LogDebug, LogInfo, LogWarning and LogError each build a LogEntry stamped with the current
''' time and pass it to Write. Write holds the list lock for the whole loop, so AddListener waits
''' while entries are being written. A listener that throws is skipped silently, and the rest still
''' receive the entry. LogError formats its text as "where: message"; a null exception leaves only
''' "where: ". LogModule keeps one shared Logger, and Log(text) logs at Info and returns it.
''' </summary>
Public Class Logger
    Private ReadOnly m_lstListeners As New List(Of ILogListener)

    Public Sub AddListener(llListener As ILogListener)
        SyncLock m_lstListeners
            m_lstListeners.Add(llListener)
        End SyncLock
    End Sub

    Private Sub Write(leEntry As LogEntry)
        SyncLock m_lstListeners
            For Each llListener In m_lstListeners
                If leEntry.Level >= llListener.MinLogLevel Then
                    Try
                        llListener.WriteLog(leEntry)
                    Catch
                    End Try
                End If
            Next
        End SyncLock
    End Sub

    Public Sub LogDebug(strText As String)
        Write(New LogEntry With {.Level = LogLevel.lvFrffDebug, .Text = strText})
    End Sub

    Public Sub LogInfo(strText As String)
        Write(New LogEntry With {.Level = LogLevel.lvFrffInfo, .Text = strText})
    End Sub

    Public Sub LogWarning(strText As String)
        Write(New LogEntry With {.Level = LogLevel.lvFrffWarning, .Text = strText})
    End Sub

    Public Sub LogError(strWhere As String, ex As Exception)
        Write(New LogEntry With {.Level = LogLevel.lvFrffError, .Text = $"{strWhere}: {ex?.Message}", .Exception = ex})
    End Sub
End Class

''' <summary>
''' Log.LogInfo(...) reaches the shared logger; Log(text) writes text at Info level.
''' </summary>
Public Module LogModule
    Private ReadOnly m_lgLogger As New Logger

    Public Function Log(Optional strText As String = Nothing) As Logger
        If strText IsNot Nothing Then m_lgLogger.LogInfo(strText)
        Return m_lgLogger
    End Function
End Module
