' Deletes the files directly inside a folder and then the folder itself. Each deletion gets up to
' ten tries with a growing pause, and a last try follows a prompt to the user.
Imports System.IO
Imports System.Threading

Public Class bkFiles

    ''' <summary>
    ''' Deletes a folder with a bunch of tries in case the first one fails.
    ''' </summary>
    ''' <param name="folder">The folder to delete, with its contents.</param>
    ''' <remarks></remarks>
    Public Shared Sub deleteFolderAndContents(folder As String)
        Dim numTries As Integer, status As Boolean
        ' Only top-level files are removed. Directory.Delete below is not recursive, so it only
        ' succeeds once the folder holds nothing.
        For Each f As String In IO.Directory.GetFiles(folder)
            numTries = 0
            status = False
            ' Stops at the first success or after the tenth failure; a file that still fails is
            ' left and the next one is tried.
            Do Until status = True Or numTries = 10
                status = True
                numTries += 1
                Try
                    ' Pauses the square of the try count in milliseconds: 1, 4, 9 … up to 100 ms.
                    Thread.Sleep(CInt(numTries ^ 2))
                    File.Delete(f)
                Catch
                    status = False
                End Try
            Loop
        Next
        numTries = 0
        status = False
        Do Until status = True Or numTries = 10
            status = True
            numTries += 1
            Try
                Thread.Sleep(CInt(numTries ^ 2))
                Directory.Delete(folder)
            Catch
                status = False
            End Try
        Loop
        If status = False Then
            MsgBox("The program is unable to delete a temp folder and needs your help. Just press OK and everything should be fine.")
            Try
                Directory.Delete(folder)
            Catch
                MsgBox("Looks like I was a bit too optimistic. I was still unable to delete the temp folder, so you'll need to delete it manually.")
            End Try
        End If
    End Sub

End Class
