''' <summary>
''' Text entry through the on-screen keyboard. The keyboard's ENTER key ends with OK and hands the
''' typed text back in Value; its EXIT key ends with Cancel and leaves Value as it was.
''' </summary>
Public Class frmTextValueInput
    Inherits SellatorForm

    Private WithEvents Header As SellatorHeader
    Private WithEvents labValue As SellatorLabel
    Private WithEvents Keyboard As SellatorTextKeyboard
    Private m_Value As String = ""
    Private m_isPassword As Boolean = False
    Private m_Result As DialogResult = DialogResult.Cancel

    Public Sub New()
        Me.ClientSize = clsMain.GlobalSize

        Header = New SellatorHeader
        Header.Location = New Point(5, 5)
        Header.Size = New Size(Me.ClientSize.Width - 10, 35)

        labValue = New SellatorLabel
        labValue.Name = "labValue"
        labValue.BackColor = Color.White
        labValue.ForeColor = Color.Black
        labValue.Font = New Font("Arial", 16.0!, FontStyle.Bold)
        labValue.TextAlign = ContentAlignment.MiddleLeft
        labValue.Location = New Point(35, 50)
        labValue.Size = New Size(730, 36)

        Keyboard = New SellatorTextKeyboard
        Keyboard.Name = "Keyboard"
        Keyboard.Location = New Point(35, 100)

        Me.Controls.AddRange(New Control() {Header, labValue, Keyboard})
    End Sub

    ''' <summary>
    ''' OnlyFileSystemCharacters switches the keyboard to the characters allowed in file names;
    ''' isPassword shows one * per character.
    ''' </summary>
    Public Function ShowTextValueInputDialog(ByVal Caption As String, ByRef Value As String, Optional ByVal OnlyFileSystemCharacters As Boolean = False, Optional ByVal isPassword As Boolean = False) As DialogResult
        If Value Is Nothing Then Value = ""
        Header.Text = Caption
        m_Value = Value
        m_isPassword = isPassword
        m_Result = DialogResult.Cancel
        Keyboard.IsOnlyFileSystemCharacters = OnlyFileSystemCharacters
        Keyboard.Value = Value
        ShowValue()
        Me.ShowDialog()
        If m_Result = DialogResult.OK Then Value = m_Value
        Return m_Result
    End Function

    Private Sub ShowValue()
        If m_isPassword Then
            labValue.Text = New String("*"c, m_Value.Length)
        Else
            labValue.Text = m_Value
        End If
    End Sub

    Private Sub Keyboard_ValueChanged(ByVal NewValue As String) Handles Keyboard.ValueChanged
        m_Value = NewValue
        ShowValue()
    End Sub

    Private Sub Keyboard_ExtendedKeyPressed(ByVal Key As SellatorTextKeyboard.eExtendedKey) Handles Keyboard.ExtendedKeyPressed
        If Key = SellatorTextKeyboard.eExtendedKey.skEnter Then
            m_Result = DialogResult.OK
        Else
            m_Result = DialogResult.Cancel
        End If
        Me.Close()
    End Sub
End Class
