Imports Valtatia.Logging

''' <summary>
''' The manual-run screen: runs a task now for its enabled suppliers (as a manual run, so no
''' exception emails), shows the log, and opens the screens that only manual mode reaches.
''' </summary>
Public Class frmDebug
    Implements ILogListener

    Public Sub New()
        InitializeComponent()
        ' Each CreateTasks call builds new task objects, and the list keeps them for the form's
        ' life. Picking the same row again therefore runs the same instance in btnRun_Click.
        lbTasks.DataSource = clsTaskBase.CreateTasks()
        ' From here on WriteLog receives the log's entries. Some can arrive before the window
        ' handle exists, which is why WriteLog checks IsHandleCreated.
        Log.AddListener(Me)
        ' Each AddScreen call adds one button to flpScreens in call order, and the Shopify log
        ' screen below is a new form on every click.
        AddScreen("Woo order test", AddressOf OpenWooOrderTest)
        AddScreen("Woo product resolve test", AddressOf OpenWooProductResolveTest)
        AddScreen("SMS web data", AddressOf OpenSmsWebDataView)
        AddScreen("Shopify API log", Sub() Call New frmShopifyApiLog().Show())
    End Sub

    Private Sub AddScreen(strText As String, actOpen As Action)
        ' AutoSize lets each button grow to fit its caption.
        Dim btnScreen As New Button With {.Text = strText, .AutoSize = True}
        AddHandler btnScreen.Click, Sub() actOpen()
        flpScreens.Controls.Add(btnScreen)
    End Sub

    ''' <summary>
    ''' The first WooCommerce store of the settings, or Nothing with a message when there is none.
    ''' </summary>
    Private Function FirstWooStore() As WooCommerceSupplier
        ' Only the first configured store is used, even when several are set. The message is shown
        ' here, so callers just return on Nothing.
        Dim wcsSupplier = modDeclarations.Settings.WooCommerceStores.FirstOrDefault()
        If wcsSupplier Is Nothing Then MessageBox.Show(Me, "No WooCommerce store is set up.", Text)
        Return wcsSupplier
    End Function

    Private Async Sub OpenWooOrderTest()
        Dim wcsSupplier = FirstWooStore()
        If wcsSupplier Is Nothing Then Return
        Dim intOrderID As Integer
        ' Cancelling the box, or typing anything that isn't a whole number, ends the test without
        ' a message.
        If Not Integer.TryParse(InputBox("WooCommerce order ID:", Text), intOrderID) Then Return
        ' The handler is Async Sub, so this Try catches download errors and shows them instead of
        ' letting them escape to the UI thread.
        Try
            Dim soOrder = Await New TaskWooCommerceDownload().TestOrderDownloadAsync(wcsSupplier, intOrderID)
            Dim frmViewer As New frmSmsOrderViewer With {.SMSOrder = soOrder}
            ' Show(Me) opens the viewer non-modally with this form as owner, so more tests can run
            ' while it is open.
            frmViewer.Show(Me)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text)
        End Try
    End Sub

    Private Async Sub OpenWooProductResolveTest()
        Dim wcsSupplier = FirstWooStore()
        If wcsSupplier Is Nothing Then Return
        Try
            ' The resolve errors go to the test form, while a failure of the call itself goes to
            ' the message box.
            Dim lstErrors = Await New TaskWooCommerceDownload().TestWooProducts(wcsSupplier)
            Dim frmResolve As New frmWooProductResolveTest With {.ResolveErrors = lstErrors}
            frmResolve.Show(Me)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text)
        End Try
    End Sub

    ''' <summary>
    ''' The sync data of the SMS web supplier: the only one of the settings, or the one picked when
    ''' there are several.
    ''' </summary>
    Private Sub OpenSmsWebDataView()
        Dim lstSuppliers = modDeclarations.Settings.SMSWebSuppliers
        If lstSuppliers.Count = 0 Then
            MessageBox.Show(Me, "No SMS web supplier is set up.", Text)
            Return
        End If
        ' One supplier is used directly without a chooser. With several, ChooseSupplier returns
        ' Nothing when the user leaves without OK, and the view is then not opened.
        Dim swsSupplier = If(lstSuppliers.Count = 1, lstSuppliers(0), ChooseSupplier(lstSuppliers))
        If swsSupplier Is Nothing Then Return
        Dim frmView As New frmSmsWebDataView()
        ' The view is shown before Supplier is set, so an exception from that setter is reported
        ' while the view stays open.
        frmView.Show(Me)
        Try
            frmView.Supplier = swsSupplier
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text)
        End Try
    End Sub

    Private Function ChooseSupplier(lstSuppliers As List(Of SMSWebSupplier)) As SMSWebSupplier
        ' A plain dialog built in code; Using disposes it and its controls after ShowDialog
        ' returns.
        Using frmChooser As New Form With {.Text = "SMS web supplier", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(300, 70), .MinimizeBox = False, .MaximizeBox = False}
            ' DropDownList forbids free text, and binding preselects the first supplier, so OK
            ' returns a supplier.
            Dim cmbSuppliers As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Name", .DataSource = lstSuppliers}
            cmbSuppliers.SetBounds(10, 10, 280, 24)
            Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            btnOK.SetBounds(215, 40, 75, 24)
            frmChooser.Controls.AddRange({cmbSuppliers, btnOK})
            ' AcceptButton lets Enter choose. Closing with the title-bar X gives Cancel, hence
            ' Nothing.
            frmChooser.AcceptButton = btnOK
            Return If(frmChooser.ShowDialog(Me) = DialogResult.OK, TryCast(cmbSuppliers.SelectedItem, SMSWebSupplier), Nothing)
        End Using
    End Function

    Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
        Get
            Return LogLevel.DEBUG
        End Get
    End Property

    Public Sub WriteLog(leEntry As LogEntry) Implements ILogListener.WriteLog
        ' Entries may come from worker threads. BeginInvoke queues the append on the UI thread
        ' without blocking the logger, and entries arriving before the handle exists are dropped
        ' because BeginInvoke needs it.
        If IsHandleCreated Then BeginInvoke(Sub() txtLog.AppendText(leEntry.ToString() & Environment.NewLine))
    End Sub

    Private Async Sub btnRun_Click(sender As Object, e As EventArgs) Handles btnRun.Click
        Dim tTask = TryCast(lbTasks.SelectedItem, clsTaskBase)
        If tTask Is Nothing Then Return

        ' Disabling the button stops a second run from starting while this one is awaited.
        btnRun.Enabled = False
        ' The handler is attached only for this run and removed in Finally, so reruns of the same
        ' task instance don't stack duplicate handlers.
        AddHandler tTask.OperationProgress, AddressOf TaskProgress
        Try
            ' True marks a manual run. lblProgress becomes Done only when RunAsync completes
            ' without throwing.
            Await tTask.RunAsync(True)
            lblProgress.Text = "Done"
        Finally
            RemoveHandler tTask.OperationProgress, AddressOf TaskProgress
            btnRun.Enabled = True
        End Try
    End Sub

    Private Sub TaskProgress(sender As clsTaskBase, strOperation As String, intCurrent As Integer, intTotal As Integer)
        ' Progress may be raised off the UI thread, hence BeginInvoke. For example, operation
        ' "Upload" at 3 of 10 shows "Upload 3/10".
        BeginInvoke(Sub() lblProgress.Text = $"{strOperation} {intCurrent}/{intTotal}")
    End Sub

End Class
