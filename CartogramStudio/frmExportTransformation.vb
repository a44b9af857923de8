' Builds a folder tree that loads lazily: drives are listed on load, each node gets a placeholder
' child so it shows an expand arrow, and real subfolders are read only on expansion. Selecting a
' node stores its Tag path in selectedFolder.
Imports System.IO

Public Class frmExportTransformation

    ''' <summary>
    ''' The full path of the folder selected last, or "" before one is.
    ''' </summary>
    Public selectedFolder As String = ""

    Private Sub frmExportTransformation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For i As Integer = 0 To DriveInfo.GetDrives().Count() - 1
            Dim drive As DriveInfo = IO.DriveInfo.GetDrives()(i)

            Dim node As New TreeNode
            node.Text = drive.Name
            node.Tag = drive.Name
            node.Nodes.Add("*DUMMY*")
            tvFolder.Nodes.Add(node)
        Next
    End Sub
    Private Sub tvFolder_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvFolder.AfterSelect
        ' Placeholder nodes have no Tag, so selecting one yields "".
        selectedFolder = If(e.Node.Tag?.ToString, "")
    End Sub
    Private Sub tvFolder_BeforeCollapse(sender As Object, e As TreeViewCancelEventArgs) Handles tvFolder.BeforeCollapse
        ' Dropping loaded children and restoring the placeholder makes the next expansion re-read
        ' the disk.
        e.Node.Nodes.Clear()
        e.Node.Nodes.Add("*DUMMY*")
    End Sub

    Private Sub tvFolder_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles tvFolder.BeforeExpand
        e.Node.Nodes.Clear()

        Dim dirInfo As New IO.DirectoryInfo(e.Node.Tag.ToString)

        Dim subdirs As IO.DirectoryInfo()
        Try
            subdirs = dirInfo.GetDirectories
        Catch ex As UnauthorizedAccessException
            Exit Sub
        Catch ex As IO.IOException
            Exit Sub
        End Try

        For Each subdir As IO.DirectoryInfo In subdirs
            Dim node As New TreeNode
            node.Tag = subdir.FullName
            node.Text = subdir.Name
            node.Nodes.Add("*DUMMY*")
            e.Node.Nodes.Add(node)
        Next
    End Sub
End Class
