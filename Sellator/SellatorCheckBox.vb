''' <summary>
''' Check box of the touch screen dialogs: a large box drawn white with a tick when Checked.
''' A touch toggles Checked like a normal check box.
''' </summary>
Public Class SellatorCheckBox
    Inherits CheckBox

    Public Sub New()
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.ForeColor = Color.White
        Me.Font = New Font("Arial", 12.0!, FontStyle.Bold)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim BoxSize As Integer = Math.Max(Math.Min(Me.Height, Me.Width) - 4, 8)
        Dim Box As New Rectangle(2, (Me.Height - BoxSize) \ 2, BoxSize, BoxSize)
        g.Clear(If(Me.Parent IsNot Nothing, Me.Parent.BackColor, Me.BackColor))
        g.FillRectangle(If(Me.Enabled, Brushes.White, Brushes.LightGray), Box)
        g.DrawRectangle(Pens.Black, Box)
        If Me.Checked Then
            Using p As New Pen(Color.Black, Math.Max(BoxSize \ 8, 2))
                g.DrawLines(p, New Point() {New Point(Box.Left + BoxSize \ 5, Box.Top + BoxSize \ 2), _
                                            New Point(Box.Left + BoxSize \ 2 - 1, Box.Bottom - BoxSize \ 5), _
                                            New Point(Box.Right - BoxSize \ 6, Box.Top + BoxSize \ 5)})
            End Using
        End If
        ' The text, if any, only fits when the control is wider than the box.
        If Me.Width > BoxSize + 10 Then
            Dim TextRect As New Rectangle(Box.Right + 6, 0, Me.Width - Box.Right - 6, Me.Height)
            TextRenderer.DrawText(g, Me.Text, Me.Font, TextRect, If(Me.Enabled, Me.ForeColor, Color.Gray), TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
        End If
    End Sub
End Class
