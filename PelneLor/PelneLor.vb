' Runs as a Windows service that imports products, orders and payments on a schedule and also
' reacts to invoice events. OnStart loads settings and mail and OAuth2 setup, hooks both
' InvoiceCreated events, may run one import at once, then arms a one-shot timer that
' ImportCombined re-arms after each completed run. A shared lock object keeps event-driven invoice
' work and the scheduled order and payment block from overlapping. One cancellation source,
' tripped by OnStop, is passed into every import call.
Imports System.Data.SqlClient
Imports System.IO.Path
Imports Valtatia.Data
Imports Valtatia.Logging
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Desktop
Imports Valtatia.OAuth2.Smtp
Imports Valtatia.SMSOrders
Imports Valtatia.Shopify

Public Class PelneLor
    ''' <summary>
    ''' Serializes AutoImportCommitted with the order and payment block of ImportCombined, so these
    ''' steps from the two paths never run at once.
    ''' </summary>
    Private _csInvEvent As New Object()

    Private _tmrCombined As Threading.Timer
    Private _swCombined As New Threading.CancellationTokenSource()

    Protected Overrides Sub OnStart(ByVal args() As String)
        Settings = clsSettings.LoadSettings()

        SMTPServer.Load()
        NotificationEmail.Load()
        OAuth2Folder = GetApplicationDataFolderName()

        AddHandler WooCommerceAdmin.InvoiceCreated, AddressOf InvoiceEvent
        AddHandler SmsAdmin.InvoiceCreated, AddressOf InvoiceEvent

        ' The immediate run happens before the timer exists, so the null checks in ImportCombined
        ' skip the pause and re-arm steps; if that run ends cancelled, no timer is created and
        ' Start is not called.
        If IsWithIn(Settings.ImportTimes, DateTime.Now) Then
            ImportCombined()
            If _swCombined.IsCancellationRequested Then
                'Import was canceled
                Exit Sub
            End If
        End If

        ' A period of 0 makes the timer fire once after the countdown; ImportCombined re-arms it
        ' at the end of each run that is not cancelled.
        _tmrCombined = New Threading.Timer(Sub(state As Object) ImportCombined, Nothing, GetCountdown(Settings.ImportTimes), 0)

        Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' Cancelling before disposing lets an import that is still running see the token and stop
        ' at its next check.
        _swCombined.Cancel()
        _tmrCombined?.Dispose()

        OAuth2Server.Stopping()
        Stopping()
    End Sub

    Private Sub AutoImportCommitted(strWhere As String)
        ' A True result from SyncToSms ends the call before any delivery notes or invoices are
        ' made.
        SyncLock _csInvEvent
            Log(strWhere)

            'Create delivery notes
            If WooCommerceAdmin.SyncToSms(_swCombined.Token) Then
                'User has cancelled import
                Exit Sub
            End If
            WooCommerceAdmin.CreateSmsDeliveryNotes(_swCombined.Token)

            'Create invoices
            SmsAdmin.CreateInvoices(_swCombined.Token)
        End SyncLock
    End Sub

    Private Sub ImportCombined()
        If _tmrCombined IsNot Nothing Then
            ' Pauses the timer while this run is in progress, so the timer cannot start the import
            ' again during a long run.
            _tmrCombined.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        End If

        AutoImportCommitted("Starting auto import...")

        'Import products
        WooCommerceAdmin.SyncProducts(_swCombined.Token)

        SyncLock _csInvEvent
            'Import orders
            WooCommerceAdmin.SyncToSms(_swCombined.Token)
            WooCommerceAdmin.CreateSmsDeliveryNotes(_swCombined.Token)
            WooCommerceAdmin.DoBackgroundWork()

            'Import payments
            SmsAdmin.CreateInvoices(_swCombined.Token)
        End SyncLock

        ' A cancelled run returns without re-arming, which leaves the timer paused.
        If _swCombined.IsCancellationRequested Then
            'Import was canceled
            Exit Sub
        End If

        If _tmrCombined IsNot Nothing Then
            _tmrCombined.Change(GetCountdown(Settings.ImportTimes), 0)
        End If
    End Sub

    Private Sub InvoiceEvent(objSender As Object, e As EventArgs)
        ' Compares sender references, so events from any other object are ignored.
        If objSender Is WooCommerceAdmin Then
            AutoImportCommitted("Generating invoices from WooCommerce...")
        ElseIf objSender Is SmsAdmin Then
            AutoImportCommitted("Generating invoices...")
        End If
    End Sub
End Class
