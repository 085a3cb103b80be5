''' <summary>
''' Base of all dialogs of the touch screen: no frame, the dark blue background, centred. Forms
''' are laid out on the 800x480 design area clsMain.GlobalSize; one that fits into it is scaled
''' by clsMain.GlobalScale when it loads (the on-screen keyboards scale their pictures the same
''' way). A maximized form takes the screen's bounds, so its anchors bring every control into
''' view (no window manager applies the maximized state); other larger forms are left as they are.
''' </summary>
Public Class SellatorForm
    Inherits Form

    Private m_isScaled As Boolean = False

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.FromArgb(31, 70, 125)
    End Sub

    ''' <summary>
    ''' The scaling is done before the Load handlers run, so a handler that centres the form
    ''' with Me.Width already sees the final size.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        If Not m_isScaled Then
            m_isScaled = True
            If Me.WindowState = FormWindowState.Maximized Then
                Me.WindowState = FormWindowState.Normal
                Me.Bounds = Screen.PrimaryScreen.Bounds
            ElseIf Me.Width <= clsMain.GlobalSize.Width And Me.Height <= clsMain.GlobalSize.Height Then
                Me.Scale(clsMain.GlobalScale)
            End If
        End If
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' The text of Key in the current language, or DefaultText while there is no Base or no
    ''' loaded language (message boxes can come before both exist).
    ''' </summary>
    Public Shared Function GetText(ByVal Key As String, ByVal DefaultText As String) As String
        Try
            If clsMain.Base IsNot Nothing AndAlso clsMain.Base.Language IsNot Nothing Then
                Dim Text As String = clsMain.Base.Language.GetText(Key, DefaultText)
                If Text IsNot Nothing Then Return Text
            End If
        Catch ex As Exception
        End Try
        Return DefaultText
    End Function

    ''' <summary>
    ''' The title bar across the top of a dialog, Margin pixels from its edges.
    ''' </summary>
    Protected Function NewHeader(ByVal Margin As Integer, ByVal Height As Integer) As SellatorHeader
        Dim Header As New SellatorHeader
        Header.Location = New Point(Margin, Margin)
        Header.Size = New Size(Me.ClientSize.Width - 2 * Margin, Height)
        Me.Controls.Add(Header)
        Return Header
    End Function

    Protected Function NewButton(ByVal Name As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, _
                                 Optional ByVal ButtonType As SellatorButton.eButtonType = SellatorButton.eButtonType.btSmallEmpty) As SellatorButton
        Dim Button As New SellatorButton
        Button.ButtonType = ButtonType
        Button.Name = Name
        Button.Location = New Point(Left, Top)
        Button.Size = New Size(Width, Height)
        Me.Controls.Add(Button)
        Return Button
    End Function

    ''' <summary>
    ''' A label in bold Arial: white text on the form, or for a value black text on white.
    ''' </summary>
    Protected Function NewLabel(ByVal Name As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, _
                                ByVal FontSize As Single, ByVal Align As ContentAlignment, ByVal isValue As Boolean) As SellatorLabel
        Dim Label As New SellatorLabel
        Label.Name = Name
        Label.Location = New Point(Left, Top)
        Label.Size = New Size(Width, Height)
        Label.Font = New Font("Arial", FontSize, FontStyle.Bold)
        Label.TextAlign = Align
        If isValue Then
            Label.BackColor = Color.White
            Label.ForeColor = Color.Black
        Else
            Label.ForeColor = Color.White
        End If
        Me.Controls.Add(Label)
        Return Label
    End Function
End Class
