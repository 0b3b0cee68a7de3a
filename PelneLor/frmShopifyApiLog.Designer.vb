<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmShopifyApiLog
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
        Me.lbRequests = New System.Windows.Forms.ListBox()
        Me.scContainer = New System.Windows.Forms.SplitContainer()
        Me.scLogEntry = New System.Windows.Forms.SplitContainer()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblRequestUri = New System.Windows.Forms.Label()
        Me.lblRequestMethod = New System.Windows.Forms.Label()
        Me.txtRequestBody = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblResponseStatusCode = New System.Windows.Forms.Label()
        Me.txtResponseBody = New System.Windows.Forms.TextBox()
        CType(Me.scContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scContainer.Panel1.SuspendLayout()
        Me.scContainer.Panel2.SuspendLayout()
        Me.scContainer.SuspendLayout()
        CType(Me.scLogEntry, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scLogEntry.Panel1.SuspendLayout()
        Me.scLogEntry.Panel2.SuspendLayout()
        Me.scLogEntry.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbRequests
        '
        Me.lbRequests.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbRequests.FormattingEnabled = True
        Me.lbRequests.IntegralHeight = False
        Me.lbRequests.Location = New System.Drawing.Point(0, 0)
        Me.lbRequests.Name = "lbRequests"
        Me.lbRequests.Size = New System.Drawing.Size(200, 450)
        Me.lbRequests.TabIndex = 0
        '
        'scContainer
        '
        Me.scContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.scContainer.Location = New System.Drawing.Point(0, 0)
        Me.scContainer.Name = "scContainer"
        '
        'scContainer.Panel1
        '
        Me.scContainer.Panel1.Controls.Add(Me.lbRequests)
        '
        'scContainer.Panel2
        '
        Me.scContainer.Panel2.Controls.Add(Me.scLogEntry)
        Me.scContainer.Size = New System.Drawing.Size(800, 450)
        Me.scContainer.SplitterDistance = 200
        Me.scContainer.TabIndex = 1
        '
        'scLogEntry
        '
        Me.scLogEntry.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.scLogEntry.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scLogEntry.Location = New System.Drawing.Point(0, 0)
        Me.scLogEntry.Name = "scLogEntry"
        Me.scLogEntry.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scLogEntry.Panel1
        '
        Me.scLogEntry.Panel1.Controls.Add(Me.TableLayoutPanel1)
        '
        'scLogEntry.Panel2
        '
        Me.scLogEntry.Panel2.Controls.Add(Me.TableLayoutPanel2)
        Me.scLogEntry.Size = New System.Drawing.Size(596, 450)
        Me.scLogEntry.SplitterDistance = 197
        Me.scLogEntry.TabIndex = 0
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblRequestUri, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblRequestMethod, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtRequestBody, 0, 3)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(592, 193)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "URI:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 26)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(34, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Body:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 13)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(46, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Method:"
        '
        'lblRequestUri
        '
        Me.lblRequestUri.AutoSize = True
        Me.lblRequestUri.Location = New System.Drawing.Point(55, 0)
        Me.lblRequestUri.Name = "lblRequestUri"
        Me.lblRequestUri.Size = New System.Drawing.Size(16, 13)
        Me.lblRequestUri.TabIndex = 3
        Me.lblRequestUri.Text = "..."
        '
        'lblRequestMethod
        '
        Me.lblRequestMethod.AutoSize = True
        Me.lblRequestMethod.Location = New System.Drawing.Point(55, 13)
        Me.lblRequestMethod.Name = "lblRequestMethod"
        Me.lblRequestMethod.Size = New System.Drawing.Size(16, 13)
        Me.lblRequestMethod.TabIndex = 4
        Me.lblRequestMethod.Text = "..."
        '
        'txtRequestBody
        '
        Me.txtRequestBody.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TableLayoutPanel1.SetColumnSpan(Me.txtRequestBody, 2)
        Me.txtRequestBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtRequestBody.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRequestBody.Location = New System.Drawing.Point(3, 42)
        Me.txtRequestBody.Multiline = True
        Me.txtRequestBody.Name = "txtRequestBody"
        Me.txtRequestBody.ReadOnly = True
        Me.txtRequestBody.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtRequestBody.Size = New System.Drawing.Size(586, 148)
        Me.txtRequestBody.TabIndex = 5
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.Label4, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.Label5, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.lblResponseStatusCode, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.txtResponseBody, 0, 2)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 3
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(592, 245)
        Me.TableLayoutPanel2.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(3, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(68, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Status Code:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(3, 13)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(34, 13)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Body:"
        '
        'lblResponseStatusCode
        '
        Me.lblResponseStatusCode.AutoSize = True
        Me.lblResponseStatusCode.Location = New System.Drawing.Point(77, 0)
        Me.lblResponseStatusCode.Name = "lblResponseStatusCode"
        Me.lblResponseStatusCode.Size = New System.Drawing.Size(16, 13)
        Me.lblResponseStatusCode.TabIndex = 3
        Me.lblResponseStatusCode.Text = "..."
        '
        'txtResponseBody
        '
        Me.txtResponseBody.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TableLayoutPanel2.SetColumnSpan(Me.txtResponseBody, 2)
        Me.txtResponseBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtResponseBody.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResponseBody.Location = New System.Drawing.Point(3, 29)
        Me.txtResponseBody.Multiline = True
        Me.txtResponseBody.Name = "txtResponseBody"
        Me.txtResponseBody.ReadOnly = True
        Me.txtResponseBody.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResponseBody.Size = New System.Drawing.Size(586, 213)
        Me.txtResponseBody.TabIndex = 5
        '
        'frmApiLog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.scContainer)
        Me.Name = "frmApiLog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "API Log"
        Me.scContainer.Panel1.ResumeLayout(False)
        Me.scContainer.Panel2.ResumeLayout(False)
        CType(Me.scContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scContainer.ResumeLayout(False)
        Me.scLogEntry.Panel1.ResumeLayout(False)
        Me.scLogEntry.Panel2.ResumeLayout(False)
        CType(Me.scLogEntry, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scLogEntry.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbRequests As System.Windows.Forms.ListBox
    Friend WithEvents scContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents scLogEntry As System.Windows.Forms.SplitContainer
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblRequestUri As System.Windows.Forms.Label
    Friend WithEvents lblRequestMethod As System.Windows.Forms.Label
    Friend WithEvents txtRequestBody As System.Windows.Forms.TextBox
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblResponseStatusCode As System.Windows.Forms.Label
    Friend WithEvents txtResponseBody As System.Windows.Forms.TextBox
End Class
