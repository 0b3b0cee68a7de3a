<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebug
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbTasks = New System.Windows.Forms.ListBox()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.flpScreens = New System.Windows.Forms.FlowLayoutPanel()
        Me.SuspendLayout()
        '
        'lbTasks
        '
        Me.lbTasks.Location = New System.Drawing.Point(12, 12)
        Me.lbTasks.Name = "lbTasks"
        Me.lbTasks.Size = New System.Drawing.Size(300, 290)
        Me.lbTasks.TabIndex = 0
        '
        'btnRun
        '
        Me.btnRun.Location = New System.Drawing.Point(12, 308)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(100, 25)
        Me.btnRun.TabIndex = 1
        Me.btnRun.Text = "Run now"
        '
        'lblProgress
        '
        Me.lblProgress.Location = New System.Drawing.Point(118, 313)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(194, 20)
        '
        'flpScreens
        '
        Me.flpScreens.Location = New System.Drawing.Point(12, 339)
        Me.flpScreens.Name = "flpScreens"
        Me.flpScreens.Size = New System.Drawing.Size(300, 110)
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.Location = New System.Drawing.Point(318, 12)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(554, 437)
        Me.txtLog.TabIndex = 2
        Me.txtLog.WordWrap = False
        '
        'frmDebug
        '
        Me.ClientSize = New System.Drawing.Size(884, 461)
        Me.Controls.Add(Me.lbTasks)
        Me.Controls.Add(Me.btnRun)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.flpScreens)
        Me.Controls.Add(Me.txtLog)
        Me.Name = "frmDebug"
        Me.Text = "PelneLor - Manual Run"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lbTasks As System.Windows.Forms.ListBox
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents flpScreens As System.Windows.Forms.FlowLayoutPanel
End Class
