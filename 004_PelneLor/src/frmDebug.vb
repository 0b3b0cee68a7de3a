Imports Valtatia.Logging

''' <summary>
''' The manual-run screen: runs a task now for its enabled suppliers (as a manual run, so no
''' exception emails), shows the log, and opens the screens that only manual mode reaches.
''' </summary>
Public Class frmDebug
    Implements ILogListener

    Public Sub New()
        InitializeComponent()
        lbTasks.DataSource = clsTaskBase.CreateTasks()
        Log.AddListener(Me)
        AddScreen("Shopify API log", Sub() Call New frmShopifyApiLog().Show())
    End Sub

    Private Sub AddScreen(strText As String, actOpen As Action)
        Dim btnScreen As New Button With {.Text = strText, .AutoSize = True}
        AddHandler btnScreen.Click, Sub() actOpen()
        flpScreens.Controls.Add(btnScreen)
    End Sub

    Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
        Get
            Return LogLevel.DEBUG
        End Get
    End Property

    Public Sub WriteLog(leEntry As LogEntry) Implements ILogListener.WriteLog
        If IsHandleCreated Then BeginInvoke(Sub() txtLog.AppendText(leEntry.ToString() & Environment.NewLine))
    End Sub

    Private Async Sub btnRun_Click(sender As Object, e As EventArgs) Handles btnRun.Click
        Dim tTask = TryCast(lbTasks.SelectedItem, clsTaskBase)
        If tTask Is Nothing Then Return

        btnRun.Enabled = False
        AddHandler tTask.OperationProgress, AddressOf TaskProgress
        Try
            Await tTask.RunAsync(True)
            lblProgress.Text = "Done"
        Finally
            RemoveHandler tTask.OperationProgress, AddressOf TaskProgress
            btnRun.Enabled = True
        End Try
    End Sub

    Private Sub TaskProgress(sender As clsTaskBase, strOperation As String, intCurrent As Integer, intTotal As Integer)
        BeginInvoke(Sub() lblProgress.Text = $"{strOperation} {intCurrent}/{intTotal}")
    End Sub

End Class
