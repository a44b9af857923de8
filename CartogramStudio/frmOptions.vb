' A Windows Forms options dialog that holds outline, image size, auto-save, shape-metric, legend
' and cage-transform settings. Public fields set before the form appears are copied into its
' controls in the Shown handler. Control events then write edits back into those fields, which
' stay readable after the dialog closes. The transferMethod, autoUpdateCartogram and
' legendClassRatio properties skip the fields and read or write the controls directly.
Imports topology

Public Class frmOptions
    Public outlineColor As Color = Color.White
    Public outlineWidth As Integer = 1
    ''' <summary>
    ''' Kept strictly between 0 and 1 by the Validated handler, and restored into the text box when
    ''' an entry is rejected.
    ''' </summary>
    Public minShapeMetric As Double = 0.03
    Public Enum eAdjustmentTarget
        SourceMap
        MouseMap
        BothMaps
    End Enum
    ''' <summary>
    ''' Kept in step with cmbAdjTarget's index (0, 1, 2) by its SelectedIndexChanged handler.
    ''' </summary>
    Public adjTarget As eAdjustmentTarget = eAdjustmentTarget.SourceMap
    ''' <summary>
    ''' A Size structure held in a field, so the spin-box handlers can set Width and Height on it in
    ''' place; it stays 0 by 0 until those values change.
    ''' </summary>
    Public imageSize As New Size(0, 0)
    Public autoSaveInterval As Integer = 10
    ''' <summary>
    ''' Built from two combo boxes: the target index picks map, cartogram or both, and solve index 0
    ''' picks simple while any other index picks optimal. For example, target 1 with solve 1 gives
    ''' optimalOnCartogram. Target 2 always gives simpleOnBoth. With no target selected, the enum's
    ''' zero value is returned.
    ''' </summary>
    Public Property transferMethod As cCageTransform.eTransformMethod
        Get
            Dim retVal As cCageTransform.eTransformMethod
            Select Case Me.cmbAdjTarget.SelectedIndex
                Case 0 ' source map
                    If cmbSolveMethod.SelectedIndex = 0 Then
                        retVal = cCageTransform.eTransformMethod.simpleOnMap
                    Else
                        retVal = cCageTransform.eTransformMethod.optimalOnMap
                    End If
                Case 1 ' mouse map only
                    If cmbSolveMethod.SelectedIndex = 0 Then
                        retVal = cCageTransform.eTransformMethod.simpleOnCartogram
                    Else
                        retVal = cCageTransform.eTransformMethod.optimalOnCartogram
                    End If
                Case 2 ' both maps
                    retVal = cCageTransform.eTransformMethod.simpleOnBoth
            End Select
            Return retVal
        End Get
        Set(value As cCageTransform.eTransformMethod)
            ' Setting cmbAdjTarget also fires its SelectedIndexChanged handler, so adjTarget
            ' follows. Any value not listed falls back to source map with the optimal solver.
            Select Case value
                Case cCageTransform.eTransformMethod.optimalOnCartogram
                    Me.cmbAdjTarget.SelectedIndex = 1
                    Me.cmbSolveMethod.SelectedIndex = 1
                Case cCageTransform.eTransformMethod.optimalOnMap
                    Me.cmbAdjTarget.SelectedIndex = 0
                    Me.cmbSolveMethod.SelectedIndex = 1
                Case cCageTransform.eTransformMethod.simpleOnCartogram
                    Me.cmbAdjTarget.SelectedIndex = 1
                    Me.cmbSolveMethod.SelectedIndex = 0
                Case cCageTransform.eTransformMethod.simpleOnMap
                    Me.cmbAdjTarget.SelectedIndex = 0
                    Me.cmbSolveMethod.SelectedIndex = 0
                Case cCageTransform.eTransformMethod.simpleOnBoth
                    Me.cmbAdjTarget.SelectedIndex = 2
                    Me.cmbSolveMethod.SelectedIndex = 0
                Case Else
                    Me.cmbAdjTarget.SelectedIndex = 0
                    Me.cmbSolveMethod.SelectedIndex = 1
            End Select
        End Set
    End Property

    Public Property autoUpdateCartogram As Boolean
        Set(value As Boolean)
            chkAutoUpdateCartogram.Checked = value
        End Set
        Get
            Return chkAutoUpdateCartogram.Checked
        End Get
    End Property
    ''' <summary>
    ''' Zero means automatic legend classes. In the setter, only 0 or values above 1 change the
    ''' controls, so for example 0.5 or 1 leaves the form as it was. The getter relies on Validating
    ''' having kept the text a number above 1.
    ''' </summary>
    Public Property legendClassRatio As Double
        Set(value As Double)
            If value = 0 Then
                radAutoLegend.Checked = True
            End If
            If value > 1 Then
                radAutoLegend.Checked = False
                txtLegClassRatio.Text = CStr(value)
            End If
        End Set
        Get
            If radAutoLegend.Checked Then
                Return 0
            Else
                Return CDbl(txtLegClassRatio.Text)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the passed colour on cancel, so the outline colour and button keep their previous
    ''' value.
    ''' </summary>
    Private Function getColor(defaultColor As Color) As System.Drawing.Color
        Dim cdlColorChooser As New ColorDialog()
        If cdlColorChooser.ShowDialog() = DialogResult.OK Then
            Return cdlColorChooser.Color
        Else
            Return defaultColor
        End If
    End Function
    Private Sub frmOptions_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnOutlineColor_Click(sender As System.Object, e As System.EventArgs) Handles btnOutlineColor.Click
        outlineColor = getColor(outlineColor)
        btnOutlineColor.BackColor = outlineColor
    End Sub

    ''' <summary>
    ''' Copies the fields into the controls each time the form is shown. An autoSaveInterval that is
    ''' negative or above the spin box's Maximum is replaced by the spin box's current value rather
    ''' than raising an error.
    ''' </summary>
    Private Sub frmOptions_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
        btnOutlineColor.BackColor = outlineColor
        udOutlineWidth.Value = outlineWidth
        Select Case adjTarget
            Case eAdjustmentTarget.SourceMap
                cmbAdjTarget.SelectedIndex = 0
            Case eAdjustmentTarget.MouseMap
                cmbAdjTarget.SelectedIndex = 1
            Case eAdjustmentTarget.BothMaps
                cmbAdjTarget.SelectedIndex = 2
        End Select
        ' Str adds a leading space for positive numbers, which IsNumeric and Val in the Validated
        ' handler accept.
        txtMinShapeMetric.Text = Str(minShapeMetric)
        If autoSaveInterval >= 0 AndAlso udAutoSaveInterval.Maximum >= autoSaveInterval Then
            udAutoSaveInterval.Value = autoSaveInterval
        Else
            autoSaveInterval = CInt(udAutoSaveInterval.Value)
        End If

        ' Gives the solve combo a selection, so transferMethod reads index 0 or 1 instead of -1.
        If cmbSolveMethod.SelectedIndex = -1 Then
            cmbSolveMethod.SelectedIndex = 0
        End If

        ' Grows the form when the OK button extends below the client area. For example, a bottom
        ' of 420 with a client height of 400 adds 20 pixels.
        Dim verticalDiff As Integer = btnOK.Bottom - Me.ClientRectangle.Height
        If verticalDiff > 0 Then
            Me.Height = Me.Height + verticalDiff
        End If
    End Sub

    Private Sub udOutlineWidth_ValueChanged(sender As System.Object, e As System.EventArgs) Handles udOutlineWidth.ValueChanged
        outlineWidth = CInt(udOutlineWidth.Value)
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click

    End Sub

    ''' <summary>
    ''' Runs after focus has already left, so bad input is not blocked; it is reverted instead. For
    ''' example, "1.5" or "abc" restores the previous value, while "0.05" is stored.
    ''' </summary>
    Private Sub txtMinShapeMetric_Validated(sender As Object, e As System.EventArgs) Handles txtMinShapeMetric.Validated
        Dim valid As Boolean = True
        If IsNumeric(txtMinShapeMetric.Text) Then
            Dim thisField As Double = Val(txtMinShapeMetric.Text)
            If thisField <= 0 Then
                valid = False
            End If
            If thisField >= 1 Then
                valid = False
            End If
        Else
            valid = False
        End If
        If valid = False Then
            txtMinShapeMetric.Text = Str(minShapeMetric)
        Else
            minShapeMetric = Val(txtMinShapeMetric.Text)
        End If
    End Sub

    Private Sub udImgWidth_ValueChanged(sender As System.Object, e As System.EventArgs) Handles udImgWidth.ValueChanged
        imageSize.Width = CInt(udImgWidth.Value)
    End Sub

    Private Sub udImgHeight_ValueChanged(sender As System.Object, e As System.EventArgs) Handles udImgHeight.ValueChanged
        imageSize.Height = CInt(udImgHeight.Value)
    End Sub

    Private Sub udAutoSaveInterval_ValueChanged(sender As System.Object, e As System.EventArgs) Handles udAutoSaveInterval.ValueChanged
        autoSaveInterval = CInt(udAutoSaveInterval.Value)
    End Sub

    ''' <summary>
    ''' Setting Cancel keeps focus in the box until the text is a finite number above 1. For
    ''' example, "1" is rejected and "1.2" is accepted.
    ''' </summary>
    Private Sub txtLegClassRatio_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtLegClassRatio.Validating
        Dim valid As Boolean = False
        If IsNumeric(txtLegClassRatio.Text) Then
            Dim thisField As Double = CDbl(txtLegClassRatio.Text)
            If Not Double.IsInfinity(thisField) AndAlso Not Double.IsNaN(thisField) Then
                If thisField > 1 Then
                    valid = True
                End If
            End If
        End If
        If Not valid Then
            MsgBox("Ratio must be valid number greater than 1.")
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Enables the ratio text box only while the user-defined ratio option is checked.
    ''' </summary>
    Private Sub radLegendDefinedRatio_CheckedChanged(sender As Object, e As System.EventArgs) Handles radLegendDefinedRatio.CheckedChanged
        If radLegendDefinedRatio.Checked Then
            txtLegClassRatio.Enabled = True
        Else
            txtLegClassRatio.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Also fires when the Shown handler or the transferMethod setter sets the index, which keeps
    ''' adjTarget current in every case.
    ''' </summary>
    Private Sub cmbAdjTarget_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbAdjTarget.SelectedIndexChanged
        Select Case cmbAdjTarget.SelectedIndex
            Case 0 'default source map
                adjTarget = eAdjustmentTarget.SourceMap
            Case 1
                adjTarget = eAdjustmentTarget.MouseMap
            Case 2
                adjTarget = eAdjustmentTarget.BothMaps
        End Select
    End Sub
End Class
