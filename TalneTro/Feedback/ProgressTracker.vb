Imports System.Windows.Forms

Namespace Feedback

    ''' <summary>
    ''' Shows the progress of a long task in a Label while the task runs on the UI thread. The label
    ''' may be Nothing and can be attached later with setLabel. Every caller passes Nothing for the
    ''' ProgressBar, so it is not read.
    ''' </summary>
    Public Class ProgressTracker

        Private pLabel As Label
        Private pTask As String = ""
        Private pSubText As String = ""
        Private pTotal As Integer
        Private pShownAt As Integer

        ''' <summary>
        ''' The screen is refreshed only every displayInterval completions (and at the last one).
        ''' </summary>
        Public Property displayInterval As Integer = 1

        Public Sub New(label As Label, bar As ProgressBar)
            pLabel = label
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
            pShownAt = 0
            show(taskText)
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
            If done - pShownAt < displayInterval AndAlso done < pTotal Then Return
            pShownAt = done
            show(pTask & " " & pSubText & done & " of " & pTotal)
        End Sub

        Public Sub finishTask(taskText As String)
            show(taskText)
        End Sub

        Private Sub show(text As String)
            If pLabel IsNot Nothing Then
                pLabel.Text = text
                pLabel.Refresh()
            End If
        End Sub

    End Class

End Namespace
