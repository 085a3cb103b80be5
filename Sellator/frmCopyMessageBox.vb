''' <summary>
''' Question box for a copy: copy this one, copy to all, or cancel. No caller in the program
''' names a result yet, so the three answers are the plain ones.
''' </summary>
Public Class frmCopyMessageBox
    Inherits SellatorForm

    Public Enum CopyMessageBoxResult
        Cancel
        Copy
        CopyAll
    End Enum

    Private Header As SellatorHeader
    Private labMessage As SellatorLabel
    Private WithEvents btnCopy As SellatorButton
    Private WithEvents btnCopyAll As SellatorButton
    Private WithEvents btnCancel As SellatorButton
    ''' <summary>
    ''' Starts as Cancel, and ShowCopyMessageBox sets it back to Cancel before each showing. Closing
    ''' the window any way other than one of the three buttons therefore returns Cancel.
    ''' </summary>
    Private m_Result As CopyMessageBoxResult = CopyMessageBoxResult.Cancel

    Public Sub New()
        Me.ClientSize = New Size(440, 220)
        Me.TopMost = True

        Header = NewHeader(3, 30)
        labMessage = NewLabel("labMessage", 10, 40, Me.ClientSize.Width - 20, Me.ClientSize.Height - 100, 11.0!, ContentAlignment.MiddleCenter, False)
        ' The three buttons sit in one row at x 100, 210 and 320, each 100 wide with a 10 pixel
        ' gap. Their top is 220 - 55 = 165, which leaves 10 pixels below the 45 pixel buttons.
        btnCopy = NewButton("btnCopy", 100, Me.ClientSize.Height - 55, 100, 45)
        btnCopyAll = NewButton("btnCopyAll", 210, Me.ClientSize.Height - 55, 100, 45)
        btnCancel = NewButton("btnCancel", 320, Me.ClientSize.Height - 55, 100, 45)
    End Sub

    Public Function ShowCopyMessageBox(ByVal Caption As String, ByVal Message As String) As CopyMessageBoxResult
        Header.Text = Caption
        labMessage.Text = Message
        btnCopy.Text = GetText("btnCopy", "Copy")
        btnCopyAll.Text = GetText("btnCopyAll", "Copy to all")
        btnCancel.Text = GetText("btnCancel", "Cancel")
        ' The form instance can be shown again, so without this reset a Copy or CopyAll from the
        ' last showing would be returned when the window is closed without a button.
        m_Result = CopyMessageBoxResult.Cancel
        Me.ShowDialog()
        Return m_Result
    End Function

    ''' <summary>
    ''' One handler serves all three buttons and tells them apart by sender identity. Any sender
    ''' other than btnCopy or btnCopyAll gives Cancel, and the dialog closes in every case, so
    ''' ShowDialog returns right after the result is set.
    ''' </summary>
    Private Sub HandleButtons(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCopy.Click, btnCopyAll.Click, btnCancel.Click
        If sender Is btnCopy Then
            m_Result = CopyMessageBoxResult.Copy
        ElseIf sender Is btnCopyAll Then
            m_Result = CopyMessageBoxResult.CopyAll
        Else
            m_Result = CopyMessageBoxResult.Cancel
        End If
        Me.Close()
    End Sub
End Class
