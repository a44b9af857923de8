Imports System.Windows.Forms

Namespace Feedback

    ''' <summary>
    ''' Shows the progress of a long task in a Label (and a ProgressBar if one is given) while the
    ''' task runs on the UI thread. Either control may be Nothing; the label can be attached later
    ''' with setLabel.
    ''' </summary>
    Public Class ProgressTracker

        Private pLabel As Label
        Private ReadOnly pBar As ProgressBar
        Private pTask As String = ""
        Private pSubText As String = ""
        Private pTotal As Integer
        Private pCompleted As Integer
        Private pShownAt As Integer

        ''' <summary>
        ''' The screen is refreshed only every displayInterval completions (and at the last one).
        ''' </summary>
        Public Property displayInterval As Integer = 1

        Public Sub New(label As Label, bar As ProgressBar)
            pLabel = label
            pBar = bar
        End Sub

        Public Sub setLabel(label As Label)
            pLabel = label
        End Sub

        ''' <summary>
        ''' Starts a task: shows its text and clears the count and the caption.
        ''' </summary>
        Public Sub initializeTask(taskText As String)
            pTask = taskText
            pSubText = ""
            pTotal = 0
            pCompleted = 0
            pShownAt = 0
            show(taskText, 0)
        End Sub

        Public Sub setTotal(total As Integer)
            pTotal = total
        End Sub

        ''' <summary>
        ''' The caption put before the count, e.g. "Vertex " gives "Vertex 120 of 5000".
        ''' </summary>
        Public Sub changeSubText(subText As String)
            pSubText = subText
        End Sub

        Public Sub setCompleted(done As Integer)
            pCompleted = done
            If done - pShownAt < displayInterval AndAlso done < pTotal Then Return
            pShownAt = done
            show(pTask & " " & pSubText & done & " of " & pTotal, done)
        End Sub

        Public Sub finishTask(taskText As String)
            show(taskText, pTotal)
        End Sub

        Private Sub show(text As String, done As Integer)
            If pLabel IsNot Nothing Then
                pLabel.Text = text
                pLabel.Refresh()
            End If
            If pBar IsNot Nothing Then
                pBar.Maximum = Math.Max(pTotal, 1)
                pBar.Value = Math.Min(Math.Max(done, 0), pBar.Maximum)
                pBar.Refresh()
            End If
        End Sub

    End Class

End Namespace
