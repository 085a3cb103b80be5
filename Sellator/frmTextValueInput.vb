''' <summary>
''' Text entry through the on-screen keyboard. The keyboard's ENTER key ends with OK and hands the
''' typed text back in Value; its EXIT key ends with Cancel and leaves Value as it was.
''' </summary>
Public Class frmTextValueInput
    Inherits SellatorForm

    Private Header As SellatorHeader
    Private labValue As SellatorLabel
    Private WithEvents Keyboard As SellatorTextKeyboard
    Private m_isPassword As Boolean = False
    Private m_Result As DialogResult = DialogResult.Cancel

    Public Sub New()
        Me.ClientSize = clsMain.GlobalSize

        Header = NewHeader(5, 35)
        labValue = NewLabel("labValue", 35, 50, 730, 36, 16.0!, ContentAlignment.MiddleLeft, True)

        Keyboard = New SellatorTextKeyboard
        Keyboard.Name = "Keyboard"
        Keyboard.Location = New Point(35, 100)
        Me.Controls.Add(Keyboard)
    End Sub

    ''' <summary>
    ''' OnlyFileSystemCharacters switches the keyboard to the characters allowed in file names;
    ''' isPassword shows one * per character.
    ''' </summary>
    Public Function ShowTextValueInputDialog(ByVal Caption As String, ByRef Value As String, Optional ByVal OnlyFileSystemCharacters As Boolean = False, Optional ByVal isPassword As Boolean = False) As DialogResult
        If Value Is Nothing Then Value = ""
        Header.Text = Caption
        m_isPassword = isPassword
        m_Result = DialogResult.Cancel
        Keyboard.IsOnlyFileSystemCharacters = OnlyFileSystemCharacters
        Keyboard.Value = Value
        ShowValue()
        Me.ShowDialog()
        If m_Result = DialogResult.OK Then Value = Keyboard.Value
        Return m_Result
    End Function

    Private Sub ShowValue()
        If m_isPassword Then
            labValue.Text = New String("*"c, Keyboard.Value.Length)
        Else
            labValue.Text = Keyboard.Value
        End If
    End Sub

    Private Sub Keyboard_ValueChanged(ByVal NewValue As String) Handles Keyboard.ValueChanged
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
