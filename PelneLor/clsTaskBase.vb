Imports System.Threading
Imports Valtatia.Logging

''' <summary>
''' A job of the service: runs for each supplier whose feature is enabled, on its schedule or by
''' hand from the manual-run screen.
''' </summary>
Public MustInherit Class clsTaskBase

    Private m_schSchedule As clsSchedule
    Private m_tmrSchedule As Timer
    Private ReadOnly m_objLock As New Object
    ''' <summary>
    ''' Shared by every instance and keyed by concrete type, so two instances of the same task class
    ''' block each other's runs while different task classes run freely.
    ''' </summary>
    Private Shared ReadOnly s_hsRunning As New HashSet(Of Type)

    Public Event OperationProgress(ByVal sender As clsTaskBase, ByVal strOperation As String, ByVal intCurrent As Integer, ByVal intTotal As Integer)

    ''' <summary>
    ''' The schedule is optional here and can be supplied later through SetSchedule.
    ''' </summary>
    Protected Sub New(ByVal strGroup As String, ByVal strName As String, Optional ByVal schSchedule As clsSchedule = Nothing)
        Group = strGroup
        Name = strName
        m_schSchedule = schSchedule
    End Sub

    ''' <summary>
    ''' One instance of every task that the service runs.
    ''' </summary>
    Public Shared Function CreateTasks() As List(Of clsTaskBase)
        ' Each call builds fresh instances with no timer armed, so no task runs until its
        ' ScheduleEnabled is set.
        Return New List(Of clsTaskBase) From {
            New clsCaterCareDownloadCreditRequest(),
            New clsCaterCareDownloadPurchaseOrders(),
            New clsCaterCareUploadCatalogue(),
            New clsCaterCareUploadCreditNote(),
            New clsCaterCareUploadInvoice(),
            New clsShopifyComplete(),
            New clsShopifyUpload(),
            New clsSMSOrderImport(),
            New clsSpotlessReportOrders(),
            New clsSpotlessUploadInvoice(),
            New TaskShopifyPickingComplete(),
            New TaskShopifyPickingDownload(),
            New TaskWooCommerceComplete(),
            New TaskWooCommerceDownload(),
            New TaskWooCommerceProducts()
        }
    End Function

    Public ReadOnly Property Group As String
    Public ReadOnly Property Name As String

    Public MustOverride Function GetSuppliers() As List(Of SupplierEntry)

    Protected Overridable Function IsFeatureEnabled(ByVal seSupplier As SupplierEntry) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A task overrides this or TaskProcAsync.
    ''' </summary>
    Protected Overridable Sub TaskProc(ByVal seSupplier As SupplierEntry, ByVal blnIsManualRun As Boolean)
    End Sub

    Protected Overridable Function TaskProcAsync(ByVal seSupplier As SupplierEntry, ByVal blnIsManualRun As Boolean) As Task
        ' The default wraps the synchronous TaskProc on the thread pool; a task that overrides
        ' this method bypasses TaskProc entirely.
        Return Task.Run(Sub() TaskProc(seSupplier, blnIsManualRun))
    End Function

    ''' <summary>
    ''' Runs the task once for each supplier whose feature is enabled; a run that finds another
    ''' of the same task still going (by the schedule or the combined import) does nothing.
    ''' </summary>
    Public Async Function RunAsync(ByVal blnIsManualRun As Boolean) As Task
        ' Checking and adding under one lock makes the test atomic, because HashSet.Add returns
        ' False when the type is already present.
        SyncLock s_hsRunning
            If Not s_hsRunning.Add(Me.GetType()) Then
                LogWarning("Still running; this run is skipped")
                Return
            End If
        End SyncLock

        Try
            For Each seSupplier In GetSuppliers()
                If IsFeatureEnabled(seSupplier) Then
                    LogInfo("Running for " & seSupplier.Name)
                    ' An exception for one supplier is logged with its name and the loop moves on
                    ' to the next supplier.
                    Try
                        Await TaskProcAsync(seSupplier, blnIsManualRun)
                    Catch ex As Exception
                        LogError(ex, seSupplier.Name)
                    End Try
                End If
            Next
        Finally
            ' Runs even when GetSuppliers throws, so a failed run never leaves the type marked and
            ' blocks later runs.
            SyncLock s_hsRunning
                s_hsRunning.Remove(Me.GetType())
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' An already armed timer keeps its due time; the new schedule is read at the next ArmSchedule.
    ''' </summary>
    Protected Sub SetSchedule(ByVal schSchedule As clsSchedule)
        m_schSchedule = schSchedule
    End Sub

    ''' <summary>
    ''' While True the task runs at each time its schedule gives.
    ''' </summary>
    Public Property ScheduleEnabled As Boolean
        Get
            ' Reads False after being set True when the schedule gives no next run, because
            ' ArmSchedule then creates no timer.
            Return m_tmrSchedule IsNot Nothing
        End Get
        Set(blnValue As Boolean)
            SyncLock m_objLock
                If blnValue AndAlso m_tmrSchedule Is Nothing Then
                    ArmSchedule()
                ElseIf Not blnValue AndAlso m_tmrSchedule IsNot Nothing Then
                    m_tmrSchedule.Dispose()
                    m_tmrSchedule = Nothing
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Arms a one-shot timer that is re-armed after each run; callers hold m_objLock. A next run
    ''' already in the past is clamped to a zero due time and fires at once.
    ''' </summary>
    Private Sub ArmSchedule()
        ' A missing schedule, or one with no further time, leaves m_tmrSchedule as Nothing.
        Dim dtNext As DateTime? = m_schSchedule?.GetNextRun(DateTime.Now)
        If dtNext.HasValue Then
            Dim tsDue As TimeSpan = dtNext.Value - DateTime.Now
            If tsDue < TimeSpan.Zero Then tsDue = TimeSpan.Zero
            LogDebug("Next run at " & dtNext.Value.ToString("yyyy-MM-dd HH:mm:ss"))
            m_tmrSchedule = New Timer(AddressOf ScheduleElapsed, Nothing, tsDue, Timeout.InfiniteTimeSpan)
        End If
    End Sub

    Private Sub ScheduleElapsed(ByVal objState As Object)
        Try
            ' Blocks the timer thread until the run ends, so the next time is computed only
            ' afterwards and one timer's runs never overlap.
            RunAsync(False).Wait()
        Catch ex As Exception
            LogError(ex)
        End Try

        SyncLock m_objLock
            ' Nothing here means the schedule was disabled during the run, so no new timer is
            ' armed.
            If m_tmrSchedule IsNot Nothing Then
                m_tmrSchedule.Dispose()
                ArmSchedule()
            End If
        End SyncLock
    End Sub

    Protected Sub OnOperationProgress(ByVal strOperation As String, ByVal intCurrent As Integer, ByVal intTotal As Integer)
        RaiseEvent OperationProgress(Me, strOperation, intCurrent, intTotal)
    End Sub

    Protected Sub LogDebug(ByVal strText As String)
        Log.LogDebug(Me.ToString & ": " & strText)
    End Sub

    Protected Sub LogInfo(ByVal strText As String)
        Log.LogInfo(Me.ToString & ": " & strText)
    End Sub

    Protected Sub LogWarning(ByVal strText As String)
        Log.LogWarning(Me.ToString & ": " & strText)
    End Sub

    Protected Sub LogError(ByVal strText As String)
        ' Wraps the text in an exception so both overloads log through the same exception-based
        ' call.
        Log.LogError(Me.ToString, New Exception(strText))
    End Sub

    Protected Sub LogError(ByVal ex As Exception, Optional ByVal strContext As String = Nothing)
        ' Context is appended in parentheses, e.g. "Group / Name (Supplier A)".
        Log.LogError(If(strContext Is Nothing, Me.ToString, Me.ToString & " (" & strContext & ")"), ex)
    End Sub

    Public Overrides Function ToString() As String
        Return Group & " / " & Name
    End Function

End Class
