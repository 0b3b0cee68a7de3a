<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSmsWebDataView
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
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.scCompanies = New System.Windows.Forms.SplitContainer()
        Me.dgvCompanies = New System.Windows.Forms.DataGridView()
        Me.tcCompany = New System.Windows.Forms.TabControl()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.dgvCompanyAssignedProducts = New System.Windows.Forms.DataGridView()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.dgvCompanyPriceExceptions = New System.Windows.Forms.DataGridView()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.dgvCompanyLinkedCompanies = New System.Windows.Forms.DataGridView()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.dgvMeasures = New System.Windows.Forms.DataGridView()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.scProducts = New System.Windows.Forms.SplitContainer()
        Me.dgvProducts = New System.Windows.Forms.DataGridView()
        Me.dgvProductUnitsOfMeasure = New System.Windows.Forms.DataGridView()
        Me.TabPage7 = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.dgvSpecials = New System.Windows.Forms.DataGridView()
        Me.tcSpecial = New System.Windows.Forms.TabControl()
        Me.TabPage8 = New System.Windows.Forms.TabPage()
        Me.dgvSpecialCompanies = New System.Windows.Forms.DataGridView()
        Me.TabPage9 = New System.Windows.Forms.TabPage()
        Me.dgvSpecialProducts = New System.Windows.Forms.DataGridView()
        Me.TabPage10 = New System.Windows.Forms.TabPage()
        Me.dgvPriceListProducts = New System.Windows.Forms.DataGridView()
        Me.cmbPriceListLevel = New System.Windows.Forms.ComboBox()
        Me.TabPage11 = New System.Windows.Forms.TabPage()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.dgvTemplates = New System.Windows.Forms.DataGridView()
        Me.dgvTemplateItems = New System.Windows.Forms.DataGridView()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.scCompanies, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scCompanies.Panel1.SuspendLayout()
        Me.scCompanies.Panel2.SuspendLayout()
        Me.scCompanies.SuspendLayout()
        CType(Me.dgvCompanies, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcCompany.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        CType(Me.dgvCompanyAssignedProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        CType(Me.dgvCompanyPriceExceptions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage5.SuspendLayout()
        CType(Me.dgvCompanyLinkedCompanies, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        CType(Me.dgvMeasures, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage6.SuspendLayout()
        CType(Me.scProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scProducts.Panel1.SuspendLayout()
        Me.scProducts.Panel2.SuspendLayout()
        Me.scProducts.SuspendLayout()
        CType(Me.dgvProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvProductUnitsOfMeasure, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage7.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.dgvSpecials, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcSpecial.SuspendLayout()
        Me.TabPage8.SuspendLayout()
        CType(Me.dgvSpecialCompanies, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage9.SuspendLayout()
        CType(Me.dgvSpecialProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage10.SuspendLayout()
        CType(Me.dgvPriceListProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage11.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.dgvTemplates, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvTemplateItems, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Controls.Add(Me.TabPage7)
        Me.TabControl1.Controls.Add(Me.TabPage10)
        Me.TabControl1.Controls.Add(Me.TabPage11)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(952, 603)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.scCompanies)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(877, 509)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Companies"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'scCompanies
        '
        Me.scCompanies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scCompanies.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.scCompanies.Location = New System.Drawing.Point(3, 3)
        Me.scCompanies.Name = "scCompanies"
        Me.scCompanies.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scCompanies.Panel1
        '
        Me.scCompanies.Panel1.Controls.Add(Me.dgvCompanies)
        '
        'scCompanies.Panel2
        '
        Me.scCompanies.Panel2.Controls.Add(Me.tcCompany)
        Me.scCompanies.Size = New System.Drawing.Size(871, 503)
        Me.scCompanies.SplitterDistance = 243
        Me.scCompanies.TabIndex = 2
        '
        'dgvCompanies
        '
        Me.dgvCompanies.AllowUserToAddRows = False
        Me.dgvCompanies.AllowUserToDeleteRows = False
        Me.dgvCompanies.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCompanies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvCompanies.Location = New System.Drawing.Point(0, 0)
        Me.dgvCompanies.Name = "dgvCompanies"
        Me.dgvCompanies.ReadOnly = True
        Me.dgvCompanies.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvCompanies.Size = New System.Drawing.Size(871, 243)
        Me.dgvCompanies.TabIndex = 0
        '
        'tcCompany
        '
        Me.tcCompany.Controls.Add(Me.TabPage3)
        Me.tcCompany.Controls.Add(Me.TabPage4)
        Me.tcCompany.Controls.Add(Me.TabPage5)
        Me.tcCompany.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcCompany.Location = New System.Drawing.Point(0, 0)
        Me.tcCompany.Name = "tcCompany"
        Me.tcCompany.SelectedIndex = 0
        Me.tcCompany.Size = New System.Drawing.Size(871, 256)
        Me.tcCompany.TabIndex = 1
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.dgvCompanyAssignedProducts)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(863, 230)
        Me.TabPage3.TabIndex = 0
        Me.TabPage3.Text = "Assigned Products"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'dgvCompanyAssignedProducts
        '
        Me.dgvCompanyAssignedProducts.AllowUserToAddRows = False
        Me.dgvCompanyAssignedProducts.AllowUserToDeleteRows = False
        Me.dgvCompanyAssignedProducts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCompanyAssignedProducts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvCompanyAssignedProducts.Location = New System.Drawing.Point(3, 3)
        Me.dgvCompanyAssignedProducts.Name = "dgvCompanyAssignedProducts"
        Me.dgvCompanyAssignedProducts.ReadOnly = True
        Me.dgvCompanyAssignedProducts.Size = New System.Drawing.Size(857, 224)
        Me.dgvCompanyAssignedProducts.TabIndex = 1
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.dgvCompanyPriceExceptions)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(930, 298)
        Me.TabPage4.TabIndex = 1
        Me.TabPage4.Text = "Price Exceptions"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'dgvCompanyPriceExceptions
        '
        Me.dgvCompanyPriceExceptions.AllowUserToAddRows = False
        Me.dgvCompanyPriceExceptions.AllowUserToDeleteRows = False
        Me.dgvCompanyPriceExceptions.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCompanyPriceExceptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvCompanyPriceExceptions.Location = New System.Drawing.Point(3, 3)
        Me.dgvCompanyPriceExceptions.Name = "dgvCompanyPriceExceptions"
        Me.dgvCompanyPriceExceptions.ReadOnly = True
        Me.dgvCompanyPriceExceptions.Size = New System.Drawing.Size(924, 292)
        Me.dgvCompanyPriceExceptions.TabIndex = 1
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.dgvCompanyLinkedCompanies)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(930, 298)
        Me.TabPage5.TabIndex = 2
        Me.TabPage5.Text = "Linked Companies"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'dgvCompanyLinkedCompanies
        '
        Me.dgvCompanyLinkedCompanies.AllowUserToAddRows = False
        Me.dgvCompanyLinkedCompanies.AllowUserToDeleteRows = False
        Me.dgvCompanyLinkedCompanies.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCompanyLinkedCompanies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvCompanyLinkedCompanies.Location = New System.Drawing.Point(3, 3)
        Me.dgvCompanyLinkedCompanies.Name = "dgvCompanyLinkedCompanies"
        Me.dgvCompanyLinkedCompanies.ReadOnly = True
        Me.dgvCompanyLinkedCompanies.Size = New System.Drawing.Size(924, 292)
        Me.dgvCompanyLinkedCompanies.TabIndex = 1
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.dgvMeasures)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(877, 509)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Measures"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'dgvMeasures
        '
        Me.dgvMeasures.AllowUserToAddRows = False
        Me.dgvMeasures.AllowUserToDeleteRows = False
        Me.dgvMeasures.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvMeasures.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvMeasures.Location = New System.Drawing.Point(3, 3)
        Me.dgvMeasures.Name = "dgvMeasures"
        Me.dgvMeasures.ReadOnly = True
        Me.dgvMeasures.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvMeasures.Size = New System.Drawing.Size(871, 503)
        Me.dgvMeasures.TabIndex = 1
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.scProducts)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(877, 509)
        Me.TabPage6.TabIndex = 2
        Me.TabPage6.Text = "Products"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'scProducts
        '
        Me.scProducts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scProducts.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.scProducts.Location = New System.Drawing.Point(3, 3)
        Me.scProducts.Name = "scProducts"
        Me.scProducts.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scProducts.Panel1
        '
        Me.scProducts.Panel1.Controls.Add(Me.dgvProducts)
        '
        'scProducts.Panel2
        '
        Me.scProducts.Panel2.Controls.Add(Me.dgvProductUnitsOfMeasure)
        Me.scProducts.Size = New System.Drawing.Size(871, 503)
        Me.scProducts.SplitterDistance = 285
        Me.scProducts.TabIndex = 3
        '
        'dgvProducts
        '
        Me.dgvProducts.AllowUserToAddRows = False
        Me.dgvProducts.AllowUserToDeleteRows = False
        Me.dgvProducts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvProducts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvProducts.Location = New System.Drawing.Point(0, 0)
        Me.dgvProducts.Name = "dgvProducts"
        Me.dgvProducts.ReadOnly = True
        Me.dgvProducts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvProducts.Size = New System.Drawing.Size(871, 285)
        Me.dgvProducts.TabIndex = 2
        '
        'dgvProductUnitsOfMeasure
        '
        Me.dgvProductUnitsOfMeasure.AllowUserToAddRows = False
        Me.dgvProductUnitsOfMeasure.AllowUserToDeleteRows = False
        Me.dgvProductUnitsOfMeasure.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvProductUnitsOfMeasure.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvProductUnitsOfMeasure.Location = New System.Drawing.Point(0, 0)
        Me.dgvProductUnitsOfMeasure.Name = "dgvProductUnitsOfMeasure"
        Me.dgvProductUnitsOfMeasure.ReadOnly = True
        Me.dgvProductUnitsOfMeasure.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvProductUnitsOfMeasure.Size = New System.Drawing.Size(871, 214)
        Me.dgvProductUnitsOfMeasure.TabIndex = 3
        '
        'TabPage7
        '
        Me.TabPage7.Controls.Add(Me.SplitContainer1)
        Me.TabPage7.Location = New System.Drawing.Point(4, 22)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage7.Size = New System.Drawing.Size(877, 509)
        Me.TabPage7.TabIndex = 3
        Me.TabPage7.Text = "Specials"
        Me.TabPage7.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.dgvSpecials)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.tcSpecial)
        Me.SplitContainer1.Size = New System.Drawing.Size(871, 503)
        Me.SplitContainer1.SplitterDistance = 274
        Me.SplitContainer1.TabIndex = 0
        '
        'dgvSpecials
        '
        Me.dgvSpecials.AllowUserToAddRows = False
        Me.dgvSpecials.AllowUserToDeleteRows = False
        Me.dgvSpecials.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSpecials.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvSpecials.Location = New System.Drawing.Point(0, 0)
        Me.dgvSpecials.Name = "dgvSpecials"
        Me.dgvSpecials.ReadOnly = True
        Me.dgvSpecials.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvSpecials.Size = New System.Drawing.Size(871, 274)
        Me.dgvSpecials.TabIndex = 3
        '
        'tcSpecial
        '
        Me.tcSpecial.Controls.Add(Me.TabPage8)
        Me.tcSpecial.Controls.Add(Me.TabPage9)
        Me.tcSpecial.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcSpecial.Location = New System.Drawing.Point(0, 0)
        Me.tcSpecial.Name = "tcSpecial"
        Me.tcSpecial.SelectedIndex = 0
        Me.tcSpecial.Size = New System.Drawing.Size(871, 225)
        Me.tcSpecial.TabIndex = 0
        '
        'TabPage8
        '
        Me.TabPage8.Controls.Add(Me.dgvSpecialCompanies)
        Me.TabPage8.Location = New System.Drawing.Point(4, 22)
        Me.TabPage8.Name = "TabPage8"
        Me.TabPage8.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage8.Size = New System.Drawing.Size(863, 199)
        Me.TabPage8.TabIndex = 0
        Me.TabPage8.Text = "Companies"
        Me.TabPage8.UseVisualStyleBackColor = True
        '
        'dgvSpecialCompanies
        '
        Me.dgvSpecialCompanies.AllowUserToAddRows = False
        Me.dgvSpecialCompanies.AllowUserToDeleteRows = False
        Me.dgvSpecialCompanies.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSpecialCompanies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvSpecialCompanies.Location = New System.Drawing.Point(3, 3)
        Me.dgvSpecialCompanies.Name = "dgvSpecialCompanies"
        Me.dgvSpecialCompanies.ReadOnly = True
        Me.dgvSpecialCompanies.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvSpecialCompanies.Size = New System.Drawing.Size(857, 193)
        Me.dgvSpecialCompanies.TabIndex = 4
        '
        'TabPage9
        '
        Me.TabPage9.Controls.Add(Me.dgvSpecialProducts)
        Me.TabPage9.Location = New System.Drawing.Point(4, 22)
        Me.TabPage9.Name = "TabPage9"
        Me.TabPage9.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage9.Size = New System.Drawing.Size(863, 199)
        Me.TabPage9.TabIndex = 1
        Me.TabPage9.Text = "Products"
        Me.TabPage9.UseVisualStyleBackColor = True
        '
        'dgvSpecialProducts
        '
        Me.dgvSpecialProducts.AllowUserToAddRows = False
        Me.dgvSpecialProducts.AllowUserToDeleteRows = False
        Me.dgvSpecialProducts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSpecialProducts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvSpecialProducts.Location = New System.Drawing.Point(3, 3)
        Me.dgvSpecialProducts.Name = "dgvSpecialProducts"
        Me.dgvSpecialProducts.ReadOnly = True
        Me.dgvSpecialProducts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvSpecialProducts.Size = New System.Drawing.Size(857, 193)
        Me.dgvSpecialProducts.TabIndex = 6
        '
        'TabPage10
        '
        Me.TabPage10.Controls.Add(Me.dgvPriceListProducts)
        Me.TabPage10.Controls.Add(Me.cmbPriceListLevel)
        Me.TabPage10.Location = New System.Drawing.Point(4, 22)
        Me.TabPage10.Name = "TabPage10"
        Me.TabPage10.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage10.Size = New System.Drawing.Size(877, 509)
        Me.TabPage10.TabIndex = 4
        Me.TabPage10.Text = "Price Lists"
        Me.TabPage10.UseVisualStyleBackColor = True
        '
        'dgvPriceListProducts
        '
        Me.dgvPriceListProducts.AllowUserToAddRows = False
        Me.dgvPriceListProducts.AllowUserToDeleteRows = False
        Me.dgvPriceListProducts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvPriceListProducts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvPriceListProducts.Location = New System.Drawing.Point(3, 24)
        Me.dgvPriceListProducts.Name = "dgvPriceListProducts"
        Me.dgvPriceListProducts.ReadOnly = True
        Me.dgvPriceListProducts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvPriceListProducts.Size = New System.Drawing.Size(871, 482)
        Me.dgvPriceListProducts.TabIndex = 6
        '
        'cmbPriceListLevel
        '
        Me.cmbPriceListLevel.Dock = System.Windows.Forms.DockStyle.Top
        Me.cmbPriceListLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPriceListLevel.FormattingEnabled = True
        Me.cmbPriceListLevel.Location = New System.Drawing.Point(3, 3)
        Me.cmbPriceListLevel.Name = "cmbPriceListLevel"
        Me.cmbPriceListLevel.Size = New System.Drawing.Size(871, 21)
        Me.cmbPriceListLevel.TabIndex = 0
        '
        'TabPage11
        '
        Me.TabPage11.Controls.Add(Me.SplitContainer2)
        Me.TabPage11.Location = New System.Drawing.Point(4, 22)
        Me.TabPage11.Name = "TabPage11"
        Me.TabPage11.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage11.Size = New System.Drawing.Size(944, 577)
        Me.TabPage11.TabIndex = 5
        Me.TabPage11.Text = "Order Templates"
        Me.TabPage11.UseVisualStyleBackColor = True
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.dgvTemplates)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.dgvTemplateItems)
        Me.SplitContainer2.Size = New System.Drawing.Size(938, 571)
        Me.SplitContainer2.SplitterDistance = 329
        Me.SplitContainer2.TabIndex = 0
        '
        'dgvTemplates
        '
        Me.dgvTemplates.AllowUserToAddRows = False
        Me.dgvTemplates.AllowUserToDeleteRows = False
        Me.dgvTemplates.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTemplates.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvTemplates.Location = New System.Drawing.Point(0, 0)
        Me.dgvTemplates.Name = "dgvTemplates"
        Me.dgvTemplates.ReadOnly = True
        Me.dgvTemplates.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvTemplates.Size = New System.Drawing.Size(938, 329)
        Me.dgvTemplates.TabIndex = 6
        '
        'dgvTemplateItems
        '
        Me.dgvTemplateItems.AllowUserToAddRows = False
        Me.dgvTemplateItems.AllowUserToDeleteRows = False
        Me.dgvTemplateItems.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTemplateItems.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvTemplateItems.Location = New System.Drawing.Point(0, 0)
        Me.dgvTemplateItems.Name = "dgvTemplateItems"
        Me.dgvTemplateItems.ReadOnly = True
        Me.dgvTemplateItems.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvTemplateItems.Size = New System.Drawing.Size(938, 238)
        Me.dgvTemplateItems.TabIndex = 5
        '
        'frmSmsWebDataView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(952, 603)
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "frmSmsWebDataView"
        Me.Text = "SMS Web Data"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.scCompanies.Panel1.ResumeLayout(False)
        Me.scCompanies.Panel2.ResumeLayout(False)
        CType(Me.scCompanies, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scCompanies.ResumeLayout(False)
        CType(Me.dgvCompanies, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcCompany.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        CType(Me.dgvCompanyAssignedProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        CType(Me.dgvCompanyPriceExceptions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage5.ResumeLayout(False)
        CType(Me.dgvCompanyLinkedCompanies, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.dgvMeasures, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage6.ResumeLayout(False)
        Me.scProducts.Panel1.ResumeLayout(False)
        Me.scProducts.Panel2.ResumeLayout(False)
        CType(Me.scProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scProducts.ResumeLayout(False)
        CType(Me.dgvProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvProductUnitsOfMeasure, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage7.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.dgvSpecials, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcSpecial.ResumeLayout(False)
        Me.TabPage8.ResumeLayout(False)
        CType(Me.dgvSpecialCompanies, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage9.ResumeLayout(False)
        CType(Me.dgvSpecialProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage10.ResumeLayout(False)
        CType(Me.dgvPriceListProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage11.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.dgvTemplates, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvTemplateItems, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents dgvCompanies As System.Windows.Forms.DataGridView
    Friend WithEvents scCompanies As System.Windows.Forms.SplitContainer
    Friend WithEvents tcCompany As System.Windows.Forms.TabControl
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents dgvCompanyAssignedProducts As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents dgvCompanyPriceExceptions As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents dgvCompanyLinkedCompanies As System.Windows.Forms.DataGridView
    Friend WithEvents dgvMeasures As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents dgvProducts As System.Windows.Forms.DataGridView
    Friend WithEvents scProducts As System.Windows.Forms.SplitContainer
    Friend WithEvents dgvProductUnitsOfMeasure As System.Windows.Forms.DataGridView
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents dgvSpecials As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage7 As System.Windows.Forms.TabPage
    Friend WithEvents tcSpecial As System.Windows.Forms.TabControl
    Friend WithEvents TabPage8 As System.Windows.Forms.TabPage
    Friend WithEvents dgvSpecialCompanies As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage9 As System.Windows.Forms.TabPage
    Friend WithEvents dgvTemplateItems As System.Windows.Forms.DataGridView
    Friend WithEvents dgvSpecialProducts As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage10 As System.Windows.Forms.TabPage
    Friend WithEvents cmbPriceListLevel As System.Windows.Forms.ComboBox
    Friend WithEvents dgvPriceListProducts As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage11 As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents dgvTemplates As System.Windows.Forms.DataGridView
End Class
