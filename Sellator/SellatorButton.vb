''' <summary>
''' Touch button. It draws its text and its state: Checked (set by code only, a click never
''' changes it), disabled, pressed. The User images, when set, replace the plain surfaces.
''' ClickDelay (ms) drops a second click that comes sooner than that after the first one.
''' </summary>
Public Class SellatorButton
    Inherits Button

    ''' <summary>
    ''' The type only changes painting: btTimeAdjust and btDateAdjust get a bluish face, btLeft and
    ''' btRight an arrow, and the two Empty types are drawn alike.
    ''' </summary>
    Public Enum eButtonType
        btBigEmpty
        btSmallEmpty
        btTimeAdjust
        btDateAdjust
        btLeft
        btRight
    End Enum

    Private m_ButtonType As eButtonType = eButtonType.btBigEmpty
    Private m_Checked As Boolean = False
    ''' <summary>
    ''' MinValue makes the first click always pass the ClickDelay check.
    ''' </summary>
    Private m_LastClick As DateTime = DateTime.MinValue
    ''' <summary>
    ''' True from mouse down to mouse up; the button is drawn as active meanwhile.
    ''' </summary>
    Private m_isPressed As Boolean = False
    Private m_UserActiveImage As Image
    Private m_UserDisableImage As Image
    Private m_UserPassivImage As Image

    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint hands all drawing to OnPaint, the double buffer
        ' draws off screen first, and ResizeRedraw repaints after a size change.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        Me.Font = New Font("Arial", 10.0!, FontStyle.Bold)
        Me.Size = New Size(125, 48)
    End Sub

    Public Property ButtonType As eButtonType
        Get
            Return m_ButtonType
        End Get
        Set(ByVal value As eButtonType)
            m_ButtonType = value
            ' Each setter that changes the look invalidates, so the new state shows at the next
            ' paint.
            Invalidate()
        End Set
    End Property

    Public Property Checked As Boolean
        Get
            Return m_Checked
        End Get
        Set(ByVal value As Boolean)
            m_Checked = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Zero or less turns the click filter off.
    ''' </summary>
    Public Property ClickDelay As Integer

    ''' <summary>
    ''' Set by the designer files; the button does not use them.
    ''' </summary>
    Public Property DesignTimeVisible As Byte
    Public Property DesktopCompatible As Byte

    ''' <summary>
    ''' When True a click also asks the hardware to start a current measurement.
    ''' </summary>
    Public Property SendStartCurrentMeasurementEvent As Boolean

    Public Property UserActiveImage As Image
        Get
            Return m_UserActiveImage
        End Get
        Set(ByVal value As Image)
            m_UserActiveImage = value
            Invalidate()
        End Set
    End Property

    Public Property UserDisableImage As Image
        Get
            Return m_UserDisableImage
        End Get
        Set(ByVal value As Image)
            m_UserDisableImage = value
            Invalidate()
        End Set
    End Property

    Public Property UserPassivImage As Image
        Get
            Return m_UserPassivImage
        End Get
        Set(ByVal value As Image)
            m_UserPassivImage = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        ' Example: with ClickDelay 500, clicks at 0 and 300 ms drop the second; m_LastClick stays
        ' at 0, so a third click at 600 ms passes.
        If ClickDelay > 0 AndAlso Now.Subtract(m_LastClick).TotalMilliseconds < ClickDelay Then
            Exit Sub
        End If
        m_LastClick = Now
        If SendStartCurrentMeasurementEvent Then
            ' A failed measurement start is swallowed, so the Click event is still raised.
            Try
                If clsMain.Base IsNot Nothing AndAlso clsMain.Base.Hardware IsNot Nothing Then
                    clsMain.Base.Hardware.StartCurrentMeasurement()
                End If
            Catch ex As Exception
            End Try
        End If
        ' The Click event is raised only here, after the delay check.
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal mevent As MouseEventArgs)
        m_isPressed = True
        Invalidate()
        MyBase.OnMouseDown(mevent)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal mevent As MouseEventArgs)
        m_isPressed = False
        Invalidate()
        MyBase.OnMouseUp(mevent)
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        Invalidate()
        MyBase.OnEnabledChanged(e)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        Invalidate()
        MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        Dim g As Graphics = pevent.Graphics
        Dim r As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        ' The parent's colour fills what the face and image leave uncovered; without a parent a
        ' fixed blue is used.
        g.Clear(If(Me.Parent IsNot Nothing, Me.Parent.BackColor, Color.FromArgb(31, 70, 125)))

        Dim UserImage As Image
        ' Disabled wins over checked and pressed, which share the active image. When the image for
        ' the chosen state is Nothing, the plain face is drawn even if other images are set.
        If Not Me.Enabled Then
            UserImage = m_UserDisableImage
        ElseIf m_Checked Or m_isPressed Then
            UserImage = m_UserActiveImage
        Else
            UserImage = m_UserPassivImage
        End If

        ' The text turns grey only on a plain disabled face; over a user image it stays black.
        Dim TextColor As Color = Color.Black
        If UserImage IsNot Nothing Then
            g.DrawImage(UserImage, 0, 0, Me.Width, Me.Height)
        Else
            Dim Face As Color
            If Not Me.Enabled Then
                Face = Color.FromArgb(150, 150, 150)
                TextColor = Color.FromArgb(90, 90, 90)
            ElseIf m_isPressed Then
                Face = Color.FromArgb(255, 200, 60)
            ElseIf m_Checked Then
                Face = Color.FromArgb(255, 165, 0)
            ElseIf m_ButtonType = eButtonType.btTimeAdjust Or m_ButtonType = eButtonType.btDateAdjust Then
                Face = Color.FromArgb(200, 215, 235)
            Else
                Face = Color.FromArgb(230, 235, 240)
            End If
            Using b As New SolidBrush(Face)
                g.FillRectangle(b, r)
            End Using
            Using p As New Pen(If(m_Checked, Color.White, Color.Black), If(m_Checked, 3, 1))
                g.DrawRectangle(p, r)
            End Using
        End If

        ' Arrow buttons show a triangle on their side; the text, if any, fills the rest.
        Dim TextRect As Rectangle = r
        If m_ButtonType = eButtonType.btLeft Or m_ButtonType = eButtonType.btRight Then
            ' Example for the default 125 x 48 size: h = 16 and cy = 24, so the left arrow has
            ' corners (6,24), (22,8) and (22,40), and its text starts at x = 28 with width 97.
            Dim h As Integer = Me.Height \ 3
            Dim cy As Integer = Me.Height \ 2
            Dim Arrow() As Point
            If m_ButtonType = eButtonType.btLeft Then
                Arrow = New Point() {New Point(6, cy), New Point(6 + h, cy - h), New Point(6 + h, cy + h)}
                TextRect = New Rectangle(12 + h, 0, Me.Width - 12 - h, Me.Height)
            Else
                Arrow = New Point() {New Point(Me.Width - 6, cy), New Point(Me.Width - 6 - h, cy - h), New Point(Me.Width - 6 - h, cy + h)}
                TextRect = New Rectangle(0, 0, Me.Width - 12 - h, Me.Height)
            End If
            Using b As New SolidBrush(TextColor)
                g.FillPolygon(b, Arrow)
            End Using
        End If

        ' WordBreak wraps text that is too wide onto several centred lines.
        TextRenderer.DrawText(g, Me.Text, Me.Font, TextRect, TextColor, _
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
    End Sub
End Class
