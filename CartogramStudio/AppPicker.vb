' A start-up chooser form whose buttons each open one tool window and then hide, close and dispose
' the chooser itself.
Imports FeatureSimplification

Public Class AppPicker

    Private Sub btnLaunchCartogramStudio_Click(sender As Object, e As EventArgs) Handles btnLaunchCartogramStudio.Click
        Me.Hide()
        ' Shown through its class name, whereas the simplifier is shown through a new instance.
        frmCartogramStudio.Show()
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub btnLaunchMeshMaker_Click(sender As Object, e As EventArgs) Handles btnLaunchMeshMaker.Click
        Me.Hide()
        frmMeshMaker.Show()
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub btnLaunchSimplifier_Click(sender As Object, e As EventArgs) Handles btnLaunchSimplifier.Click
        Me.Hide()
        ' Unlike the other two tools, the simplifier form is created with New here.
        Dim f As New frmSimplification
        f.Show()
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub AppPicker_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
