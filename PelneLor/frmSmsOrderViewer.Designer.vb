<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSmsOrderViewer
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
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.dgvOrderHeader = New System.Windows.Forms.DataGridView()
        Me.dgvOrderItems = New System.Windows.Forms.DataGridView()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.dgvOrderHeaderDeliveryDetails = New System.Windows.Forms.DataGridView()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.dgvOrderHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvOrderItems, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.dgvOrderHeaderDeliveryDetails, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.SplitContainer1)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.dgvOrderItems)
        Me.SplitContainer2.Size = New System.Drawing.Size(1013, 472)
        Me.SplitContainer2.SplitterDistance = 204
        Me.SplitContainer2.TabIndex = 0
        '
        'dgvOrderHeader
        '
        Me.dgvOrderHeader.AllowUserToAddRows = False
        Me.dgvOrderHeader.AllowUserToDeleteRows = False
        Me.dgvOrderHeader.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvOrderHeader.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvOrderHeader.Location = New System.Drawing.Point(0, 0)
        Me.dgvOrderHeader.Name = "dgvOrderHeader"
        Me.dgvOrderHeader.ReadOnly = True
        Me.dgvOrderHeader.Size = New System.Drawing.Size(1013, 102)
        Me.dgvOrderHeader.TabIndex = 0
        '
        'dgvOrderItems
        '
        Me.dgvOrderItems.AllowUserToAddRows = False
        Me.dgvOrderItems.AllowUserToDeleteRows = False
        Me.dgvOrderItems.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvOrderItems.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvOrderItems.Location = New System.Drawing.Point(0, 0)
        Me.dgvOrderItems.Name = "dgvOrderItems"
        Me.dgvOrderItems.ReadOnly = True
        Me.dgvOrderItems.Size = New System.Drawing.Size(1013, 264)
        Me.dgvOrderItems.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.dgvOrderHeader)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.dgvOrderHeaderDeliveryDetails)
        Me.SplitContainer1.Size = New System.Drawing.Size(1013, 204)
        Me.SplitContainer1.SplitterDistance = 102
        Me.SplitContainer1.TabIndex = 1
        '
        'dgvOrderHeaderDeliveryDetails
        '
        Me.dgvOrderHeaderDeliveryDetails.AllowUserToAddRows = False
        Me.dgvOrderHeaderDeliveryDetails.AllowUserToDeleteRows = False
        Me.dgvOrderHeaderDeliveryDetails.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvOrderHeaderDeliveryDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvOrderHeaderDeliveryDetails.Location = New System.Drawing.Point(0, 0)
        Me.dgvOrderHeaderDeliveryDetails.Name = "dgvOrderHeaderDeliveryDetails"
        Me.dgvOrderHeaderDeliveryDetails.ReadOnly = True
        Me.dgvOrderHeaderDeliveryDetails.Size = New System.Drawing.Size(1013, 98)
        Me.dgvOrderHeaderDeliveryDetails.TabIndex = 2
        '
        'frmSmsOrderViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1013, 472)
        Me.Controls.Add(Me.SplitContainer2)
        Me.MinimizeBox = False
        Me.Name = "frmSmsOrderViewer"
        Me.Text = "SMS Order Data Viewer"
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.dgvOrderHeader, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvOrderItems, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.dgvOrderHeaderDeliveryDetails, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents dgvOrderHeader As DataGridView
    Friend WithEvents dgvOrderItems As DataGridView
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents dgvOrderHeaderDeliveryDetails As DataGridView
End Class
