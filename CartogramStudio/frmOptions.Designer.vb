<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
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
        Me.btnOutlineColor = New System.Windows.Forms.Button()
        Me.lblOutlineColor = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lblOutlineWidth = New System.Windows.Forms.Label()
        Me.udOutlineWidth = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkAutoUpdateCartogram = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbAdjTarget = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmbSolveMethod = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMinShapeMetric = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.udImgHeight = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.udImgWidth = New System.Windows.Forms.NumericUpDown()
        Me.udAutoSaveInterval = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.txtLegClassRatio = New System.Windows.Forms.TextBox()
        Me.radLegendDefinedRatio = New System.Windows.Forms.RadioButton()
        Me.radAutoLegend = New System.Windows.Forms.RadioButton()
        CType(Me.udOutlineWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.udImgHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.udImgWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.udAutoSaveInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOutlineColor
        '
        Me.btnOutlineColor.Location = New System.Drawing.Point(126, 28)
        Me.btnOutlineColor.Name = "btnOutlineColor"
        Me.btnOutlineColor.Size = New System.Drawing.Size(71, 42)
        Me.btnOutlineColor.TabIndex = 0
        Me.btnOutlineColor.UseVisualStyleBackColor = True
        '
        'lblOutlineColor
        '
        Me.lblOutlineColor.AutoSize = True
        Me.lblOutlineColor.Location = New System.Drawing.Point(19, 38)
        Me.lblOutlineColor.Name = "lblOutlineColor"
        Me.lblOutlineColor.Size = New System.Drawing.Size(98, 20)
        Me.lblOutlineColor.TabIndex = 1
        Me.lblOutlineColor.Text = "outline color:"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(13, 506)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(102, 47)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblOutlineWidth
        '
        Me.lblOutlineWidth.AutoSize = True
        Me.lblOutlineWidth.Location = New System.Drawing.Point(19, 87)
        Me.lblOutlineWidth.Name = "lblOutlineWidth"
        Me.lblOutlineWidth.Size = New System.Drawing.Size(101, 20)
        Me.lblOutlineWidth.TabIndex = 5
        Me.lblOutlineWidth.Text = "outline width:"
        '
        'udOutlineWidth
        '
        Me.udOutlineWidth.Location = New System.Drawing.Point(126, 87)
        Me.udOutlineWidth.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.udOutlineWidth.Name = "udOutlineWidth"
        Me.udOutlineWidth.Size = New System.Drawing.Size(71, 26)
        Me.udOutlineWidth.TabIndex = 6
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnOutlineColor)
        Me.GroupBox1.Controls.Add(Me.udOutlineWidth)
        Me.GroupBox1.Controls.Add(Me.lblOutlineColor)
        Me.GroupBox1.Controls.Add(Me.lblOutlineWidth)
        Me.GroupBox1.Location = New System.Drawing.Point(13, 52)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(205, 127)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Symbology"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkAutoUpdateCartogram)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.cmbAdjTarget)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.cmbSolveMethod)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.txtMinShapeMetric)
        Me.GroupBox2.Location = New System.Drawing.Point(13, 187)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(460, 203)
        Me.GroupBox2.TabIndex = 8
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Cartogram Adjustment Behavior"
        '
        'chkAutoUpdateCartogram
        '
        Me.chkAutoUpdateCartogram.AutoSize = True
        Me.chkAutoUpdateCartogram.Checked = True
        Me.chkAutoUpdateCartogram.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoUpdateCartogram.Location = New System.Drawing.Point(173, 104)
        Me.chkAutoUpdateCartogram.Margin = New System.Windows.Forms.Padding(2)
        Me.chkAutoUpdateCartogram.Name = "chkAutoUpdateCartogram"
        Me.chkAutoUpdateCartogram.Size = New System.Drawing.Size(200, 24)
        Me.chkAutoUpdateCartogram.TabIndex = 10
        Me.chkAutoUpdateCartogram.Text = "Auto-update cartogram"
        Me.chkAutoUpdateCartogram.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(20, 35)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(144, 20)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Adjustment Target:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbAdjTarget
        '
        Me.cmbAdjTarget.FormattingEnabled = True
        Me.cmbAdjTarget.Items.AddRange(New Object() {"source map", "mouse location", "both maps"})
        Me.cmbAdjTarget.Location = New System.Drawing.Point(173, 32)
        Me.cmbAdjTarget.Name = "cmbAdjTarget"
        Me.cmbAdjTarget.Size = New System.Drawing.Size(216, 28)
        Me.cmbAdjTarget.TabIndex = 8
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(23, 68)
        Me.Label8.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(129, 20)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Solution Method:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbSolveMethod
        '
        Me.cmbSolveMethod.FormattingEnabled = True
        Me.cmbSolveMethod.Items.AddRange(New Object() {"fast", "accurate"})
        Me.cmbSolveMethod.Location = New System.Drawing.Point(173, 65)
        Me.cmbSolveMethod.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbSolveMethod.Name = "cmbSolveMethod"
        Me.cmbSolveMethod.Size = New System.Drawing.Size(217, 28)
        Me.cmbSolveMethod.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(10, 151)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(267, 20)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "0 to 1 (lower value is more restrictive)"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 131)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(227, 20)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Minimum triangle shape metric:"
        '
        'txtMinShapeMetric
        '
        Me.txtMinShapeMetric.Location = New System.Drawing.Point(314, 131)
        Me.txtMinShapeMetric.Name = "txtMinShapeMetric"
        Me.txtMinShapeMetric.Size = New System.Drawing.Size(83, 26)
        Me.txtMinShapeMetric.TabIndex = 1
        Me.txtMinShapeMetric.Text = "0.03"
        Me.txtMinShapeMetric.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.udImgHeight)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.udImgWidth)
        Me.GroupBox3.Location = New System.Drawing.Point(13, 407)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(460, 90)
        Me.GroupBox3.TabIndex = 9
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Image Save Options"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(28, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(306, 20)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Image Dimensions (0=default dimensions)"
        '
        'udImgHeight
        '
        Me.udImgHeight.Location = New System.Drawing.Point(205, 47)
        Me.udImgHeight.Maximum = New Decimal(New Integer() {12000, 0, 0, 0})
        Me.udImgHeight.Name = "udImgHeight"
        Me.udImgHeight.Size = New System.Drawing.Size(89, 26)
        Me.udImgHeight.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(173, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(25, 20)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "H:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(28, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(28, 20)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "W:"
        '
        'udImgWidth
        '
        Me.udImgWidth.Location = New System.Drawing.Point(63, 47)
        Me.udImgWidth.Maximum = New Decimal(New Integer() {12000, 0, 0, 0})
        Me.udImgWidth.Name = "udImgWidth"
        Me.udImgWidth.Size = New System.Drawing.Size(89, 26)
        Me.udImgWidth.TabIndex = 0
        '
        'udAutoSaveInterval
        '
        Me.udAutoSaveInterval.Location = New System.Drawing.Point(159, 15)
        Me.udAutoSaveInterval.Margin = New System.Windows.Forms.Padding(2)
        Me.udAutoSaveInterval.Name = "udAutoSaveInterval"
        Me.udAutoSaveInterval.Size = New System.Drawing.Size(75, 26)
        Me.udAutoSaveInterval.TabIndex = 10
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(13, 18)
        Me.Label7.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(141, 20)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "Auto-save Interval:"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.txtLegClassRatio)
        Me.GroupBox4.Controls.Add(Me.radLegendDefinedRatio)
        Me.GroupBox4.Controls.Add(Me.radAutoLegend)
        Me.GroupBox4.Location = New System.Drawing.Point(233, 52)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(240, 127)
        Me.GroupBox4.TabIndex = 12
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Legend Classes"
        '
        'txtLegClassRatio
        '
        Me.txtLegClassRatio.Enabled = False
        Me.txtLegClassRatio.Location = New System.Drawing.Point(39, 87)
        Me.txtLegClassRatio.Name = "txtLegClassRatio"
        Me.txtLegClassRatio.Size = New System.Drawing.Size(141, 26)
        Me.txtLegClassRatio.TabIndex = 2
        Me.txtLegClassRatio.Text = "1.1"
        '
        'radLegendDefinedRatio
        '
        Me.radLegendDefinedRatio.AutoSize = True
        Me.radLegendDefinedRatio.Location = New System.Drawing.Point(21, 58)
        Me.radLegendDefinedRatio.Name = "radLegendDefinedRatio"
        Me.radLegendDefinedRatio.Size = New System.Drawing.Size(122, 24)
        Me.radLegendDefinedRatio.TabIndex = 1
        Me.radLegendDefinedRatio.Text = "defined ratio"
        Me.radLegendDefinedRatio.UseVisualStyleBackColor = True
        '
        'radAutoLegend
        '
        Me.radAutoLegend.AutoSize = True
        Me.radAutoLegend.Checked = True
        Me.radAutoLegend.Location = New System.Drawing.Point(21, 28)
        Me.radAutoLegend.Name = "radAutoLegend"
        Me.radAutoLegend.Size = New System.Drawing.Size(134, 24)
        Me.radAutoLegend.TabIndex = 0
        Me.radAutoLegend.TabStop = True
        Me.radAutoLegend.Text = "auto-calculate"
        Me.radAutoLegend.UseVisualStyleBackColor = True
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(549, 627)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.udAutoSaveInterval)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "frmOptions"
        Me.Text = "Cartogram Studio Options"
        CType(Me.udOutlineWidth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.udImgHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.udImgWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.udAutoSaveInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOutlineColor As System.Windows.Forms.Button
    Friend WithEvents lblOutlineColor As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblOutlineWidth As System.Windows.Forms.Label
    Friend WithEvents udOutlineWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtMinShapeMetric As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents udImgHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents udImgWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents udAutoSaveInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents txtLegClassRatio As System.Windows.Forms.TextBox
    Friend WithEvents radLegendDefinedRatio As System.Windows.Forms.RadioButton
    Friend WithEvents radAutoLegend As System.Windows.Forms.RadioButton
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbSolveMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbAdjTarget As Windows.Forms.ComboBox
    Friend WithEvents chkAutoUpdateCartogram As Windows.Forms.CheckBox
End Class
