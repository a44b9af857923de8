Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A box with a coloured header. Clicking the header, or calling toggle, hides the controls placed
''' in the box and shrinks it to its header, or shows them again at the height it had before, or
''' taller where a control placed in it reaches lower.
''' </summary>
Public Class CollapsableGroup

    Public Event toggled()

    Private pExpanded As Boolean = True
    Private expandedHeight As Integer

    Public Property headerText As String
        Get
            Return lblHeader.Text
        End Get
        Set(value As String)
            lblHeader.Text = value
        End Set
    End Property

    Public Property headerBackgroundColor As Color
        Get
            Return lblHeader.BackColor
        End Get
        Set(value As Color)
            lblHeader.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' True while the controls are shown; a new group starts expanded.
    ''' </summary>
    Public ReadOnly Property expanded As Boolean
        Get
            Return pExpanded
        End Get
    End Property

    Public Sub toggle()
        pExpanded = Not pExpanded
        For Each c As Control In Controls
            If c IsNot lblHeader Then c.Visible = pExpanded
        Next
        If pExpanded Then
            Height = expandedHeight
            fitControls()
        Else
            expandedHeight = Height
            ' The border takes the difference between the outer and the client height.
            Height = lblHeader.Height + Height - ClientSize.Height
        End If
        RaiseEvent toggled()
    End Sub

    ''' <summary>
    ''' Grows the box, as it expands, so that it shows every control placed in it.
    ''' </summary>
    Private Sub fitControls()
        Dim bottom As Integer = Controls.Cast(Of Control).Max(Function(c) c.Bottom + c.Margin.Bottom)
        Height = Math.Max(Height, bottom + Height - ClientSize.Height)
    End Sub

    Private Sub lblHeader_Click(sender As Object, e As EventArgs) Handles lblHeader.Click
        toggle()
    End Sub

End Class
