''' <summary>
''' Title bar of a dialog: Text on the left and GroupText, when set, on the right.
''' </summary>
Public Class SellatorHeader
    Inherits Control

    Private m_GroupText As String = ""

    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint makes OnPaint draw the whole bar, and ResizeRedraw
        ' repaints it after a resize, so the bottom line and the right-aligned GroupText follow
        ' the new width.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        Me.BackColor = Color.FromArgb(12, 36, 74)
        Me.ForeColor = Color.White
        Me.Font = New Font("Arial", 14.0!, FontStyle.Bold)
        Me.Size = New Size(300, 35)
    End Sub

    Public Property GroupText As String
        Get
            Return m_GroupText
        End Get
        Set(ByVal value As String)
            m_GroupText = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Text is painted only by OnPaint, so a changed title needs a repaint.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        Invalidate()
        MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(Me.BackColor)
        Using p As New Pen(Color.White, 2)
            g.DrawLine(p, 0, Me.Height - 1, Me.Width, Me.Height - 1)
        End Using
        ' Both texts share one rectangle, 6 pixels in from each side: the title is left-aligned
        ' and cut with an ellipsis, while GroupText is right-aligned in yellow.
        Dim TextRect As New Rectangle(6, 0, Me.Width - 12, Me.Height)
        TextRenderer.DrawText(g, Me.Text, Me.Font, TextRect, Me.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
        If m_GroupText <> "" Then
            TextRenderer.DrawText(g, m_GroupText, Me.Font, TextRect, Color.Yellow, TextFormatFlags.VerticalCenter Or TextFormatFlags.Right)
        End If
    End Sub
End Class
