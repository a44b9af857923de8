<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCartogramStudio
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing Then options.Dispose()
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
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAddDataLayer = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveImage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUpdateDataLayers = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTestFeatureClassEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsTools = New System.Windows.Forms.ToolStrip()
        Me.btnPan = New System.Windows.Forms.ToolStripButton()
        Me.btnZoom = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnNudge = New System.Windows.Forms.ToolStripButton()
        Me.btnNodeDrag = New System.Windows.Forms.ToolStripButton()
        Me.tlpMaps = New System.Windows.Forms.TableLayoutPanel()
        Me.mapSource = New DotSpatial.Controls.Map()
        Me.mapTarget = New DotSpatial.Controls.Map()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.tmrAutoSave = New System.Windows.Forms.Timer(Me.components)
        Me.mnuMain.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.tlpMaps.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuTools})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(1000, 24)
        Me.mnuMain.TabIndex = 0
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpen, Me.mnuSave, Me.ToolStripSeparator2, Me.mnuAddDataLayer, Me.mnuExport, Me.mnuSaveImage})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuOpen
        '
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnuOpen.Size = New System.Drawing.Size(231, 22)
        Me.mnuOpen.Text = "&Open Transformation..."
        '
        'mnuSave
        '
        Me.mnuSave.Enabled = False
        Me.mnuSave.Name = "mnuSave"
        Me.mnuSave.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuSave.Size = New System.Drawing.Size(231, 22)
        Me.mnuSave.Text = "&Save Transformation..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(228, 6)
        '
        'mnuAddDataLayer
        '
        Me.mnuAddDataLayer.Enabled = False
        Me.mnuAddDataLayer.Image = My.Resources.Resources.addLayer
        Me.mnuAddDataLayer.Name = "mnuAddDataLayer"
        Me.mnuAddDataLayer.Size = New System.Drawing.Size(231, 22)
        Me.mnuAddDataLayer.Text = "&Add Data Layer..."
        '
        'mnuExport
        '
        Me.mnuExport.Enabled = False
        Me.mnuExport.Name = "mnuExport"
        Me.mnuExport.Size = New System.Drawing.Size(231, 22)
        Me.mnuExport.Text = "&Export Transformation..."
        '
        'mnuSaveImage
        '
        Me.mnuSaveImage.Enabled = False
        Me.mnuSaveImage.Name = "mnuSaveImage"
        Me.mnuSaveImage.Size = New System.Drawing.Size(231, 22)
        Me.mnuSaveImage.Text = "Save &Image..."
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUndo, Me.mnuUpdateDataLayers, Me.mnuOptions})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(39, 20)
        Me.mnuEdit.Text = "&Edit"
        '
        'mnuUndo
        '
        Me.mnuUndo.Enabled = False
        Me.mnuUndo.Image = My.Resources.Resources.undo
        Me.mnuUndo.Name = "mnuUndo"
        Me.mnuUndo.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.mnuUndo.Size = New System.Drawing.Size(144, 22)
        Me.mnuUndo.Text = "&Undo"
        '
        'mnuUpdateDataLayers
        '
        Me.mnuUpdateDataLayers.Enabled = False
        Me.mnuUpdateDataLayers.Image = My.Resources.Resources.update
        Me.mnuUpdateDataLayers.Name = "mnuUpdateDataLayers"
        Me.mnuUpdateDataLayers.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.mnuUpdateDataLayers.Size = New System.Drawing.Size(144, 22)
        Me.mnuUpdateDataLayers.Text = "Up&date Data Layers"
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(144, 22)
        Me.mnuOptions.Text = "&Options..."
        '
        'mnuTools
        '
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTestFeatureClassEdit})
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Size = New System.Drawing.Size(46, 20)
        Me.mnuTools.Text = "&Tools"
        '
        'mnuTestFeatureClassEdit
        '
        Me.mnuTestFeatureClassEdit.Name = "mnuTestFeatureClassEdit"
        Me.mnuTestFeatureClassEdit.Size = New System.Drawing.Size(180, 22)
        Me.mnuTestFeatureClassEdit.Text = "Test_FeatureClassEdit"
        '
        'tsTools
        '
        Me.tsTools.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnPan, Me.btnZoom, Me.ToolStripSeparator1, Me.btnNudge, Me.btnNodeDrag})
        Me.tsTools.Location = New System.Drawing.Point(0, 24)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Size = New System.Drawing.Size(1000, 31)
        Me.tsTools.TabIndex = 1
        Me.tsTools.Text = "ToolStrip1"
        '
        'btnPan
        '
        Me.btnPan.Checked = True
        Me.btnPan.CheckState = System.Windows.Forms.CheckState.Checked
        Me.btnPan.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPan.Image = My.Resources.Resources.Pan
        Me.btnPan.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPan.Name = "btnPan"
        Me.btnPan.Size = New System.Drawing.Size(28, 28)
        Me.btnPan.Text = "Pan"
        '
        'btnZoom
        '
        Me.btnZoom.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnZoom.Image = My.Resources.Resources.zoomIn
        Me.btnZoom.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnZoom.Name = "btnZoom"
        Me.btnZoom.Size = New System.Drawing.Size(28, 28)
        Me.btnZoom.Text = "Zoom"
        Me.btnZoom.ToolTipText = "Zoom (click to zoom in, right-click to zoom out)"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 31)
        '
        'btnNudge
        '
        Me.btnNudge.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnNudge.Enabled = False
        Me.btnNudge.Image = My.Resources.Resources.nudge_transformation_v2
        Me.btnNudge.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnNudge.Name = "btnNudge"
        Me.btnNudge.Size = New System.Drawing.Size(28, 28)
        Me.btnNudge.Text = "Nudge"
        '
        'btnNodeDrag
        '
        Me.btnNodeDrag.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnNodeDrag.Enabled = False
        Me.btnNodeDrag.Image = My.Resources.Resources.move_junction
        Me.btnNodeDrag.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnNodeDrag.Name = "btnNodeDrag"
        Me.btnNodeDrag.Size = New System.Drawing.Size(28, 28)
        Me.btnNodeDrag.Text = "Node Drag"
        '
        'tlpMaps
        '
        Me.tlpMaps.ColumnCount = 2
        Me.tlpMaps.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpMaps.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpMaps.Controls.Add(Me.mapSource, 0, 0)
        Me.tlpMaps.Controls.Add(Me.mapTarget, 1, 0)
        Me.tlpMaps.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpMaps.Location = New System.Drawing.Point(0, 55)
        Me.tlpMaps.Name = "tlpMaps"
        Me.tlpMaps.RowCount = 1
        Me.tlpMaps.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpMaps.Size = New System.Drawing.Size(1000, 571)
        Me.tlpMaps.TabIndex = 2
        '
        'mapSource
        '
        Me.mapSource.BackColor = System.Drawing.Color.White
        Me.mapSource.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mapSource.FunctionMode = DotSpatial.Controls.FunctionMode.Pan
        Me.mapSource.Location = New System.Drawing.Point(3, 3)
        Me.mapSource.Name = "mapSource"
        Me.mapSource.Size = New System.Drawing.Size(494, 565)
        Me.mapSource.TabIndex = 0
        '
        'mapTarget
        '
        Me.mapTarget.BackColor = System.Drawing.Color.White
        Me.mapTarget.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mapTarget.FunctionMode = DotSpatial.Controls.FunctionMode.Pan
        Me.mapTarget.Location = New System.Drawing.Point(503, 3)
        Me.mapTarget.Name = "mapTarget"
        Me.mapTarget.Size = New System.Drawing.Size(494, 565)
        Me.mapTarget.TabIndex = 1
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 626)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(1000, 24)
        Me.lblStatus.TabIndex = 3
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmCartogramStudio
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 650)
        Me.Controls.Add(Me.tlpMaps)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.tsTools)
        Me.Controls.Add(Me.mnuMain)
        Me.MainMenuStrip = Me.mnuMain
        Me.Name = "frmCartogramStudio"
        Me.Text = "Cartogram Studio"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.tlpMaps.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUndo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsTools As System.Windows.Forms.ToolStrip
    Friend WithEvents btnPan As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnZoom As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnNudge As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnNodeDrag As System.Windows.Forms.ToolStripButton
    Friend WithEvents tlpMaps As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents mapSource As DotSpatial.Controls.Map
    Friend WithEvents mapTarget As DotSpatial.Controls.Map
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddDataLayer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUpdateDataLayers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTestFeatureClassEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrAutoSave As System.Windows.Forms.Timer
End Class
