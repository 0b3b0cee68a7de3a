Imports System.Threading

''' <summary>
''' The names the service class calls: the task daemon's start and stop, the admins of the
''' combined import, and the import times.
''' </summary>
Public Module modService

    Private ReadOnly m_osdDaemon As New OrderSyncDaemon

    ''' <summary>
    ''' The WooCommerce steps of the combined import, each run by the task that does that work.
    ''' </summary>
    Public ReadOnly WooCommerceAdmin As New clsWooCommerceAdmin

    ''' <summary>
    ''' The SMS invoice step of the combined import.
    ''' </summary>
    Public ReadOnly SmsAdmin As New clsSmsAdmin

    Public Class clsWooCommerceAdmin
        Public Event InvoiceCreated As EventHandler

        ''' <summary>
        ''' Downloads the stores' new orders into SMS; True when the import was cancelled.
        ''' </summary>
        Public Function SyncToSms(ByVal ctToken As CancellationToken) As Boolean
            RunTask("WooCommerce", "Download Orders", ctToken)
            Return ctToken.IsCancellationRequested
        End Function

        ''' <summary>
        ''' The order download creates each order's delivery itself: nothing is left to do here.
        ''' </summary>
        Public Sub CreateSmsDeliveryNotes(ByVal ctToken As CancellationToken)
        End Sub

        Public Sub SyncProducts(ByVal ctToken As CancellationToken)
            RunTask("WooCommerce", "Upload Products", ctToken)
        End Sub

        ''' <summary>
        ''' Completes the store orders that SMS has delivered.
        ''' </summary>
        Public Sub DoBackgroundWork()
            RunTask("WooCommerce", "Complete Orders", CancellationToken.None)
        End Sub
    End Class

    Public Class clsSmsAdmin
        Public Event InvoiceCreated As EventHandler

        ''' <summary>
        ''' Sends the invoices of the orders ready for upload to CaterCare and Spotless.
        ''' </summary>
        Public Sub CreateInvoices(ByVal ctToken As CancellationToken)
            RunTask("CaterCare", "Upload Invoices", ctToken)
            RunTask("Spotless", "Upload Invoices", ctToken)
        End Sub
    End Class

    Private Sub RunTask(ByVal strGroup As String, ByVal strName As String, ByVal ctToken As CancellationToken)
        For Each tTask In clsTaskBase.CreateTasks().Where(Function(t) t.Group = strGroup AndAlso t.Name = strName)
            If ctToken.IsCancellationRequested Then Return
            tTask.RunAsync(False).Wait()
        Next
    End Sub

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
