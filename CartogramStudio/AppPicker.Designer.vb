<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AppPicker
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
        Me.btnLaunchCartogramStudio = New System.Windows.Forms.Button()
        Me.btnLaunchMeshMaker = New System.Windows.Forms.Button()
        Me.btnLaunchSimplifier = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnLaunchCartogramStudio
        '
        Me.btnLaunchCartogramStudio.Location = New System.Drawing.Point(40, 31)
        Me.btnLaunchCartogramStudio.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnLaunchCartogramStudio.Name = "btnLaunchCartogramStudio"
        Me.btnLaunchCartogramStudio.Size = New System.Drawing.Size(198, 38)
        Me.btnLaunchCartogramStudio.TabIndex = 0
        Me.btnLaunchCartogramStudio.Text = "&Cartogram Studio"
        Me.btnLaunchCartogramStudio.UseVisualStyleBackColor = True
        '
        'btnLaunchMeshMaker
        '
        Me.btnLaunchMeshMaker.Location = New System.Drawing.Point(40, 78)
        Me.btnLaunchMeshMaker.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnLaunchMeshMaker.Name = "btnLaunchMeshMaker"
        Me.btnLaunchMeshMaker.Size = New System.Drawing.Size(198, 38)
        Me.btnLaunchMeshMaker.TabIndex = 1
        Me.btnLaunchMeshMaker.Text = "&Mesh Maker (beta)"
        Me.btnLaunchMeshMaker.UseVisualStyleBackColor = True
        '
        'btnLaunchSimplifier
        '
        Me.btnLaunchSimplifier.Location = New System.Drawing.Point(40, 126)
        Me.btnLaunchSimplifier.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnLaunchSimplifier.Name = "btnLaunchSimplifier"
        Me.btnLaunchSimplifier.Size = New System.Drawing.Size(198, 32)
        Me.btnLaunchSimplifier.TabIndex = 2
        Me.btnLaunchSimplifier.Text = "&Simplifier (beta)"
        Me.btnLaunchSimplifier.UseVisualStyleBackColor = True
        '
        'AppPicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(287, 192)
        Me.Controls.Add(Me.btnLaunchSimplifier)
        Me.Controls.Add(Me.btnLaunchMeshMaker)
        Me.Controls.Add(Me.btnLaunchCartogramStudio)
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AppPicker"
        Me.Text = "AppPicker"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnLaunchCartogramStudio As Button
    Friend WithEvents btnLaunchMeshMaker As Button
    Friend WithEvents btnLaunchSimplifier As Button
End Class
