<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigEmail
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbEmailAuthMethod = New System.Windows.Forms.ComboBox()
        Me.lblEmailServer = New System.Windows.Forms.Label()
        Me.lblEmailPort = New System.Windows.Forms.Label()
        Me.lblEmailEncryption = New System.Windows.Forms.Label()
        Me.txtEmailServer = New System.Windows.Forms.TextBox()
        Me.nudEmailPort = New System.Windows.Forms.NumericUpDown()
        Me.cmbEmailEncryption = New System.Windows.Forms.ComboBox()
        Me.txtEmailUsername = New System.Windows.Forms.TextBox()
        Me.lblEmailUsername = New System.Windows.Forms.Label()
        Me.txtEmailPassword = New System.Windows.Forms.TextBox()
        Me.lblEmailPassword = New System.Windows.Forms.Label()
        Me.butAuthorize = New System.Windows.Forms.Button()
        Me.butOk = New System.Windows.Forms.Button()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.gbOAuthToken = New System.Windows.Forms.GroupBox()
        Me.lblTokenInfo = New System.Windows.Forms.Label()
        Me.butTest = New System.Windows.Forms.Button()
        Me.cbEmailBypassSslErrors = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtEmailSender = New System.Windows.Forms.TextBox()
        Me.lblEmailSender = New System.Windows.Forms.Label()
        CType(Me.nudEmailPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbOAuthToken.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Auth Method:"
        '
        'cmbEmailAuthMethod
        '
        Me.cmbEmailAuthMethod.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbEmailAuthMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEmailAuthMethod.FormattingEnabled = True
        Me.cmbEmailAuthMethod.Items.AddRange(New Object() {"No auth", "Plain user/pass", "Microsoft OAuth2 (for microsoft/outlook/office accounts)", "Google OAuth2 (for gmail/google workplace accounts)"})
        Me.cmbEmailAuthMethod.Location = New System.Drawing.Point(142, 12)
        Me.cmbEmailAuthMethod.Name = "cmbEmailAuthMethod"
        Me.cmbEmailAuthMethod.Size = New System.Drawing.Size(391, 21)
        Me.cmbEmailAuthMethod.TabIndex = 1
        '
        'lblEmailServer
        '
        Me.lblEmailServer.AutoSize = True
        Me.lblEmailServer.Location = New System.Drawing.Point(12, 42)
        Me.lblEmailServer.Name = "lblEmailServer"
        Me.lblEmailServer.Size = New System.Drawing.Size(74, 13)
        Me.lblEmailServer.TabIndex = 2
        Me.lblEmailServer.Text = "SMTP Server:"
        '
        'lblEmailPort
        '
        Me.lblEmailPort.AutoSize = True
        Me.lblEmailPort.Location = New System.Drawing.Point(12, 67)
        Me.lblEmailPort.Name = "lblEmailPort"
        Me.lblEmailPort.Size = New System.Drawing.Size(62, 13)
        Me.lblEmailPort.TabIndex = 4
        Me.lblEmailPort.Text = "SMTP Port:"
        '
        'lblEmailEncryption
        '
        Me.lblEmailEncryption.AutoSize = True
        Me.lblEmailEncryption.Location = New System.Drawing.Point(12, 94)
        Me.lblEmailEncryption.Name = "lblEmailEncryption"
        Me.lblEmailEncryption.Size = New System.Drawing.Size(99, 13)
        Me.lblEmailEncryption.TabIndex = 6
        Me.lblEmailEncryption.Text = "Encryption Method:"
        '
        'txtEmailServer
        '
        Me.txtEmailServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEmailServer.Location = New System.Drawing.Point(142, 39)
        Me.txtEmailServer.Name = "txtEmailServer"
        Me.txtEmailServer.Size = New System.Drawing.Size(391, 20)
        Me.txtEmailServer.TabIndex = 3
        '
        'nudEmailPort
        '
        Me.nudEmailPort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudEmailPort.Location = New System.Drawing.Point(142, 65)
        Me.nudEmailPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudEmailPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudEmailPort.Name = "nudEmailPort"
        Me.nudEmailPort.Size = New System.Drawing.Size(391, 20)
        Me.nudEmailPort.TabIndex = 5
        Me.nudEmailPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'cmbEmailEncryption
        '
        Me.cmbEmailEncryption.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbEmailEncryption.FormattingEnabled = True
        Me.cmbEmailEncryption.Items.AddRange(New Object() {"No auth", "Plain user/pass", "Microsoft OAuth2 (for microsoft/outlook/office accounts)", "Google OAuth2 (for gmail/google workplace accounts)"})
        Me.cmbEmailEncryption.Location = New System.Drawing.Point(142, 91)
        Me.cmbEmailEncryption.Name = "cmbEmailEncryption"
        Me.cmbEmailEncryption.Size = New System.Drawing.Size(391, 21)
        Me.cmbEmailEncryption.TabIndex = 7
        '
        'txtEmailUsername
        '
        Me.txtEmailUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEmailUsername.Location = New System.Drawing.Point(142, 118)
        Me.txtEmailUsername.Name = "txtEmailUsername"
        Me.txtEmailUsername.Size = New System.Drawing.Size(391, 20)
        Me.txtEmailUsername.TabIndex = 9
        '
        'lblEmailUsername
        '
        Me.lblEmailUsername.AutoSize = True
        Me.lblEmailUsername.Location = New System.Drawing.Point(12, 121)
        Me.lblEmailUsername.Name = "lblEmailUsername"
        Me.lblEmailUsername.Size = New System.Drawing.Size(58, 13)
        Me.lblEmailUsername.TabIndex = 8
        Me.lblEmailUsername.Text = "Username:"
        '
        'txtEmailPassword
        '
        Me.txtEmailPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEmailPassword.Location = New System.Drawing.Point(142, 144)
        Me.txtEmailPassword.Name = "txtEmailPassword"
        Me.txtEmailPassword.Size = New System.Drawing.Size(391, 20)
        Me.txtEmailPassword.TabIndex = 11
        Me.txtEmailPassword.UseSystemPasswordChar = True
        '
        'lblEmailPassword
        '
        Me.lblEmailPassword.AutoSize = True
        Me.lblEmailPassword.Location = New System.Drawing.Point(12, 147)
        Me.lblEmailPassword.Name = "lblEmailPassword"
        Me.lblEmailPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblEmailPassword.TabIndex = 10
        Me.lblEmailPassword.Text = "Password:"
        '
        'butAuthorize
        '
        Me.butAuthorize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butAuthorize.Location = New System.Drawing.Point(296, 289)
        Me.butAuthorize.Name = "butAuthorize"
        Me.butAuthorize.Size = New System.Drawing.Size(75, 23)
        Me.butAuthorize.TabIndex = 13
        Me.butAuthorize.Text = "&Authorize..."
        Me.butAuthorize.UseVisualStyleBackColor = True
        '
        'butOk
        '
        Me.butOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butOk.Location = New System.Drawing.Point(377, 289)
        Me.butOk.Name = "butOk"
        Me.butOk.Size = New System.Drawing.Size(75, 23)
        Me.butOk.TabIndex = 14
        Me.butOk.Text = "&OK"
        Me.butOk.UseVisualStyleBackColor = True
        '
        'butCancel
        '
        Me.butCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.Location = New System.Drawing.Point(458, 289)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(75, 23)
        Me.butCancel.TabIndex = 15
        Me.butCancel.Text = "&Cancel"
        Me.butCancel.UseVisualStyleBackColor = True
        '
        'gbOAuthToken
        '
        Me.gbOAuthToken.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbOAuthToken.Controls.Add(Me.lblTokenInfo)
        Me.gbOAuthToken.Location = New System.Drawing.Point(12, 222)
        Me.gbOAuthToken.Name = "gbOAuthToken"
        Me.gbOAuthToken.Size = New System.Drawing.Size(521, 61)
        Me.gbOAuthToken.TabIndex = 16
        Me.gbOAuthToken.TabStop = False
        Me.gbOAuthToken.Text = "OAuth 2.0 Token"
        '
        'lblTokenInfo
        '
        Me.lblTokenInfo.AutoSize = True
        Me.lblTokenInfo.ForeColor = System.Drawing.Color.Red
        Me.lblTokenInfo.Location = New System.Drawing.Point(6, 16)
        Me.lblTokenInfo.Name = "lblTokenInfo"
        Me.lblTokenInfo.Size = New System.Drawing.Size(246, 13)
        Me.lblTokenInfo.TabIndex = 0
        Me.lblTokenInfo.Text = "Token is not set. Please click ""Authorize..."" below."
        '
        'butTest
        '
        Me.butTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butTest.Location = New System.Drawing.Point(215, 289)
        Me.butTest.Name = "butTest"
        Me.butTest.Size = New System.Drawing.Size(75, 23)
        Me.butTest.TabIndex = 34
        Me.butTest.Text = "&Test..."
        Me.butTest.UseVisualStyleBackColor = True
        '
        'cbEmailBypassSslErrors
        '
        Me.cbEmailBypassSslErrors.AutoSize = True
        Me.cbEmailBypassSslErrors.Location = New System.Drawing.Point(142, 196)
        Me.cbEmailBypassSslErrors.Name = "cbEmailBypassSslErrors"
        Me.cbEmailBypassSslErrors.Size = New System.Drawing.Size(15, 14)
        Me.cbEmailBypassSslErrors.TabIndex = 38
        Me.cbEmailBypassSslErrors.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 196)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(93, 13)
        Me.Label2.TabIndex = 37
        Me.Label2.Text = "Ignore SSL Errors:"
        '
        'txtEmailSender
        '
        Me.txtEmailSender.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEmailSender.Location = New System.Drawing.Point(142, 170)
        Me.txtEmailSender.Name = "txtEmailSender"
        Me.txtEmailSender.Size = New System.Drawing.Size(391, 20)
        Me.txtEmailSender.TabIndex = 36
        '
        'lblEmailSender
        '
        Me.lblEmailSender.AutoSize = True
        Me.lblEmailSender.Location = New System.Drawing.Point(12, 173)
        Me.lblEmailSender.Name = "lblEmailSender"
        Me.lblEmailSender.Size = New System.Drawing.Size(44, 13)
        Me.lblEmailSender.TabIndex = 35
        Me.lblEmailSender.Text = "Sender:"
        '
        'frmConfigEmail
        '
        Me.AcceptButton = Me.butOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.butCancel
        Me.ClientSize = New System.Drawing.Size(545, 324)
        Me.Controls.Add(Me.cbEmailBypassSslErrors)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtEmailSender)
        Me.Controls.Add(Me.lblEmailSender)
        Me.Controls.Add(Me.butTest)
        Me.Controls.Add(Me.gbOAuthToken)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butOk)
        Me.Controls.Add(Me.butAuthorize)
        Me.Controls.Add(Me.txtEmailPassword)
        Me.Controls.Add(Me.lblEmailPassword)
        Me.Controls.Add(Me.txtEmailUsername)
        Me.Controls.Add(Me.lblEmailUsername)
        Me.Controls.Add(Me.cmbEmailEncryption)
        Me.Controls.Add(Me.nudEmailPort)
        Me.Controls.Add(Me.txtEmailServer)
        Me.Controls.Add(Me.lblEmailEncryption)
        Me.Controls.Add(Me.lblEmailPort)
        Me.Controls.Add(Me.lblEmailServer)
        Me.Controls.Add(Me.cmbEmailAuthMethod)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigEmail"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Email Settings"
        CType(Me.nudEmailPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbOAuthToken.ResumeLayout(False)
        Me.gbOAuthToken.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents cmbEmailAuthMethod As ComboBox
    Friend WithEvents lblEmailServer As Label
    Friend WithEvents lblEmailPort As Label
    Friend WithEvents lblEmailEncryption As Label
    Friend WithEvents txtEmailServer As TextBox
    Friend WithEvents nudEmailPort As NumericUpDown
    Friend WithEvents cmbEmailEncryption As ComboBox
    Friend WithEvents txtEmailUsername As TextBox
    Friend WithEvents lblEmailUsername As Label
    Friend WithEvents txtEmailPassword As TextBox
    Friend WithEvents lblEmailPassword As Label
    Friend WithEvents butAuthorize As Button
    Friend WithEvents butOk As Button
    Friend WithEvents butCancel As Button
    Friend WithEvents gbOAuthToken As GroupBox
    Friend WithEvents lblTokenInfo As Label
    Friend WithEvents butTest As Button
    Friend WithEvents cbEmailBypassSslErrors As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtEmailSender As TextBox
    Friend WithEvents lblEmailSender As Label
End Class
