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

    Private WithEvents Header As SellatorHeader
    Private WithEvents labMessage As SellatorLabel
    Private WithEvents btnCopy As SellatorButton
    Private WithEvents btnCopyAll As SellatorButton
    Private WithEvents btnCancel As SellatorButton
    Private m_Result As CopyMessageBoxResult = CopyMessageBoxResult.Cancel

    Public Sub New()
        Me.ClientSize = New Size(440, 220)
        Me.TopMost = True

        Header = New SellatorHeader
        Header.Location = New Point(3, 3)
        Header.Size = New Size(Me.ClientSize.Width - 6, 30)

        labMessage = New SellatorLabel
        labMessage.Location = New Point(10, 40)
        labMessage.Size = New Size(Me.ClientSize.Width - 20, Me.ClientSize.Height - 100)
        labMessage.Font = New Font("Arial", 11.0!, FontStyle.Bold)
        labMessage.ForeColor = Color.White
        labMessage.TextAlign = ContentAlignment.MiddleCenter

        btnCopy = NewButton("btnCopy", 100)
        btnCopyAll = NewButton("btnCopyAll", 210)
        btnCancel = NewButton("btnCancel", 320)
        Me.Controls.AddRange(New Control() {Header, labMessage, btnCopy, btnCopyAll, btnCancel})
    End Sub

    Private Function NewButton(ByVal Name As String, ByVal Left As Integer) As SellatorButton
        Dim Button As New SellatorButton
        Button.ButtonType = SellatorButton.eButtonType.btSmallEmpty
        Button.Name = Name
        Button.Size = New Size(100, 45)
        Button.Location = New Point(Left, Me.ClientSize.Height - 55)
        Return Button
    End Function

    Public Function ShowCopyMessageBox(ByVal Caption As String, ByVal Message As String) As CopyMessageBoxResult
        Header.Text = Caption
        labMessage.Text = Message
        btnCopy.Text = GetText("btnCopy", "Copy")
        btnCopyAll.Text = GetText("btnCopyAll", "Copy to all")
        btnCancel.Text = GetText("btnCancel", "Cancel")
        m_Result = CopyMessageBoxResult.Cancel
        Me.ShowDialog()
        Return m_Result
    End Function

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
