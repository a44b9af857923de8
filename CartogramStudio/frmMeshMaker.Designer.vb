<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMeshMaker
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMeshMaker))
        Me.panelControls = New System.Windows.Forms.Panel()
        Me.flowGroups = New System.Windows.Forms.FlowLayoutPanel()
        Me.cgData = New TalneTro.CollapsableGroup()
        Me.btnSaveAddedPoints = New System.Windows.Forms.Button()
        Me.btnLoad = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnSaveTIN = New System.Windows.Forms.Button()
        Me.btnLoadTIN = New System.Windows.Forms.Button()
        Me.cgFailedConstraints = New TalneTro.CollapsableGroup()
        Me.dgvFailedConstraints = New System.Windows.Forms.DataGridView()
        Me.Vertex1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Vertex2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cgBuffer = New TalneTro.CollapsableGroup()
        Me.lblBufferPct = New System.Windows.Forms.Label()
        Me.btnBuffer = New System.Windows.Forms.Button()
        Me.udBufferPct = New System.Windows.Forms.NumericUpDown()
        Me.cgDisconnectEdges = New TalneTro.CollapsableGroup()
        Me.cmbConnectedEdges = New System.Windows.Forms.ComboBox()
        Me.lblConnectedCount = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.btnSplitConnected = New System.Windows.Forms.Button()
        Me.cgFixLowDegreeNodes = New TalneTro.CollapsableGroup()
        Me.lblDeg9Plus = New System.Windows.Forms.Label()
        Me.lblDeg8Nodes = New System.Windows.Forms.Label()
        Me.btnFlip3 = New System.Windows.Forms.Button()
        Me.btnFlip4 = New System.Windows.Forms.Button()
        Me.lblDeg3Nodes = New System.Windows.Forms.Label()
        Me.lblDeg4Nodes = New System.Windows.Forms.Label()
        Me.cgMiscellaneous = New TalneTro.CollapsableGroup()
        Me.btnSplitAngles = New System.Windows.Forms.Button()
        Me.btnAutoFlip = New System.Windows.Forms.Button()
        Me.udDegreeImprovement = New System.Windows.Forms.NumericUpDown()
        Me.udMinSplitDegrees = New System.Windows.Forms.NumericUpDown()
        Me.groupEdgeRestrictions = New System.Windows.Forms.GroupBox()
        Me.chkEdgesWontConnectConstrainedWhenFlipped = New System.Windows.Forms.CheckBox()
        Me.chkEdgesBtwnConstrainedNodesOnly = New System.Windows.Forms.CheckBox()
        Me.chkNonHullEdgesOnly = New System.Windows.Forms.CheckBox()
        Me.chkConstrainedEdgesOnly = New System.Windows.Forms.CheckBox()
        Me.chkUnconstrainedEdgesOnly = New System.Windows.Forms.CheckBox()
        Me.chkHullEdgesOnly = New System.Windows.Forms.CheckBox()
        Me.lblNodeCount = New System.Windows.Forms.Label()
        Me.lblEdgeCount = New System.Windows.Forms.Label()
        Me.lblTriangleCount = New System.Windows.Forms.Label()
        Me.lblLastActionReport = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.mainToolTips = New System.Windows.Forms.ToolTip(Me.components)
        Me.dlgOpen = New System.Windows.Forms.OpenFileDialog()
        Me.SpatialStatusStrip1 = New DotSpatial.Controls.SpatialStatusStrip()
        Me.statusX = New System.Windows.Forms.ToolStripStatusLabel()
        Me.statusY = New System.Windows.Forms.ToolStripStatusLabel()
        Me.statusNode = New System.Windows.Forms.ToolStripStatusLabel()
        Me.statusEdge = New System.Windows.Forms.ToolStripStatusLabel()
        Me.statusTriangle = New System.Windows.Forms.ToolStripStatusLabel()
        Me.toolStrip = New DotSpatial.Controls.SpatialToolStrip()
        Me.btnFlip = New System.Windows.Forms.ToolStripButton()
        Me.btnIron = New System.Windows.Forms.ToolStripButton()
        Me.btnSplit = New System.Windows.Forms.ToolStripButton()
        Me.btnConstrain = New System.Windows.Forms.ToolStripButton()
        Me.btnSmoothAll = New System.Windows.Forms.ToolStripButton()
        Me.mapCreate = New DotSpatial.Controls.Map()
        Me.statusConstrained = New System.Windows.Forms.ToolStripStatusLabel()
        Me.panelControls.SuspendLayout()
        Me.flowGroups.SuspendLayout()
        Me.cgData.SuspendLayout()
        Me.cgFailedConstraints.SuspendLayout()
        CType(Me.dgvFailedConstraints, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cgBuffer.SuspendLayout()
        CType(Me.udBufferPct, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cgDisconnectEdges.SuspendLayout()
        Me.cgFixLowDegreeNodes.SuspendLayout()
        Me.cgMiscellaneous.SuspendLayout()
        CType(Me.udDegreeImprovement, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.udMinSplitDegrees, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupEdgeRestrictions.SuspendLayout()
        Me.SpatialStatusStrip1.SuspendLayout()
        Me.toolStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'panelControls
        '
        Me.panelControls.Controls.Add(Me.flowGroups)
        Me.panelControls.Controls.Add(Me.lblNodeCount)
        Me.panelControls.Controls.Add(Me.lblEdgeCount)
        Me.panelControls.Controls.Add(Me.lblTriangleCount)
        Me.panelControls.Controls.Add(Me.lblLastActionReport)
        Me.panelControls.Controls.Add(Me.lblProgress)
        Me.panelControls.Dock = System.Windows.Forms.DockStyle.Left
        Me.panelControls.Location = New System.Drawing.Point(0, 0)
        Me.panelControls.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.panelControls.Name = "panelControls"
        Me.panelControls.Size = New System.Drawing.Size(796, 784)
        Me.panelControls.TabIndex = 1
        '
        'flowGroups
        '
        Me.flowGroups.Controls.Add(Me.cgData)
        Me.flowGroups.Controls.Add(Me.cgFailedConstraints)
        Me.flowGroups.Controls.Add(Me.cgBuffer)
        Me.flowGroups.Controls.Add(Me.cgDisconnectEdges)
        Me.flowGroups.Controls.Add(Me.cgFixLowDegreeNodes)
        Me.flowGroups.Controls.Add(Me.cgMiscellaneous)
        Me.flowGroups.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flowGroups.Location = New System.Drawing.Point(0, 0)
        Me.flowGroups.Margin = New System.Windows.Forms.Padding(2)
        Me.flowGroups.Name = "flowGroups"
        Me.flowGroups.Size = New System.Drawing.Size(796, 532)
        Me.flowGroups.TabIndex = 22
        '
        'cgData
        '
        Me.cgData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cgData.Controls.Add(Me.btnSaveAddedPoints)
        Me.cgData.Controls.Add(Me.btnLoad)
        Me.cgData.Controls.Add(Me.btnSave)
        Me.cgData.Controls.Add(Me.btnSaveTIN)
        Me.cgData.Controls.Add(Me.btnLoadTIN)
        Me.cgData.headerBackgroundColor = System.Drawing.Color.DarkCyan
        Me.cgData.headerText = "Data"
        Me.cgData.Location = New System.Drawing.Point(2, 2)
        Me.cgData.Margin = New System.Windows.Forms.Padding(2)
        Me.cgData.Name = "cgData"
        Me.cgData.Size = New System.Drawing.Size(382, 106)
        Me.cgData.TabIndex = 23
        '
        'btnSaveAddedPoints
        '
        Me.btnSaveAddedPoints.Location = New System.Drawing.Point(211, 33)
        Me.btnSaveAddedPoints.Name = "btnSaveAddedPoints"
        Me.btnSaveAddedPoints.Size = New System.Drawing.Size(136, 63)
        Me.btnSaveAddedPoints.TabIndex = 20
        Me.btnSaveAddedPoints.Text = "Save Added Pts"
        Me.mainToolTips.SetToolTip(Me.btnSaveAddedPoints, "Saves a shapefile containing points added to mesh along polygon boundaries")
        Me.btnSaveAddedPoints.UseVisualStyleBackColor = True
        '
        'btnLoad
        '
        Me.btnLoad.Location = New System.Drawing.Point(5, 33)
        Me.btnLoad.Name = "btnLoad"
        Me.btnLoad.Size = New System.Drawing.Size(95, 33)
        Me.btnLoad.TabIndex = 1
        Me.btnLoad.Text = "Load Base Features"
        Me.btnLoad.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(106, 63)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(109, 33)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "Export Mesh"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnSaveTIN
        '
        Me.btnSaveTIN.Location = New System.Drawing.Point(106, 33)
        Me.btnSaveTIN.Name = "btnSaveTIN"
        Me.btnSaveTIN.Size = New System.Drawing.Size(109, 33)
        Me.btnSaveTIN.TabIndex = 18
        Me.btnSaveTIN.Text = "Save TIN"
        Me.btnSaveTIN.UseVisualStyleBackColor = True
        '
        'btnLoadTIN
        '
        Me.btnLoadTIN.Location = New System.Drawing.Point(5, 63)
        Me.btnLoadTIN.Name = "btnLoadTIN"
        Me.btnLoadTIN.Size = New System.Drawing.Size(95, 33)
        Me.btnLoadTIN.TabIndex = 19
        Me.btnLoadTIN.Text = "Load TIN"
        Me.btnLoadTIN.UseVisualStyleBackColor = True
        '
        'cgFailedConstraints
        '
        Me.cgFailedConstraints.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cgFailedConstraints.Controls.Add(Me.dgvFailedConstraints)
        Me.cgFailedConstraints.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cgFailedConstraints.headerBackgroundColor = System.Drawing.Color.Pink
        Me.cgFailedConstraints.headerText = "Handle Failed Constraints"
        Me.cgFailedConstraints.Location = New System.Drawing.Point(391, 4)
        Me.cgFailedConstraints.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
        Me.cgFailedConstraints.Name = "cgFailedConstraints"
        Me.cgFailedConstraints.Size = New System.Drawing.Size(382, 75)
        Me.cgFailedConstraints.TabIndex = 20
        '
        'dgvFailedConstraints
        '
        Me.dgvFailedConstraints.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFailedConstraints.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Vertex1, Me.Vertex2})
        Me.dgvFailedConstraints.Location = New System.Drawing.Point(2, 33)
        Me.dgvFailedConstraints.Name = "dgvFailedConstraints"
        Me.dgvFailedConstraints.RowTemplate.Height = 28
        Me.dgvFailedConstraints.Size = New System.Drawing.Size(374, 153)
        Me.dgvFailedConstraints.TabIndex = 1
        '
        'Vertex1
        '
        Me.Vertex1.HeaderText = "Vertex1"
        Me.Vertex1.Name = "Vertex1"
        '
        'Vertex2
        '
        Me.Vertex2.HeaderText = "Vertex2"
        Me.Vertex2.Name = "Vertex2"
        '
        'cgBuffer
        '
        Me.cgBuffer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cgBuffer.Controls.Add(Me.lblBufferPct)
        Me.cgBuffer.Controls.Add(Me.btnBuffer)
        Me.cgBuffer.Controls.Add(Me.udBufferPct)
        Me.cgBuffer.headerBackgroundColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cgBuffer.headerText = "Buffer"
        Me.cgBuffer.Location = New System.Drawing.Point(2, 112)
        Me.cgBuffer.Margin = New System.Windows.Forms.Padding(2)
        Me.cgBuffer.Name = "cgBuffer"
        Me.cgBuffer.Size = New System.Drawing.Size(382, 84)
        Me.cgBuffer.TabIndex = 24
        '
        'lblBufferPct
        '
        Me.lblBufferPct.AutoSize = True
        Me.lblBufferPct.Location = New System.Drawing.Point(8, 39)
        Me.lblBufferPct.Name = "lblBufferPct"
        Me.lblBufferPct.Size = New System.Drawing.Size(68, 20)
        Me.lblBufferPct.TabIndex = 12
        Me.lblBufferPct.Text = "Percent:"
        '
        'btnBuffer
        '
        Me.btnBuffer.AutoSize = True
        Me.btnBuffer.Location = New System.Drawing.Point(159, 34)
        Me.btnBuffer.Name = "btnBuffer"
        Me.btnBuffer.Size = New System.Drawing.Size(65, 30)
        Me.btnBuffer.TabIndex = 5
        Me.btnBuffer.Text = "Buffer"
        Me.btnBuffer.UseVisualStyleBackColor = True
        '
        'udBufferPct
        '
        Me.udBufferPct.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.udBufferPct.Location = New System.Drawing.Point(82, 37)
        Me.udBufferPct.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.udBufferPct.Name = "udBufferPct"
        Me.udBufferPct.Size = New System.Drawing.Size(62, 26)
        Me.udBufferPct.TabIndex = 11
        Me.mainToolTips.SetToolTip(Me.udBufferPct, "Buffer Percent")
        Me.udBufferPct.Value = New Decimal(New Integer() {25, 0, 0, 0})
        '
        'cgDisconnectEdges
        '
        Me.cgDisconnectEdges.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cgDisconnectEdges.Controls.Add(Me.cmbConnectedEdges)
        Me.cgDisconnectEdges.Controls.Add(Me.lblConnectedCount)
        Me.cgDisconnectEdges.Controls.Add(Me.Button1)
        Me.cgDisconnectEdges.Controls.Add(Me.btnSplitConnected)
        Me.cgDisconnectEdges.headerBackgroundColor = System.Drawing.Color.Khaki
        Me.cgDisconnectEdges.headerText = "Disconnect Edges"
        Me.cgDisconnectEdges.Location = New System.Drawing.Point(388, 112)
        Me.cgDisconnectEdges.Margin = New System.Windows.Forms.Padding(2)
        Me.cgDisconnectEdges.Name = "cgDisconnectEdges"
        Me.cgDisconnectEdges.Size = New System.Drawing.Size(382, 160)
        Me.cgDisconnectEdges.TabIndex = 25
        '
        'cmbConnectedEdges
        '
        Me.cmbConnectedEdges.FormattingEnabled = True
        Me.cmbConnectedEdges.Location = New System.Drawing.Point(17, 115)
        Me.cmbConnectedEdges.Name = "cmbConnectedEdges"
        Me.cmbConnectedEdges.Size = New System.Drawing.Size(270, 28)
        Me.cmbConnectedEdges.TabIndex = 4
        '
        'lblConnectedCount
        '
        Me.lblConnectedCount.AutoSize = True
        Me.lblConnectedCount.Location = New System.Drawing.Point(13, 82)
        Me.lblConnectedCount.Name = "lblConnectedCount"
        Me.lblConnectedCount.Size = New System.Drawing.Size(279, 20)
        Me.lblConnectedCount.TabIndex = 3
        Me.lblConnectedCount.Text = "TIN edges connecting polygon edges: "
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(187, 34)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(174, 35)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Flip Connected"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'btnSplitConnected
        '
        Me.btnSplitConnected.Location = New System.Drawing.Point(13, 34)
        Me.btnSplitConnected.Name = "btnSplitConnected"
        Me.btnSplitConnected.Size = New System.Drawing.Size(148, 35)
        Me.btnSplitConnected.TabIndex = 1
        Me.btnSplitConnected.Text = "Split Connected"
        Me.btnSplitConnected.UseVisualStyleBackColor = True
        '
        'cgFixLowDegreeNodes
        '
        Me.cgFixLowDegreeNodes.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cgFixLowDegreeNodes.Controls.Add(Me.lblDeg9Plus)
        Me.cgFixLowDegreeNodes.Controls.Add(Me.lblDeg8Nodes)
        Me.cgFixLowDegreeNodes.Controls.Add(Me.btnFlip3)
        Me.cgFixLowDegreeNodes.Controls.Add(Me.btnFlip4)
        Me.cgFixLowDegreeNodes.Controls.Add(Me.lblDeg3Nodes)
        Me.cgFixLowDegreeNodes.Controls.Add(Me.lblDeg4Nodes)
        Me.cgFixLowDegreeNodes.headerBackgroundColor = System.Drawing.Color.Plum
        Me.cgFixLowDegreeNodes.headerText = "Fix Low Degree Nodes"
        Me.cgFixLowDegreeNodes.Location = New System.Drawing.Point(4, 276)
        Me.cgFixLowDegreeNodes.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.cgFixLowDegreeNodes.Name = "cgFixLowDegreeNodes"
        Me.cgFixLowDegreeNodes.Size = New System.Drawing.Size(381, 189)
        Me.cgFixLowDegreeNodes.TabIndex = 26
        '
        'lblDeg9Plus
        '
        Me.lblDeg9Plus.AutoSize = True
        Me.lblDeg9Plus.Location = New System.Drawing.Point(14, 120)
        Me.lblDeg9Plus.Name = "lblDeg9Plus"
        Me.lblDeg9Plus.Size = New System.Drawing.Size(88, 20)
        Me.lblDeg9Plus.TabIndex = 6
        Me.lblDeg9Plus.Text = "Degree 9+:"
        '
        'lblDeg8Nodes
        '
        Me.lblDeg8Nodes.AutoSize = True
        Me.lblDeg8Nodes.Location = New System.Drawing.Point(14, 96)
        Me.lblDeg8Nodes.Name = "lblDeg8Nodes"
        Me.lblDeg8Nodes.Size = New System.Drawing.Size(79, 20)
        Me.lblDeg8Nodes.TabIndex = 5
        Me.lblDeg8Nodes.Text = "Degree 8:"
        '
        'btnFlip3
        '
        Me.btnFlip3.Location = New System.Drawing.Point(178, 26)
        Me.btnFlip3.Name = "btnFlip3"
        Me.btnFlip3.Size = New System.Drawing.Size(82, 27)
        Me.btnFlip3.TabIndex = 4
        Me.btnFlip3.Text = "Flip (3)"
        Me.btnFlip3.UseVisualStyleBackColor = True
        '
        'btnFlip4
        '
        Me.btnFlip4.Location = New System.Drawing.Point(178, 52)
        Me.btnFlip4.Name = "btnFlip4"
        Me.btnFlip4.Size = New System.Drawing.Size(82, 27)
        Me.btnFlip4.TabIndex = 3
        Me.btnFlip4.Text = "Flip (4)"
        Me.btnFlip4.UseVisualStyleBackColor = True
        '
        'lblDeg3Nodes
        '
        Me.lblDeg3Nodes.AutoSize = True
        Me.lblDeg3Nodes.Location = New System.Drawing.Point(14, 31)
        Me.lblDeg3Nodes.Name = "lblDeg3Nodes"
        Me.lblDeg3Nodes.Size = New System.Drawing.Size(83, 20)
        Me.lblDeg3Nodes.TabIndex = 2
        Me.lblDeg3Nodes.Text = "Degree 3: "
        '
        'lblDeg4Nodes
        '
        Me.lblDeg4Nodes.AutoSize = True
        Me.lblDeg4Nodes.Location = New System.Drawing.Point(14, 57)
        Me.lblDeg4Nodes.Name = "lblDeg4Nodes"
        Me.lblDeg4Nodes.Size = New System.Drawing.Size(83, 20)
        Me.lblDeg4Nodes.TabIndex = 1
        Me.lblDeg4Nodes.Text = "Degree 4: "
        '
        'cgMiscellaneous
        '
        Me.cgMiscellaneous.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cgMiscellaneous.Controls.Add(Me.btnSplitAngles)
        Me.cgMiscellaneous.Controls.Add(Me.btnAutoFlip)
        Me.cgMiscellaneous.Controls.Add(Me.udDegreeImprovement)
        Me.cgMiscellaneous.Controls.Add(Me.udMinSplitDegrees)
        Me.cgMiscellaneous.Controls.Add(Me.groupEdgeRestrictions)
        Me.cgMiscellaneous.headerBackgroundColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cgMiscellaneous.headerText = "Miscellaneous Tools"
        Me.cgMiscellaneous.Location = New System.Drawing.Point(391, 276)
        Me.cgMiscellaneous.Margin = New System.Windows.Forms.Padding(2)
        Me.cgMiscellaneous.Name = "cgMiscellaneous"
        Me.cgMiscellaneous.Size = New System.Drawing.Size(382, 208)
        Me.cgMiscellaneous.TabIndex = 21
        '
        'btnSplitAngles
        '
        Me.btnSplitAngles.AutoSize = True
        Me.btnSplitAngles.Location = New System.Drawing.Point(131, 34)
        Me.btnSplitAngles.Name = "btnSplitAngles"
        Me.btnSplitAngles.Size = New System.Drawing.Size(65, 30)
        Me.btnSplitAngles.TabIndex = 9
        Me.btnSplitAngles.Text = "Split"
        Me.btnSplitAngles.UseVisualStyleBackColor = True
        '
        'btnAutoFlip
        '
        Me.btnAutoFlip.AutoSize = True
        Me.btnAutoFlip.Location = New System.Drawing.Point(4, 33)
        Me.btnAutoFlip.Name = "btnAutoFlip"
        Me.btnAutoFlip.Size = New System.Drawing.Size(75, 30)
        Me.btnAutoFlip.TabIndex = 4
        Me.btnAutoFlip.Text = "Flip"
        Me.btnAutoFlip.UseVisualStyleBackColor = True
        '
        'udDegreeImprovement
        '
        Me.udDegreeImprovement.Location = New System.Drawing.Point(80, 36)
        Me.udDegreeImprovement.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me.udDegreeImprovement.Name = "udDegreeImprovement"
        Me.udDegreeImprovement.Size = New System.Drawing.Size(47, 26)
        Me.udDegreeImprovement.TabIndex = 10
        Me.mainToolTips.SetToolTip(Me.udDegreeImprovement, "minimum node degree improvement required to flip an edge")
        Me.udDegreeImprovement.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'udMinSplitDegrees
        '
        Me.udMinSplitDegrees.Location = New System.Drawing.Point(196, 36)
        Me.udMinSplitDegrees.Maximum = New Decimal(New Integer() {179, 0, 0, 0})
        Me.udMinSplitDegrees.Name = "udMinSplitDegrees"
        Me.udMinSplitDegrees.Size = New System.Drawing.Size(62, 26)
        Me.udMinSplitDegrees.TabIndex = 12
        Me.mainToolTips.SetToolTip(Me.udMinSplitDegrees, "minimum angle to split")
        Me.udMinSplitDegrees.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'groupEdgeRestrictions
        '
        Me.groupEdgeRestrictions.Controls.Add(Me.chkEdgesWontConnectConstrainedWhenFlipped)
        Me.groupEdgeRestrictions.Controls.Add(Me.chkEdgesBtwnConstrainedNodesOnly)
        Me.groupEdgeRestrictions.Controls.Add(Me.chkNonHullEdgesOnly)
        Me.groupEdgeRestrictions.Controls.Add(Me.chkConstrainedEdgesOnly)
        Me.groupEdgeRestrictions.Controls.Add(Me.chkUnconstrainedEdgesOnly)
        Me.groupEdgeRestrictions.Controls.Add(Me.chkHullEdgesOnly)
        Me.groupEdgeRestrictions.Location = New System.Drawing.Point(6, 70)
        Me.groupEdgeRestrictions.Name = "groupEdgeRestrictions"
        Me.groupEdgeRestrictions.Size = New System.Drawing.Size(372, 185)
        Me.groupEdgeRestrictions.TabIndex = 16
        Me.groupEdgeRestrictions.TabStop = False
        Me.groupEdgeRestrictions.Text = "Restrict to edges:"
        '
        'chkEdgesWontConnectConstrainedWhenFlipped
        '
        Me.chkEdgesWontConnectConstrainedWhenFlipped.AutoSize = True
        Me.chkEdgesWontConnectConstrainedWhenFlipped.Location = New System.Drawing.Point(6, 138)
        Me.chkEdgesWontConnectConstrainedWhenFlipped.Margin = New System.Windows.Forms.Padding(2)
        Me.chkEdgesWontConnectConstrainedWhenFlipped.Name = "chkEdgesWontConnectConstrainedWhenFlipped"
        Me.chkEdgesWontConnectConstrainedWhenFlipped.Size = New System.Drawing.Size(224, 44)
        Me.chkEdgesWontConnectConstrainedWhenFlipped.TabIndex = 18
        Me.chkEdgesWontConnectConstrainedWhenFlipped.Text = "won't connect constrained " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "nodes when flipped"
        Me.chkEdgesWontConnectConstrainedWhenFlipped.UseVisualStyleBackColor = True
        '
        'chkEdgesBtwnConstrainedNodesOnly
        '
        Me.chkEdgesBtwnConstrainedNodesOnly.AutoSize = True
        Me.chkEdgesBtwnConstrainedNodesOnly.Location = New System.Drawing.Point(6, 116)
        Me.chkEdgesBtwnConstrainedNodesOnly.Margin = New System.Windows.Forms.Padding(2)
        Me.chkEdgesBtwnConstrainedNodesOnly.Name = "chkEdgesBtwnConstrainedNodesOnly"
        Me.chkEdgesBtwnConstrainedNodesOnly.Size = New System.Drawing.Size(231, 24)
        Me.chkEdgesBtwnConstrainedNodesOnly.TabIndex = 17
        Me.chkEdgesBtwnConstrainedNodesOnly.Text = "between constrained nodes"
        Me.chkEdgesBtwnConstrainedNodesOnly.UseVisualStyleBackColor = True
        '
        'chkNonHullEdgesOnly
        '
        Me.chkNonHullEdgesOnly.AutoSize = True
        Me.chkNonHullEdgesOnly.Location = New System.Drawing.Point(6, 94)
        Me.chkNonHullEdgesOnly.Margin = New System.Windows.Forms.Padding(2)
        Me.chkNonHullEdgesOnly.Name = "chkNonHullEdgesOnly"
        Me.chkNonHullEdgesOnly.Size = New System.Drawing.Size(149, 24)
        Me.chkNonHullEdgesOnly.TabIndex = 16
        Me.chkNonHullEdgesOnly.Text = "not on outer hull"
        Me.chkNonHullEdgesOnly.UseVisualStyleBackColor = True
        '
        'chkConstrainedEdgesOnly
        '
        Me.chkConstrainedEdgesOnly.AutoSize = True
        Me.chkConstrainedEdgesOnly.Location = New System.Drawing.Point(6, 25)
        Me.chkConstrainedEdgesOnly.Margin = New System.Windows.Forms.Padding(2)
        Me.chkConstrainedEdgesOnly.Name = "chkConstrainedEdgesOnly"
        Me.chkConstrainedEdgesOnly.Size = New System.Drawing.Size(118, 24)
        Me.chkConstrainedEdgesOnly.TabIndex = 13
        Me.chkConstrainedEdgesOnly.Text = "constrained"
        Me.chkConstrainedEdgesOnly.UseVisualStyleBackColor = True
        '
        'chkUnconstrainedEdgesOnly
        '
        Me.chkUnconstrainedEdgesOnly.AutoSize = True
        Me.chkUnconstrainedEdgesOnly.Location = New System.Drawing.Point(6, 48)
        Me.chkUnconstrainedEdgesOnly.Margin = New System.Windows.Forms.Padding(2)
        Me.chkUnconstrainedEdgesOnly.Name = "chkUnconstrainedEdgesOnly"
        Me.chkUnconstrainedEdgesOnly.Size = New System.Drawing.Size(136, 24)
        Me.chkUnconstrainedEdgesOnly.TabIndex = 15
        Me.chkUnconstrainedEdgesOnly.Text = "unconstrained"
        Me.chkUnconstrainedEdgesOnly.UseVisualStyleBackColor = True
        '
        'chkHullEdgesOnly
        '
        Me.chkHullEdgesOnly.AutoSize = True
        Me.chkHullEdgesOnly.Location = New System.Drawing.Point(6, 71)
        Me.chkHullEdgesOnly.Margin = New System.Windows.Forms.Padding(2)
        Me.chkHullEdgesOnly.Name = "chkHullEdgesOnly"
        Me.chkHullEdgesOnly.Size = New System.Drawing.Size(122, 24)
        Me.chkHullEdgesOnly.TabIndex = 14
        Me.chkHullEdgesOnly.Text = "on outer hull"
        Me.chkHullEdgesOnly.UseVisualStyleBackColor = True
        '
        'lblNodeCount
        '
        Me.lblNodeCount.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblNodeCount.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblNodeCount.Location = New System.Drawing.Point(0, 532)
        Me.lblNodeCount.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblNodeCount.Name = "lblNodeCount"
        Me.lblNodeCount.Size = New System.Drawing.Size(796, 24)
        Me.lblNodeCount.TabIndex = 6
        Me.lblNodeCount.Text = "Nodes: "
        '
        'lblEdgeCount
        '
        Me.lblEdgeCount.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblEdgeCount.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblEdgeCount.Location = New System.Drawing.Point(0, 556)
        Me.lblEdgeCount.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblEdgeCount.Name = "lblEdgeCount"
        Me.lblEdgeCount.Size = New System.Drawing.Size(796, 24)
        Me.lblEdgeCount.TabIndex = 7
        Me.lblEdgeCount.Text = "Edges: "
        '
        'lblTriangleCount
        '
        Me.lblTriangleCount.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblTriangleCount.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblTriangleCount.Location = New System.Drawing.Point(0, 580)
        Me.lblTriangleCount.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTriangleCount.Name = "lblTriangleCount"
        Me.lblTriangleCount.Size = New System.Drawing.Size(796, 24)
        Me.lblTriangleCount.TabIndex = 8
        Me.lblTriangleCount.Text = "Faces: "
        '
        'lblLastActionReport
        '
        Me.lblLastActionReport.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblLastActionReport.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblLastActionReport.Location = New System.Drawing.Point(0, 604)
        Me.lblLastActionReport.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLastActionReport.Name = "lblLastActionReport"
        Me.lblLastActionReport.Size = New System.Drawing.Size(796, 97)
        Me.lblLastActionReport.TabIndex = 17
        Me.lblLastActionReport.Text = "--"
        '
        'lblProgress
        '
        Me.lblProgress.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.lblProgress.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblProgress.Location = New System.Drawing.Point(0, 701)
        Me.lblProgress.Margin = New System.Windows.Forms.Padding(0)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(796, 83)
        Me.lblProgress.TabIndex = 0
        '
        'dlgOpen
        '
        Me.dlgOpen.FileName = "OpenFileDialog1"
        '
        'SpatialStatusStrip1
        '
        Me.SpatialStatusStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.SpatialStatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.statusX, Me.statusY, Me.statusNode, Me.statusEdge, Me.statusTriangle, Me.statusConstrained})
        Me.SpatialStatusStrip1.Location = New System.Drawing.Point(796, 754)
        Me.SpatialStatusStrip1.Name = "SpatialStatusStrip1"
        Me.SpatialStatusStrip1.ProgressBar = Nothing
        Me.SpatialStatusStrip1.ProgressLabel = Me.statusNode
        Me.SpatialStatusStrip1.Size = New System.Drawing.Size(746, 30)
        Me.SpatialStatusStrip1.TabIndex = 2
        Me.SpatialStatusStrip1.Text = "SpatialStatusStrip1"
        '
        'statusX
        '
        Me.statusX.Name = "statusX"
        Me.statusX.Size = New System.Drawing.Size(27, 25)
        Me.statusX.Text = "X:"
        '
        'statusY
        '
        Me.statusY.Name = "statusY"
        Me.statusY.Size = New System.Drawing.Size(26, 25)
        Me.statusY.Text = "Y:"
        '
        'statusNode
        '
        Me.statusNode.Name = "statusNode"
        Me.statusNode.Size = New System.Drawing.Size(65, 25)
        Me.statusNode.Text = "Node: "
        '
        'statusEdge
        '
        Me.statusEdge.Name = "statusEdge"
        Me.statusEdge.Size = New System.Drawing.Size(61, 25)
        Me.statusEdge.Text = "Edge: "
        '
        'statusTriangle
        '
        Me.statusTriangle.Name = "statusTriangle"
        Me.statusTriangle.Size = New System.Drawing.Size(81, 25)
        Me.statusTriangle.Text = "Triangle: "
        '
        'toolStrip
        '
        Me.toolStrip.ApplicationManager = Nothing
        Me.toolStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.toolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnFlip, Me.btnIron, Me.btnSplit, Me.btnConstrain, Me.btnSmoothAll})
        Me.toolStrip.Location = New System.Drawing.Point(796, 0)
        Me.toolStrip.Map = Me.mapCreate
        Me.toolStrip.Name = "toolStrip"
        Me.toolStrip.Size = New System.Drawing.Size(746, 31)
        Me.toolStrip.TabIndex = 3
        Me.toolStrip.Text = "SpatialToolStrip1"
        '
        'btnFlip
        '
        Me.btnFlip.BackgroundImage = My.Resources.Resources.flip_edge
        Me.btnFlip.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnFlip.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFlip.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnFlip.Name = "btnFlip"
        Me.btnFlip.Size = New System.Drawing.Size(23, 28)
        Me.btnFlip.Text = "ToolStripButton1"
        Me.btnFlip.ToolTipText = "Flip Edge"
        '
        'btnIron
        '
        Me.btnIron.BackgroundImage = My.Resources.Resources.iron
        Me.btnIron.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnIron.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnIron.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnIron.Name = "btnIron"
        Me.btnIron.Size = New System.Drawing.Size(23, 28)
        Me.btnIron.Text = "ToolStripButton1"
        Me.btnIron.ToolTipText = "Smooth Node"
        '
        'btnSplit
        '
        Me.btnSplit.BackgroundImage = My.Resources.Resources.split_edge
        Me.btnSplit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnSplit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnSplit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSplit.Name = "btnSplit"
        Me.btnSplit.Size = New System.Drawing.Size(23, 28)
        Me.btnSplit.Text = "ToolStripButton1"
        '
        'btnConstrain
        '
        Me.btnConstrain.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnConstrain.Image = CType(resources.GetObject("btnConstrain.Image"), System.Drawing.Image)
        Me.btnConstrain.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnConstrain.Name = "btnConstrain"
        Me.btnConstrain.Size = New System.Drawing.Size(28, 28)
        Me.btnConstrain.Text = "ToolStripButton1"
        '
        'btnSmoothAll
        '
        Me.btnSmoothAll.BackColor = System.Drawing.SystemColors.Control
        Me.btnSmoothAll.BackgroundImage = My.Resources.Resources.iron
        Me.btnSmoothAll.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnSmoothAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnSmoothAll.Font = New System.Drawing.Font("Segoe UI", 6.0!)
        Me.btnSmoothAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSmoothAll.Name = "btnSmoothAll"
        Me.btnSmoothAll.Size = New System.Drawing.Size(35, 28)
        Me.btnSmoothAll.Text = "        "
        Me.btnSmoothAll.ToolTipText = "Smooth All Nodes"
        '
        'mapCreate
        '
        Me.mapCreate.AllowDrop = True
        Me.mapCreate.BackColor = System.Drawing.Color.White
        Me.mapCreate.CollectAfterDraw = False
        Me.mapCreate.CollisionDetection = False
        Me.mapCreate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mapCreate.ExtendBuffer = False
        Me.mapCreate.FunctionMode = DotSpatial.Controls.FunctionMode.None
        Me.mapCreate.IsBusy = False
        Me.mapCreate.IsZoomedToMaxExtent = False
        Me.mapCreate.Legend = Nothing
        Me.mapCreate.Location = New System.Drawing.Point(796, 31)
        Me.mapCreate.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.mapCreate.Name = "mapCreate"
        Me.mapCreate.ProgressHandler = Nothing
        Me.mapCreate.ProjectionModeDefine = DotSpatial.Controls.ActionMode.Prompt
        Me.mapCreate.ProjectionModeReproject = DotSpatial.Controls.ActionMode.Prompt
        Me.mapCreate.RedrawLayersWhileResizing = False
        Me.mapCreate.SelectionEnabled = True
        Me.mapCreate.Size = New System.Drawing.Size(746, 723)
        Me.mapCreate.TabIndex = 0
        Me.mapCreate.ZoomOutFartherThanMaxExtent = False
        '
        'statusConstrained
        '
        Me.statusConstrained.Name = "statusConstrained"
        Me.statusConstrained.Size = New System.Drawing.Size(26, 25)
        Me.statusConstrained.Text = "--"
        '
        'frmMeshMaker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(144.0!, 144.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1542, 784)
        Me.Controls.Add(Me.mapCreate)
        Me.Controls.Add(Me.toolStrip)
        Me.Controls.Add(Me.SpatialStatusStrip1)
        Me.Controls.Add(Me.panelControls)
        Me.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.Name = "frmMeshMaker"
        Me.Text = "Meshify"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.panelControls.ResumeLayout(False)
        Me.flowGroups.ResumeLayout(False)
        Me.cgData.ResumeLayout(False)
        Me.cgFailedConstraints.ResumeLayout(False)
        CType(Me.dgvFailedConstraints, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cgBuffer.ResumeLayout(False)
        Me.cgBuffer.PerformLayout()
        CType(Me.udBufferPct, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cgDisconnectEdges.ResumeLayout(False)
        Me.cgDisconnectEdges.PerformLayout()
        Me.cgFixLowDegreeNodes.ResumeLayout(False)
        Me.cgFixLowDegreeNodes.PerformLayout()
        Me.cgMiscellaneous.ResumeLayout(False)
        Me.cgMiscellaneous.PerformLayout()
        CType(Me.udDegreeImprovement, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.udMinSplitDegrees, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupEdgeRestrictions.ResumeLayout(False)
        Me.groupEdgeRestrictions.PerformLayout()
        Me.SpatialStatusStrip1.ResumeLayout(False)
        Me.SpatialStatusStrip1.PerformLayout()
        Me.toolStrip.ResumeLayout(False)
        Me.toolStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mapCreate As DotSpatial.Controls.Map
    Friend WithEvents panelControls As System.Windows.Forms.Panel
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents btnLoad As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnAutoFlip As System.Windows.Forms.Button
    Friend WithEvents btnBuffer As System.Windows.Forms.Button
    Friend WithEvents lblNodeCount As System.Windows.Forms.Label
    Friend WithEvents lblEdgeCount As System.Windows.Forms.Label
    Friend WithEvents lblTriangleCount As System.Windows.Forms.Label
    Friend WithEvents btnSplitAngles As System.Windows.Forms.Button
    Friend WithEvents udMinSplitDegrees As System.Windows.Forms.NumericUpDown
    Friend WithEvents mainToolTips As System.Windows.Forms.ToolTip
    Friend WithEvents udBufferPct As System.Windows.Forms.NumericUpDown
    Friend WithEvents udDegreeImprovement As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkHullEdgesOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkConstrainedEdgesOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkUnconstrainedEdgesOnly As System.Windows.Forms.CheckBox
    Friend WithEvents dlgOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SpatialStatusStrip1 As DotSpatial.Controls.SpatialStatusStrip
    Friend WithEvents statusNode As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents statusX As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents statusY As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents toolStrip As DotSpatial.Controls.SpatialToolStrip
    Friend WithEvents btnFlip As System.Windows.Forms.ToolStripButton
    Friend WithEvents groupEdgeRestrictions As System.Windows.Forms.GroupBox
    Friend WithEvents chkEdgesBtwnConstrainedNodesOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkNonHullEdgesOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkEdgesWontConnectConstrainedWhenFlipped As System.Windows.Forms.CheckBox
    Friend WithEvents lblLastActionReport As System.Windows.Forms.Label
    Friend WithEvents statusEdge As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents statusTriangle As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnIron As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSaveTIN As System.Windows.Forms.Button
    Friend WithEvents btnLoadTIN As System.Windows.Forms.Button
    Friend WithEvents cgFailedConstraints As TalneTro.CollapsableGroup
    Friend WithEvents cgMiscellaneous As TalneTro.CollapsableGroup
    Friend WithEvents flowGroups As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents cgData As TalneTro.CollapsableGroup
    Friend WithEvents dgvFailedConstraints As System.Windows.Forms.DataGridView
    Friend WithEvents Vertex1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Vertex2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cgBuffer As TalneTro.CollapsableGroup
    Friend WithEvents lblBufferPct As System.Windows.Forms.Label
    Friend WithEvents cgDisconnectEdges As TalneTro.CollapsableGroup
    Friend WithEvents btnSplitConnected As System.Windows.Forms.Button
    Friend WithEvents lblConnectedCount As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents cmbConnectedEdges As System.Windows.Forms.ComboBox
    Friend WithEvents cgFixLowDegreeNodes As TalneTro.CollapsableGroup
    Friend WithEvents lblDeg3Nodes As System.Windows.Forms.Label
    Friend WithEvents lblDeg4Nodes As System.Windows.Forms.Label
    Friend WithEvents btnSplit As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnFlip3 As System.Windows.Forms.Button
    Friend WithEvents btnFlip4 As System.Windows.Forms.Button
    Friend WithEvents lblDeg9Plus As System.Windows.Forms.Label
    Friend WithEvents lblDeg8Nodes As System.Windows.Forms.Label
    Friend WithEvents btnConstrain As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSaveAddedPoints As System.Windows.Forms.Button
    Friend WithEvents btnSmoothAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents statusConstrained As System.Windows.Forms.ToolStripStatusLabel

End Class
