<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Test_FeatureClassEdit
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
        Me.splitMain = New System.Windows.Forms.SplitContainer()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.legMain = New DotSpatial.Controls.Legend()
        Me.mapMain = New DotSpatial.Controls.Map()
        Me.panelTools = New System.Windows.Forms.Panel()
        Me.btnLoadTIN = New System.Windows.Forms.Button()
        Me.btnZoomOut = New System.Windows.Forms.Button()
        Me.radPan = New System.Windows.Forms.RadioButton()
        Me.btnZoomAll = New System.Windows.Forms.Button()
        Me.radZoom = New System.Windows.Forms.RadioButton()
        Me.radMoveNode = New System.Windows.Forms.RadioButton()
        Me.btnTest = New System.Windows.Forms.Button()
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        Me.panelTools.SuspendLayout()
        Me.SuspendLayout()
        '
        'splitMain
        '
        Me.splitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitMain.Location = New System.Drawing.Point(0, 0)
        Me.splitMain.Name = "splitMain"
        '
        'splitMain.Panel1
        '
        Me.splitMain.Panel1.Controls.Add(Me.lblStatus)
        Me.splitMain.Panel1.Controls.Add(Me.legMain)
        '
        'splitMain.Panel2
        '
        Me.splitMain.Panel2.Controls.Add(Me.mapMain)
        Me.splitMain.Panel2.Controls.Add(Me.panelTools)
        Me.splitMain.Size = New System.Drawing.Size(784, 562)
        Me.splitMain.SplitterDistance = 260
        Me.splitMain.TabIndex = 0
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatus.Location = New System.Drawing.Point(0, 340)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(260, 222)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "- idle -"
        '
        'legMain
        '
        Me.legMain.BackColor = System.Drawing.Color.White
        Me.legMain.ControlRectangle = New System.Drawing.Rectangle(0, 0, 260, 340)
        Me.legMain.Dock = System.Windows.Forms.DockStyle.Top
        Me.legMain.DocumentRectangle = New System.Drawing.Rectangle(0, 0, 187, 428)
        Me.legMain.HorizontalScrollEnabled = True
        Me.legMain.Indentation = 30
        Me.legMain.IsInitialized = False
        Me.legMain.Location = New System.Drawing.Point(0, 0)
        Me.legMain.MinimumSize = New System.Drawing.Size(5, 5)
        Me.legMain.Name = "legMain"
        Me.legMain.ProgressHandler = Nothing
        Me.legMain.ResetOnResize = False
        Me.legMain.SelectionFontColor = System.Drawing.Color.Black
        Me.legMain.SelectionHighlight = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(238, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.legMain.Size = New System.Drawing.Size(260, 340)
        Me.legMain.TabIndex = 0
        Me.legMain.Text = "Legend1"
        Me.legMain.VerticalScrollEnabled = True
        '
        'mapMain
        '
        Me.mapMain.AllowDrop = True
        Me.mapMain.BackColor = System.Drawing.Color.White
        Me.mapMain.CollectAfterDraw = False
        Me.mapMain.CollisionDetection = False
        Me.mapMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mapMain.ExtendBuffer = False
        Me.mapMain.FunctionMode = DotSpatial.Controls.FunctionMode.None
        Me.mapMain.IsBusy = False
        Me.mapMain.IsZoomedToMaxExtent = False
        Me.mapMain.Legend = Me.legMain
        Me.mapMain.Location = New System.Drawing.Point(0, 40)
        Me.mapMain.Name = "mapMain"
        Me.mapMain.ProgressHandler = Nothing
        Me.mapMain.ProjectionModeDefine = DotSpatial.Controls.ActionMode.Prompt
        Me.mapMain.ProjectionModeReproject = DotSpatial.Controls.ActionMode.Prompt
        Me.mapMain.RedrawLayersWhileResizing = False
        Me.mapMain.SelectionEnabled = True
        Me.mapMain.Size = New System.Drawing.Size(520, 522)
        Me.mapMain.TabIndex = 4
        Me.mapMain.ZoomOutFartherThanMaxExtent = False
        '
        'panelTools
        '
        Me.panelTools.Controls.Add(Me.btnTest)
        Me.panelTools.Controls.Add(Me.btnLoadTIN)
        Me.panelTools.Controls.Add(Me.btnZoomOut)
        Me.panelTools.Controls.Add(Me.radPan)
        Me.panelTools.Controls.Add(Me.btnZoomAll)
        Me.panelTools.Controls.Add(Me.radZoom)
        Me.panelTools.Controls.Add(Me.radMoveNode)
        Me.panelTools.Dock = System.Windows.Forms.DockStyle.Top
        Me.panelTools.Location = New System.Drawing.Point(0, 0)
        Me.panelTools.Name = "panelTools"
        Me.panelTools.Size = New System.Drawing.Size(520, 40)
        Me.panelTools.TabIndex = 3
        '
        'btnLoadTIN
        '
        Me.btnLoadTIN.BackgroundImage = My.Resources.Resources.addLayer
        Me.btnLoadTIN.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnLoadTIN.Location = New System.Drawing.Point(229, 5)
        Me.btnLoadTIN.Name = "btnLoadTIN"
        Me.btnLoadTIN.Size = New System.Drawing.Size(32, 32)
        Me.btnLoadTIN.TabIndex = 5
        Me.btnLoadTIN.UseVisualStyleBackColor = True
        '
        'btnZoomOut
        '
        Me.btnZoomOut.BackgroundImage = My.Resources.Resources.fixed_zoom_out
        Me.btnZoomOut.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnZoomOut.Location = New System.Drawing.Point(138, 5)
        Me.btnZoomOut.Name = "btnZoomOut"
        Me.btnZoomOut.Size = New System.Drawing.Size(32, 32)
        Me.btnZoomOut.TabIndex = 4
        Me.btnZoomOut.UseVisualStyleBackColor = True
        '
        'radPan
        '
        Me.radPan.Appearance = System.Windows.Forms.Appearance.Button
        Me.radPan.BackgroundImage = My.Resources.Resources.Pan
        Me.radPan.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.radPan.Location = New System.Drawing.Point(87, 3)
        Me.radPan.Name = "radPan"
        Me.radPan.Size = New System.Drawing.Size(32, 32)
        Me.radPan.TabIndex = 3
        Me.radPan.TabStop = True
        Me.radPan.UseVisualStyleBackColor = True
        '
        'btnZoomAll
        '
        Me.btnZoomAll.BackgroundImage = My.Resources.Resources.zoomToWorld
        Me.btnZoomAll.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnZoomAll.Location = New System.Drawing.Point(169, 5)
        Me.btnZoomAll.Name = "btnZoomAll"
        Me.btnZoomAll.Size = New System.Drawing.Size(32, 32)
        Me.btnZoomAll.TabIndex = 2
        Me.btnZoomAll.UseVisualStyleBackColor = True
        '
        'radZoom
        '
        Me.radZoom.Appearance = System.Windows.Forms.Appearance.Button
        Me.radZoom.BackgroundImage = My.Resources.Resources.zoomIn1
        Me.radZoom.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.radZoom.Location = New System.Drawing.Point(46, 3)
        Me.radZoom.Name = "radZoom"
        Me.radZoom.Size = New System.Drawing.Size(32, 32)
        Me.radZoom.TabIndex = 1
        Me.radZoom.TabStop = True
        Me.radZoom.UseVisualStyleBackColor = True
        '
        'radMoveNode
        '
        Me.radMoveNode.Appearance = System.Windows.Forms.Appearance.Button
        Me.radMoveNode.BackgroundImage = My.Resources.Resources.movePoint
        Me.radMoveNode.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.radMoveNode.Location = New System.Drawing.Point(8, 3)
        Me.radMoveNode.Name = "radMoveNode"
        Me.radMoveNode.Size = New System.Drawing.Size(32, 32)
        Me.radMoveNode.TabIndex = 0
        Me.radMoveNode.TabStop = True
        Me.radMoveNode.UseVisualStyleBackColor = True
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(298, 6)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(74, 28)
        Me.btnTest.TabIndex = 6
        Me.btnTest.Text = "Test"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'Test_FeatureClassEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 562)
        Me.Controls.Add(Me.splitMain)
        Me.Name = "Test_FeatureClassEdit"
        Me.Text = "Test_FeatureClassEdit"
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel2.ResumeLayout(False)
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMain.ResumeLayout(False)
        Me.panelTools.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents splitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents panelTools As System.Windows.Forms.Panel
    Friend WithEvents radZoom As System.Windows.Forms.RadioButton
    Friend WithEvents radMoveNode As System.Windows.Forms.RadioButton
    Friend WithEvents btnZoomAll As System.Windows.Forms.Button
    Friend WithEvents mapMain As DotSpatial.Controls.Map
    Friend WithEvents radPan As System.Windows.Forms.RadioButton
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents legMain As DotSpatial.Controls.Legend
    Friend WithEvents btnZoomOut As System.Windows.Forms.Button
    Friend WithEvents btnLoadTIN As System.Windows.Forms.Button
    Friend WithEvents btnTest As System.Windows.Forms.Button
End Class
