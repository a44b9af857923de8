Partial Class frmSimplification
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadFeaturesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveSimplifiedFeaturesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadSimplificationSliceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveSimplificationSliceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExperimentalToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecordRemoveAnglesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoSimplifyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoCentralizeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.panelOptions = New System.Windows.Forms.Panel()
        Me.panelControl = New System.Windows.Forms.Panel()
        Me.radSelect = New System.Windows.Forms.RadioButton()
        Me.radPan = New System.Windows.Forms.RadioButton()
        Me.radZoom = New System.Windows.Forms.RadioButton()
        Me.radTest = New System.Windows.Forms.RadioButton()
        Me.radExpand = New System.Windows.Forms.RadioButton()
        Me.radCollapse = New System.Windows.Forms.RadioButton()
        Me.radSmoothTuticLapaine = New System.Windows.Forms.RadioButton()
        Me.radSmoothExpand = New System.Windows.Forms.RadioButton()
        Me.checkShowOriginal = New System.Windows.Forms.CheckBox()
        Me.panelSimplificationControls = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.textTolerance = New System.Windows.Forms.TextBox()
        Me.lblUnits = New System.Windows.Forms.Label()
        Me.panelTrackBar = New System.Windows.Forms.Panel()
        Me.trackTolerance = New System.Windows.Forms.TrackBar()
        Me.checkAutoSimplify = New System.Windows.Forms.CheckBox()
        Me.btnSimplify = New System.Windows.Forms.Button()
        Me.btnRestore = New System.Windows.Forms.Button()
        Me.tabGroupLeft = New System.Windows.Forms.TabControl()
        Me.tabScale = New System.Windows.Forms.TabPage()
        Me.grpCurrentScale = New System.Windows.Forms.GroupBox()
        Me.lblScale = New System.Windows.Forms.Label()
        Me.lblPPI = New System.Windows.Forms.Label()
        Me.txtPPI = New System.Windows.Forms.MaskedTextBox()
        Me.grpTargetScale = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtTargetScale = New System.Windows.Forms.MaskedTextBox()
        Me.btnZoomToTargetScale = New System.Windows.Forms.Button()
        Me.tabOptions = New System.Windows.Forms.TabPage()
        Me.grpDisplacementMetric = New System.Windows.Forms.GroupBox()
        Me.cmbMethod = New System.Windows.Forms.ComboBox()
        Me.grpAreaField = New System.Windows.Forms.GroupBox()
        Me.cmbAreaField = New System.Windows.Forms.ComboBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblMinAngle = New System.Windows.Forms.Label()
        Me.udMinAngle = New System.Windows.Forms.NumericUpDown()
        Me.lblMaxPoints = New System.Windows.Forms.Label()
        Me.udMaxPoints = New System.Windows.Forms.NumericUpDown()
        Me.btnRemoveAngles = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkShowReferenceCircle = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtCircleSize = New System.Windows.Forms.TextBox()
        Me.lblCircleUnits = New System.Windows.Forms.Label()
        Me.tabTargets = New System.Windows.Forms.TabPage()
        Me.flowTargets = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.panelErrorMetrics = New System.Windows.Forms.Panel()
        Me.dgvErrorMetrics = New System.Windows.Forms.DataGridView()
        Me.colFID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colState = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.panelErrorTitleBar = New System.Windows.Forms.Panel()
        Me.lblAsteriskExplanation = New System.Windows.Forms.Label()
        Me.btnForceErrorCalc = New System.Windows.Forms.Button()
        Me.lblErrorMetrics = New System.Windows.Forms.Label()
        Me.panelMap = New System.Windows.Forms.Panel()
        Me.mapMain = New DotSpatial.Controls.Map()
        Me.toolTipManager = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.panelOptions.SuspendLayout()
        Me.panelControl.SuspendLayout()
        Me.panelSimplificationControls.SuspendLayout()
        Me.panelTrackBar.SuspendLayout()
        CType(Me.trackTolerance, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabGroupLeft.SuspendLayout()
        Me.tabScale.SuspendLayout()
        Me.grpCurrentScale.SuspendLayout()
        Me.grpTargetScale.SuspendLayout()
        Me.tabOptions.SuspendLayout()
        Me.grpDisplacementMetric.SuspendLayout()
        Me.grpAreaField.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.udMinAngle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.udMaxPoints, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.tabTargets.SuspendLayout()
        Me.panelErrorMetrics.SuspendLayout()
        CType(Me.dgvErrorMetrics, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panelErrorTitleBar.SuspendLayout()
        Me.panelMap.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ExperimentalToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1184, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoadFeaturesToolStripMenuItem, Me.SaveSimplifiedFeaturesToolStripMenuItem, Me.LoadSimplificationSliceToolStripMenuItem, Me.SaveSimplificationSliceToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'LoadFeaturesToolStripMenuItem
        '
        Me.LoadFeaturesToolStripMenuItem.Name = "LoadFeaturesToolStripMenuItem"
        Me.LoadFeaturesToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.LoadFeaturesToolStripMenuItem.Text = "Load Features"
        '
        'SaveSimplifiedFeaturesToolStripMenuItem
        '
        Me.SaveSimplifiedFeaturesToolStripMenuItem.Name = "SaveSimplifiedFeaturesToolStripMenuItem"
        Me.SaveSimplifiedFeaturesToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.SaveSimplifiedFeaturesToolStripMenuItem.Text = "Save Simplified Features"
        '
        'LoadSimplificationSliceToolStripMenuItem
        '
        Me.LoadSimplificationSliceToolStripMenuItem.Name = "LoadSimplificationSliceToolStripMenuItem"
        Me.LoadSimplificationSliceToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.LoadSimplificationSliceToolStripMenuItem.Text = "Load Simplification Slice"
        '
        'SaveSimplificationSliceToolStripMenuItem
        '
        Me.SaveSimplificationSliceToolStripMenuItem.Name = "SaveSimplificationSliceToolStripMenuItem"
        Me.SaveSimplificationSliceToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.SaveSimplificationSliceToolStripMenuItem.Text = "Save Simplification Slice"
        '
        'ExperimentalToolStripMenuItem
        '
        Me.ExperimentalToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RecordRemoveAnglesToolStripMenuItem, Me.AutoSimplifyToolStripMenuItem, Me.AutoCentralizeToolStripMenuItem})
        Me.ExperimentalToolStripMenuItem.Name = "ExperimentalToolStripMenuItem"
        Me.ExperimentalToolStripMenuItem.Size = New System.Drawing.Size(87, 20)
        Me.ExperimentalToolStripMenuItem.Text = "&Experimental"
        '
        'RecordRemoveAnglesToolStripMenuItem
        '
        Me.RecordRemoveAnglesToolStripMenuItem.Name = "RecordRemoveAnglesToolStripMenuItem"
        Me.RecordRemoveAnglesToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.RecordRemoveAnglesToolStripMenuItem.Text = "Record Remove Angles"
        '
        'AutoSimplifyToolStripMenuItem
        '
        Me.AutoSimplifyToolStripMenuItem.Name = "AutoSimplifyToolStripMenuItem"
        Me.AutoSimplifyToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.AutoSimplifyToolStripMenuItem.Text = "Auto Simplify"
        '
        'AutoCentralizeToolStripMenuItem
        '
        Me.AutoCentralizeToolStripMenuItem.Name = "AutoCentralizeToolStripMenuItem"
        Me.AutoCentralizeToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.AutoCentralizeToolStripMenuItem.Text = "Auto Centralize"
        '
        'panelOptions
        '
        Me.panelOptions.Controls.Add(Me.panelControl)
        Me.panelOptions.Controls.Add(Me.lblStatus)
        Me.panelOptions.Controls.Add(Me.lblProgress)
        Me.panelOptions.Dock = System.Windows.Forms.DockStyle.Left
        Me.panelOptions.Location = New System.Drawing.Point(0, 24)
        Me.panelOptions.Name = "panelOptions"
        Me.panelOptions.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.panelOptions.Size = New System.Drawing.Size(320, 737)
        Me.panelOptions.TabIndex = 1
        '
        'panelControl
        '
        Me.panelControl.Controls.Add(Me.radSelect)
        Me.panelControl.Controls.Add(Me.radPan)
        Me.panelControl.Controls.Add(Me.radZoom)
        Me.panelControl.Controls.Add(Me.radTest)
        Me.panelControl.Controls.Add(Me.radExpand)
        Me.panelControl.Controls.Add(Me.radCollapse)
        Me.panelControl.Controls.Add(Me.radSmoothTuticLapaine)
        Me.panelControl.Controls.Add(Me.radSmoothExpand)
        Me.panelControl.Controls.Add(Me.checkShowOriginal)
        Me.panelControl.Controls.Add(Me.panelSimplificationControls)
        Me.panelControl.Controls.Add(Me.btnRestore)
        Me.panelControl.Controls.Add(Me.tabGroupLeft)
        Me.panelControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelControl.Enabled = False
        Me.panelControl.Location = New System.Drawing.Point(0, 0)
        Me.panelControl.Name = "panelControl"
        Me.panelControl.Size = New System.Drawing.Size(315, 657)
        Me.panelControl.TabIndex = 0
        '
        'radSelect
        '
        Me.radSelect.AutoSize = True
        Me.radSelect.Location = New System.Drawing.Point(8, 8)
        Me.radSelect.Name = "radSelect"
        Me.radSelect.Size = New System.Drawing.Size(55, 17)
        Me.radSelect.TabIndex = 0
        Me.radSelect.TabStop = True
        Me.radSelect.Text = "Select"
        Me.radSelect.UseVisualStyleBackColor = True
        '
        'radPan
        '
        Me.radPan.AutoSize = True
        Me.radPan.Location = New System.Drawing.Point(8, 31)
        Me.radPan.Name = "radPan"
        Me.radPan.Size = New System.Drawing.Size(44, 17)
        Me.radPan.TabIndex = 1
        Me.radPan.TabStop = True
        Me.radPan.Text = "Pan"
        Me.radPan.UseVisualStyleBackColor = True
        '
        'radZoom
        '
        Me.radZoom.AutoSize = True
        Me.radZoom.Location = New System.Drawing.Point(8, 54)
        Me.radZoom.Name = "radZoom"
        Me.radZoom.Size = New System.Drawing.Size(52, 17)
        Me.radZoom.TabIndex = 2
        Me.radZoom.TabStop = True
        Me.radZoom.Text = "Zoom"
        Me.radZoom.UseVisualStyleBackColor = True
        '
        'radTest
        '
        Me.radTest.AutoSize = True
        Me.radTest.Location = New System.Drawing.Point(8, 77)
        Me.radTest.Name = "radTest"
        Me.radTest.Size = New System.Drawing.Size(113, 17)
        Me.radTest.TabIndex = 3
        Me.radTest.TabStop = True
        Me.radTest.Text = "Test Nearest Edge"
        Me.radTest.UseVisualStyleBackColor = True
        '
        'radExpand
        '
        Me.radExpand.AutoSize = True
        Me.radExpand.Location = New System.Drawing.Point(150, 8)
        Me.radExpand.Name = "radExpand"
        Me.radExpand.Size = New System.Drawing.Size(85, 17)
        Me.radExpand.TabIndex = 4
        Me.radExpand.TabStop = True
        Me.radExpand.Text = "Expand Node"
        Me.radExpand.UseVisualStyleBackColor = True
        '
        'radCollapse
        '
        Me.radCollapse.AutoSize = True
        Me.radCollapse.Location = New System.Drawing.Point(150, 31)
        Me.radCollapse.Name = "radCollapse"
        Me.radCollapse.Size = New System.Drawing.Size(108, 17)
        Me.radCollapse.TabIndex = 5
        Me.radCollapse.TabStop = True
        Me.radCollapse.Text = "Collapse Segment"
        Me.radCollapse.UseVisualStyleBackColor = True
        '
        'radSmoothTuticLapaine
        '
        Me.radSmoothTuticLapaine.AutoSize = True
        Me.radSmoothTuticLapaine.Location = New System.Drawing.Point(150, 54)
        Me.radSmoothTuticLapaine.Name = "radSmoothTuticLapaine"
        Me.radSmoothTuticLapaine.Size = New System.Drawing.Size(128, 17)
        Me.radSmoothTuticLapaine.TabIndex = 6
        Me.radSmoothTuticLapaine.TabStop = True
        Me.radSmoothTuticLapaine.Text = "Tutic-Lapaine Smooth"
        Me.radSmoothTuticLapaine.UseVisualStyleBackColor = True
        '
        'radSmoothExpand
        '
        Me.radSmoothExpand.AutoSize = True
        Me.radSmoothExpand.Location = New System.Drawing.Point(150, 77)
        Me.radSmoothExpand.Name = "radSmoothExpand"
        Me.radSmoothExpand.Size = New System.Drawing.Size(95, 17)
        Me.radSmoothExpand.TabIndex = 7
        Me.radSmoothExpand.TabStop = True
        Me.radSmoothExpand.Text = "Smooth Expand"
        Me.radSmoothExpand.UseVisualStyleBackColor = True
        '
        'checkShowOriginal
        '
        Me.checkShowOriginal.AutoSize = True
        Me.checkShowOriginal.Checked = True
        Me.checkShowOriginal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.checkShowOriginal.Location = New System.Drawing.Point(8, 104)
        Me.checkShowOriginal.Name = "checkShowOriginal"
        Me.checkShowOriginal.Size = New System.Drawing.Size(125, 17)
        Me.checkShowOriginal.TabIndex = 8
        Me.checkShowOriginal.Text = "Show Original Edges"
        Me.checkShowOriginal.UseVisualStyleBackColor = True
        '
        'panelSimplificationControls
        '
        Me.panelSimplificationControls.Controls.Add(Me.Label1)
        Me.panelSimplificationControls.Controls.Add(Me.textTolerance)
        Me.panelSimplificationControls.Controls.Add(Me.lblUnits)
        Me.panelSimplificationControls.Controls.Add(Me.panelTrackBar)
        Me.panelSimplificationControls.Controls.Add(Me.checkAutoSimplify)
        Me.panelSimplificationControls.Controls.Add(Me.btnSimplify)
        Me.panelSimplificationControls.Enabled = False
        Me.panelSimplificationControls.Location = New System.Drawing.Point(0, 127)
        Me.panelSimplificationControls.Name = "panelSimplificationControls"
        Me.panelSimplificationControls.Size = New System.Drawing.Size(315, 115)
        Me.panelSimplificationControls.TabIndex = 9
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Tolerance:"
        '
        'textTolerance
        '
        Me.textTolerance.Location = New System.Drawing.Point(72, 5)
        Me.textTolerance.Name = "textTolerance"
        Me.textTolerance.Size = New System.Drawing.Size(140, 20)
        Me.textTolerance.TabIndex = 1
        '
        'lblUnits
        '
        Me.lblUnits.AutoSize = True
        Me.lblUnits.Location = New System.Drawing.Point(218, 8)
        Me.lblUnits.Name = "lblUnits"
        Me.lblUnits.Size = New System.Drawing.Size(62, 13)
        Me.lblUnits.TabIndex = 2
        Me.lblUnits.Text = "(sq. units)"
        '
        'panelTrackBar
        '
        Me.panelTrackBar.Controls.Add(Me.trackTolerance)
        Me.panelTrackBar.Location = New System.Drawing.Point(0, 30)
        Me.panelTrackBar.Name = "panelTrackBar"
        Me.panelTrackBar.Size = New System.Drawing.Size(315, 45)
        Me.panelTrackBar.TabIndex = 3
        '
        'trackTolerance
        '
        Me.trackTolerance.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trackTolerance.Location = New System.Drawing.Point(0, 0)
        Me.trackTolerance.Name = "trackTolerance"
        Me.trackTolerance.Size = New System.Drawing.Size(315, 45)
        Me.trackTolerance.TabIndex = 0
        '
        'checkAutoSimplify
        '
        Me.checkAutoSimplify.AutoSize = True
        Me.checkAutoSimplify.Location = New System.Drawing.Point(8, 85)
        Me.checkAutoSimplify.Name = "checkAutoSimplify"
        Me.checkAutoSimplify.Size = New System.Drawing.Size(88, 17)
        Me.checkAutoSimplify.TabIndex = 4
        Me.checkAutoSimplify.Text = "Auto-simplify"
        Me.checkAutoSimplify.UseVisualStyleBackColor = True
        '
        'btnSimplify
        '
        Me.btnSimplify.Location = New System.Drawing.Point(218, 81)
        Me.btnSimplify.Name = "btnSimplify"
        Me.btnSimplify.Size = New System.Drawing.Size(87, 23)
        Me.btnSimplify.TabIndex = 5
        Me.btnSimplify.Text = "Simplify"
        Me.btnSimplify.UseVisualStyleBackColor = True
        '
        'btnRestore
        '
        Me.btnRestore.Location = New System.Drawing.Point(218, 248)
        Me.btnRestore.Name = "btnRestore"
        Me.btnRestore.Size = New System.Drawing.Size(87, 23)
        Me.btnRestore.TabIndex = 10
        Me.btnRestore.Text = "Restore"
        Me.btnRestore.UseVisualStyleBackColor = True
        '
        'tabGroupLeft
        '
        Me.tabGroupLeft.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabGroupLeft.Controls.Add(Me.tabScale)
        Me.tabGroupLeft.Controls.Add(Me.tabOptions)
        Me.tabGroupLeft.Controls.Add(Me.tabTargets)
        Me.tabGroupLeft.Location = New System.Drawing.Point(0, 283)
        Me.tabGroupLeft.Name = "tabGroupLeft"
        Me.tabGroupLeft.SelectedIndex = 0
        Me.tabGroupLeft.Size = New System.Drawing.Size(315, 374)
        Me.tabGroupLeft.TabIndex = 11
        '
        'tabScale
        '
        Me.tabScale.Controls.Add(Me.grpCurrentScale)
        Me.tabScale.Controls.Add(Me.lblPPI)
        Me.tabScale.Controls.Add(Me.txtPPI)
        Me.tabScale.Controls.Add(Me.grpTargetScale)
        Me.tabScale.Location = New System.Drawing.Point(4, 22)
        Me.tabScale.Name = "tabScale"
        Me.tabScale.Padding = New System.Windows.Forms.Padding(3)
        Me.tabScale.Size = New System.Drawing.Size(307, 348)
        Me.tabScale.TabIndex = 0
        Me.tabScale.Text = "Scale"
        Me.tabScale.UseVisualStyleBackColor = True
        '
        'grpCurrentScale
        '
        Me.grpCurrentScale.Controls.Add(Me.lblScale)
        Me.grpCurrentScale.Location = New System.Drawing.Point(6, 6)
        Me.grpCurrentScale.Name = "grpCurrentScale"
        Me.grpCurrentScale.Size = New System.Drawing.Size(295, 150)
        Me.grpCurrentScale.TabIndex = 0
        Me.grpCurrentScale.TabStop = False
        Me.grpCurrentScale.Text = "Current Scale"
        '
        'lblScale
        '
        Me.lblScale.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblScale.Location = New System.Drawing.Point(3, 16)
        Me.lblScale.Name = "lblScale"
        Me.lblScale.Size = New System.Drawing.Size(289, 131)
        Me.lblScale.TabIndex = 0
        Me.lblScale.Text = "Map Scale:"
        '
        'lblPPI
        '
        Me.lblPPI.AutoSize = True
        Me.lblPPI.Location = New System.Drawing.Point(6, 166)
        Me.lblPPI.Name = "lblPPI"
        Me.lblPPI.Size = New System.Drawing.Size(65, 13)
        Me.lblPPI.TabIndex = 1
        Me.lblPPI.Text = "Screen PPI:"
        '
        'txtPPI
        '
        Me.txtPPI.Location = New System.Drawing.Point(80, 163)
        Me.txtPPI.Name = "txtPPI"
        Me.txtPPI.Size = New System.Drawing.Size(60, 20)
        Me.txtPPI.TabIndex = 2
        '
        'grpTargetScale
        '
        Me.grpTargetScale.Controls.Add(Me.Label3)
        Me.grpTargetScale.Controls.Add(Me.txtTargetScale)
        Me.grpTargetScale.Controls.Add(Me.btnZoomToTargetScale)
        Me.grpTargetScale.Location = New System.Drawing.Point(6, 192)
        Me.grpTargetScale.Name = "grpTargetScale"
        Me.grpTargetScale.Size = New System.Drawing.Size(295, 55)
        Me.grpTargetScale.TabIndex = 3
        Me.grpTargetScale.TabStop = False
        Me.grpTargetScale.Text = "Target Scale"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(16, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "1:"
        '
        'txtTargetScale
        '
        Me.txtTargetScale.Location = New System.Drawing.Point(25, 21)
        Me.txtTargetScale.Name = "txtTargetScale"
        Me.txtTargetScale.Size = New System.Drawing.Size(100, 20)
        Me.txtTargetScale.TabIndex = 1
        Me.txtTargetScale.Text = "100000"
        '
        'btnZoomToTargetScale
        '
        Me.btnZoomToTargetScale.Location = New System.Drawing.Point(135, 19)
        Me.btnZoomToTargetScale.Name = "btnZoomToTargetScale"
        Me.btnZoomToTargetScale.Size = New System.Drawing.Size(150, 23)
        Me.btnZoomToTargetScale.TabIndex = 2
        Me.btnZoomToTargetScale.Text = "Zoom to Target Scale"
        Me.btnZoomToTargetScale.UseVisualStyleBackColor = True
        '
        'tabOptions
        '
        Me.tabOptions.Controls.Add(Me.grpDisplacementMetric)
        Me.tabOptions.Controls.Add(Me.grpAreaField)
        Me.tabOptions.Controls.Add(Me.FlowLayoutPanel1)
        Me.tabOptions.Controls.Add(Me.GroupBox1)
        Me.tabOptions.Location = New System.Drawing.Point(4, 22)
        Me.tabOptions.Name = "tabOptions"
        Me.tabOptions.Padding = New System.Windows.Forms.Padding(3)
        Me.tabOptions.Size = New System.Drawing.Size(307, 348)
        Me.tabOptions.TabIndex = 1
        Me.tabOptions.Text = "Options"
        Me.tabOptions.UseVisualStyleBackColor = True
        '
        'grpDisplacementMetric
        '
        Me.grpDisplacementMetric.Controls.Add(Me.cmbMethod)
        Me.grpDisplacementMetric.Location = New System.Drawing.Point(6, 6)
        Me.grpDisplacementMetric.Name = "grpDisplacementMetric"
        Me.grpDisplacementMetric.Size = New System.Drawing.Size(295, 50)
        Me.grpDisplacementMetric.TabIndex = 0
        Me.grpDisplacementMetric.TabStop = False
        Me.grpDisplacementMetric.Text = "Displacement Metric"
        '
        'cmbMethod
        '
        Me.cmbMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMethod.FormattingEnabled = True
        Me.cmbMethod.Location = New System.Drawing.Point(6, 19)
        Me.cmbMethod.Name = "cmbMethod"
        Me.cmbMethod.Size = New System.Drawing.Size(283, 21)
        Me.cmbMethod.TabIndex = 0
        '
        'grpAreaField
        '
        Me.grpAreaField.Controls.Add(Me.cmbAreaField)
        Me.grpAreaField.Location = New System.Drawing.Point(6, 62)
        Me.grpAreaField.Name = "grpAreaField"
        Me.grpAreaField.Size = New System.Drawing.Size(295, 50)
        Me.grpAreaField.TabIndex = 1
        Me.grpAreaField.TabStop = False
        Me.grpAreaField.Text = "Area Field"
        '
        'cmbAreaField
        '
        Me.cmbAreaField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAreaField.FormattingEnabled = True
        Me.cmbAreaField.Location = New System.Drawing.Point(6, 19)
        Me.cmbAreaField.Name = "cmbAreaField"
        Me.cmbAreaField.Size = New System.Drawing.Size(283, 21)
        Me.cmbAreaField.TabIndex = 0
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.lblMinAngle)
        Me.FlowLayoutPanel1.Controls.Add(Me.udMinAngle)
        Me.FlowLayoutPanel1.Controls.Add(Me.lblMaxPoints)
        Me.FlowLayoutPanel1.Controls.Add(Me.udMaxPoints)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnRemoveAngles)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(6, 118)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(295, 58)
        Me.FlowLayoutPanel1.TabIndex = 2
        '
        'lblMinAngle
        '
        Me.lblMinAngle.AutoSize = True
        Me.lblMinAngle.Location = New System.Drawing.Point(3, 0)
        Me.lblMinAngle.Name = "lblMinAngle"
        Me.lblMinAngle.Size = New System.Drawing.Size(57, 13)
        Me.lblMinAngle.TabIndex = 0
        Me.lblMinAngle.Text = "Min Angle:"
        '
        'udMinAngle
        '
        Me.udMinAngle.Location = New System.Drawing.Point(66, 3)
        Me.udMinAngle.Maximum = New Decimal(New Integer() {180, 0, 0, 0})
        Me.udMinAngle.Name = "udMinAngle"
        Me.udMinAngle.Size = New System.Drawing.Size(50, 20)
        Me.udMinAngle.TabIndex = 1
        Me.udMinAngle.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'lblMaxPoints
        '
        Me.lblMaxPoints.AutoSize = True
        Me.lblMaxPoints.Location = New System.Drawing.Point(122, 0)
        Me.lblMaxPoints.Name = "lblMaxPoints"
        Me.lblMaxPoints.Size = New System.Drawing.Size(62, 13)
        Me.lblMaxPoints.TabIndex = 2
        Me.lblMaxPoints.Text = "Max Points:"
        '
        'udMaxPoints
        '
        Me.udMaxPoints.Location = New System.Drawing.Point(190, 3)
        Me.udMaxPoints.Name = "udMaxPoints"
        Me.udMaxPoints.Size = New System.Drawing.Size(50, 20)
        Me.udMaxPoints.TabIndex = 3
        Me.udMaxPoints.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'btnRemoveAngles
        '
        Me.btnRemoveAngles.Location = New System.Drawing.Point(3, 29)
        Me.btnRemoveAngles.Name = "btnRemoveAngles"
        Me.btnRemoveAngles.Size = New System.Drawing.Size(130, 23)
        Me.btnRemoveAngles.TabIndex = 4
        Me.btnRemoveAngles.Text = "Remove Sharp Angles"
        Me.btnRemoveAngles.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkShowReferenceCircle)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtCircleSize)
        Me.GroupBox1.Controls.Add(Me.lblCircleUnits)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 182)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(295, 75)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Reference Circle"
        '
        'chkShowReferenceCircle
        '
        Me.chkShowReferenceCircle.AutoSize = True
        Me.chkShowReferenceCircle.Location = New System.Drawing.Point(6, 19)
        Me.chkShowReferenceCircle.Name = "chkShowReferenceCircle"
        Me.chkShowReferenceCircle.Size = New System.Drawing.Size(135, 17)
        Me.chkShowReferenceCircle.TabIndex = 0
        Me.chkShowReferenceCircle.Text = "Show Reference Circle"
        Me.chkShowReferenceCircle.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 46)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(52, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Diameter:"
        '
        'txtCircleSize
        '
        Me.txtCircleSize.Location = New System.Drawing.Point(64, 43)
        Me.txtCircleSize.Name = "txtCircleSize"
        Me.txtCircleSize.Size = New System.Drawing.Size(80, 20)
        Me.txtCircleSize.TabIndex = 2
        Me.txtCircleSize.Text = "1000"
        '
        'lblCircleUnits
        '
        Me.lblCircleUnits.AutoSize = True
        Me.lblCircleUnits.Location = New System.Drawing.Point(150, 46)
        Me.lblCircleUnits.Name = "lblCircleUnits"
        Me.lblCircleUnits.Size = New System.Drawing.Size(30, 13)
        Me.lblCircleUnits.TabIndex = 3
        Me.lblCircleUnits.Text = "units"
        '
        'tabTargets
        '
        Me.tabTargets.Controls.Add(Me.flowTargets)
        Me.tabTargets.Controls.Add(Me.Label2)
        Me.tabTargets.Location = New System.Drawing.Point(4, 22)
        Me.tabTargets.Name = "tabTargets"
        Me.tabTargets.Padding = New System.Windows.Forms.Padding(3)
        Me.tabTargets.Size = New System.Drawing.Size(307, 348)
        Me.tabTargets.TabIndex = 2
        Me.tabTargets.Text = "Targets"
        Me.tabTargets.UseVisualStyleBackColor = True
        '
        'flowTargets
        '
        Me.flowTargets.AutoScroll = True
        Me.flowTargets.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flowTargets.Location = New System.Drawing.Point(3, 16)
        Me.flowTargets.Name = "flowTargets"
        Me.flowTargets.Size = New System.Drawing.Size(301, 329)
        Me.flowTargets.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Location = New System.Drawing.Point(3, 3)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(117, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Target Error Metrics"
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 657)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(315, 60)
        Me.lblStatus.TabIndex = 1
        '
        'lblProgress
        '
        Me.lblProgress.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblProgress.Location = New System.Drawing.Point(0, 717)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(315, 20)
        Me.lblProgress.TabIndex = 2
        '
        'panelErrorMetrics
        '
        Me.panelErrorMetrics.Controls.Add(Me.dgvErrorMetrics)
        Me.panelErrorMetrics.Controls.Add(Me.panelErrorTitleBar)
        Me.panelErrorMetrics.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panelErrorMetrics.Location = New System.Drawing.Point(320, 641)
        Me.panelErrorMetrics.Name = "panelErrorMetrics"
        Me.panelErrorMetrics.Size = New System.Drawing.Size(864, 120)
        Me.panelErrorMetrics.TabIndex = 2
        '
        'dgvErrorMetrics
        '
        Me.dgvErrorMetrics.AllowUserToAddRows = False
        Me.dgvErrorMetrics.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvErrorMetrics.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvErrorMetrics.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colFID, Me.colState})
        Me.dgvErrorMetrics.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvErrorMetrics.Location = New System.Drawing.Point(0, 23)
        Me.dgvErrorMetrics.Name = "dgvErrorMetrics"
        Me.dgvErrorMetrics.ReadOnly = True
        Me.dgvErrorMetrics.Size = New System.Drawing.Size(864, 97)
        Me.dgvErrorMetrics.TabIndex = 1
        '
        'colFID
        '
        Me.colFID.HeaderText = "FID"
        Me.colFID.Name = "colFID"
        Me.colFID.ReadOnly = True
        '
        'colState
        '
        Me.colState.HeaderText = "State"
        Me.colState.Name = "colState"
        Me.colState.ReadOnly = True
        '
        'panelErrorTitleBar
        '
        Me.panelErrorTitleBar.Controls.Add(Me.lblAsteriskExplanation)
        Me.panelErrorTitleBar.Controls.Add(Me.btnForceErrorCalc)
        Me.panelErrorTitleBar.Controls.Add(Me.lblErrorMetrics)
        Me.panelErrorTitleBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.panelErrorTitleBar.Location = New System.Drawing.Point(0, 0)
        Me.panelErrorTitleBar.Name = "panelErrorTitleBar"
        Me.panelErrorTitleBar.Size = New System.Drawing.Size(864, 23)
        Me.panelErrorTitleBar.TabIndex = 0
        '
        'lblAsteriskExplanation
        '
        Me.lblAsteriskExplanation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblAsteriskExplanation.Location = New System.Drawing.Point(120, 0)
        Me.lblAsteriskExplanation.Name = "lblAsteriskExplanation"
        Me.lblAsteriskExplanation.Size = New System.Drawing.Size(624, 23)
        Me.lblAsteriskExplanation.TabIndex = 1
        Me.lblAsteriskExplanation.Text = "* calculated only below 500 vertices in all, or by Force Calculation"
        Me.lblAsteriskExplanation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnForceErrorCalc
        '
        Me.btnForceErrorCalc.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnForceErrorCalc.Location = New System.Drawing.Point(744, 0)
        Me.btnForceErrorCalc.Name = "btnForceErrorCalc"
        Me.btnForceErrorCalc.Size = New System.Drawing.Size(120, 23)
        Me.btnForceErrorCalc.TabIndex = 2
        Me.btnForceErrorCalc.Text = "Force Calculation"
        Me.btnForceErrorCalc.UseVisualStyleBackColor = True
        '
        'lblErrorMetrics
        '
        Me.lblErrorMetrics.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblErrorMetrics.Location = New System.Drawing.Point(0, 0)
        Me.lblErrorMetrics.Name = "lblErrorMetrics"
        Me.lblErrorMetrics.Size = New System.Drawing.Size(120, 23)
        Me.lblErrorMetrics.TabIndex = 0
        Me.lblErrorMetrics.Text = "Error Metrics"
        Me.lblErrorMetrics.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'panelMap
        '
        Me.panelMap.Controls.Add(Me.mapMain)
        Me.panelMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelMap.Location = New System.Drawing.Point(320, 24)
        Me.panelMap.Name = "panelMap"
        Me.panelMap.Size = New System.Drawing.Size(864, 617)
        Me.panelMap.TabIndex = 3
        '
        'mapMain
        '
        Me.mapMain.BackColor = System.Drawing.Color.White
        Me.mapMain.Location = New System.Drawing.Point(0, 0)
        Me.mapMain.Name = "mapMain"
        Me.mapMain.Size = New System.Drawing.Size(864, 617)
        Me.mapMain.TabIndex = 0
        '
        'frmSimplification
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1184, 761)
        Me.Controls.Add(Me.panelMap)
        Me.Controls.Add(Me.panelErrorMetrics)
        Me.Controls.Add(Me.panelOptions)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmSimplification"
        Me.Text = "Simplifier"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.panelOptions.ResumeLayout(False)
        Me.panelControl.ResumeLayout(False)
        Me.panelControl.PerformLayout()
        Me.panelSimplificationControls.ResumeLayout(False)
        Me.panelSimplificationControls.PerformLayout()
        Me.panelTrackBar.ResumeLayout(False)
        Me.panelTrackBar.PerformLayout()
        CType(Me.trackTolerance, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabGroupLeft.ResumeLayout(False)
        Me.tabScale.ResumeLayout(False)
        Me.tabScale.PerformLayout()
        Me.grpCurrentScale.ResumeLayout(False)
        Me.grpTargetScale.ResumeLayout(False)
        Me.grpTargetScale.PerformLayout()
        Me.tabOptions.ResumeLayout(False)
        Me.grpDisplacementMetric.ResumeLayout(False)
        Me.grpAreaField.ResumeLayout(False)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        CType(Me.udMinAngle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.udMaxPoints, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tabTargets.ResumeLayout(False)
        Me.tabTargets.PerformLayout()
        Me.panelErrorMetrics.ResumeLayout(False)
        CType(Me.dgvErrorMetrics, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panelErrorTitleBar.ResumeLayout(False)
        Me.panelMap.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadFeaturesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents panelControl As System.Windows.Forms.Panel
    Friend WithEvents panelMap As System.Windows.Forms.Panel
    Friend WithEvents mapMain As DotSpatial.Controls.Map
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents radSelect As System.Windows.Forms.RadioButton
    Friend WithEvents radPan As System.Windows.Forms.RadioButton
    Friend WithEvents radZoom As System.Windows.Forms.RadioButton
    Friend WithEvents textTolerance As System.Windows.Forms.TextBox
    Friend WithEvents btnSimplify As System.Windows.Forms.Button
    Friend WithEvents toolTipManager As System.Windows.Forms.ToolTip
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblUnits As System.Windows.Forms.Label
    Friend WithEvents checkAutoSimplify As System.Windows.Forms.CheckBox
    Friend WithEvents panelTrackBar As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents panelSimplificationControls As System.Windows.Forms.Panel
    Friend WithEvents trackTolerance As System.Windows.Forms.TrackBar
    Friend WithEvents cmbMethod As System.Windows.Forms.ComboBox
    Friend WithEvents radExpand As System.Windows.Forms.RadioButton
    Friend WithEvents SaveSimplifiedFeaturesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents panelOptions As System.Windows.Forms.Panel
    Friend WithEvents grpDisplacementMetric As System.Windows.Forms.GroupBox
    Friend WithEvents grpAreaField As System.Windows.Forms.GroupBox
    Friend WithEvents cmbAreaField As System.Windows.Forms.ComboBox
    Friend WithEvents btnRemoveAngles As System.Windows.Forms.Button
    Friend WithEvents lblMaxPoints As System.Windows.Forms.Label
    Friend WithEvents udMaxPoints As System.Windows.Forms.NumericUpDown
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents lblMinAngle As System.Windows.Forms.Label
    Friend WithEvents udMinAngle As System.Windows.Forms.NumericUpDown
    Friend WithEvents ExperimentalToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RecordRemoveAnglesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadSimplificationSliceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveSimplificationSliceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents radSmoothTuticLapaine As RadioButton
    Friend WithEvents radSmoothExpand As RadioButton
    Friend WithEvents AutoSimplifyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AutoCentralizeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents btnRestore As Button
    Friend WithEvents lblScale As Label
    Friend WithEvents lblPPI As Label
    Friend WithEvents txtPPI As MaskedTextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtTargetScale As MaskedTextBox
    Friend WithEvents btnZoomToTargetScale As Button
End Class
