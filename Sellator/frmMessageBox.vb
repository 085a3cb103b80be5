''' <summary>
''' Message box of the touch screen. ShowMessageBox waits for one of the buttons and returns its
''' DialogResult; ShowMessageBoxLong shows the message without waiting, until Close. Both work
''' before clsMain.Base and its language exist, and from any thread: a call off the UI thread is
''' passed to the thread of the first open form.
''' </summary>
Public Class frmMessageBox
    Inherits SellatorForm

    Private Header As SellatorHeader
    Private labMessage As SellatorLabel
    Private m_Buttons As New List(Of SellatorButton)
    Private m_Result As DialogResult = DialogResult.None

    Public Sub New()
        Me.ClientSize = New Size(440, 220)
        Me.TopMost = True

        Header = NewHeader(3, 30)
        labMessage = NewLabel("labMessage", 10, 40, Me.ClientSize.Width - 20, Me.ClientSize.Height - 100, 11.0!, ContentAlignment.MiddleCenter, False)
    End Sub

    Public Function ShowMessageBox(ByVal Caption As String, ByVal Message As String, Optional ByVal Buttons As MessageBoxButtons = MessageBoxButtons.OK) As DialogResult
        Dim Owner As Form = GetUIForm()
        If Owner IsNot Nothing AndAlso Owner.InvokeRequired Then
            Return CType(Owner.Invoke(New Func(Of String, String, MessageBoxButtons, DialogResult)(AddressOf ShowMessageBox), Caption, Message, Buttons), DialogResult)
        End If
        PrepareBox(Caption, Message, Buttons)
        Me.ShowDialog()
        Return m_Result
    End Function

    Public Sub ShowMessageBoxLong(ByVal Caption As String, ByVal Message As String, ByVal Buttons As MessageBoxButtons)
        Dim Owner As Form = GetUIForm()
        If Owner IsNot Nothing AndAlso Owner.InvokeRequired Then
            Owner.Invoke(New Action(Of String, String, MessageBoxButtons)(AddressOf ShowMessageBoxLong), Caption, Message, Buttons)
            Exit Sub
        End If
        PrepareBox(Caption, Message, Buttons)
        If Not Me.Visible Then Me.Show()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' The first open form other than this box whose window exists, or Nothing.
    ''' </summary>
    Private Function GetUIForm() As Form
        Try
            For Each OpenForm As Form In Application.OpenForms
                If OpenForm IsNot Me AndAlso OpenForm.IsHandleCreated Then Return OpenForm
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Sub PrepareBox(ByVal Caption As String, ByVal Message As String, ByVal Buttons As MessageBoxButtons)
        m_Result = DialogResult.None
        Header.Text = Caption
        labMessage.Text = Message

        Dim Results() As DialogResult
        Select Case Buttons
            Case MessageBoxButtons.OKCancel
                Results = New DialogResult() {DialogResult.OK, DialogResult.Cancel}
            Case MessageBoxButtons.YesNo
                Results = New DialogResult() {DialogResult.Yes, DialogResult.No}
            Case MessageBoxButtons.YesNoCancel
                Results = New DialogResult() {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Case MessageBoxButtons.RetryCancel
                Results = New DialogResult() {DialogResult.Retry, DialogResult.Cancel}
            Case MessageBoxButtons.AbortRetryIgnore
                Results = New DialogResult() {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
            Case Else
                Results = New DialogResult() {DialogResult.OK}
        End Select

        For Each OldButton As SellatorButton In m_Buttons
            Me.Controls.Remove(OldButton)
            OldButton.Dispose()
        Next
        m_Buttons.Clear()

        ' The buttons sit side by side, right-aligned at the bottom.
        Dim ButtonWidth As Integer = 100
        Dim Left As Integer = Me.ClientSize.Width - Results.Length * (ButtonWidth + 10)
        For Each ButtonResult As DialogResult In Results
            Dim ResultButton As SellatorButton = NewButton("btn" & ButtonResult.ToString, Left, Me.ClientSize.Height - 55, ButtonWidth, 45)
            ResultButton.Text = ButtonText(ButtonResult)
            ResultButton.Tag = ButtonResult
            AddHandler ResultButton.Click, AddressOf HandleButtonClick
            m_Buttons.Add(ResultButton)
            Left += ButtonWidth + 10
        Next
    End Sub

    Private Function ButtonText(ByVal ButtonResult As DialogResult) As String
        Select Case ButtonResult
            Case DialogResult.Yes : Return GetText("btnYes", "Yes")
            Case DialogResult.No : Return GetText("btnNo", "No")
            Case DialogResult.Cancel : Return GetText("btnCancel", "Cancel")
            Case DialogResult.Retry : Return GetText("btnRetry", "Retry")
            Case DialogResult.Abort : Return GetText("btnAbort", "Abort")
            Case DialogResult.Ignore : Return GetText("btnIgnore", "Ignore")
            Case Else : Return GetText("btnOK", "OK")
        End Select
    End Function

    ''' <summary>
    ''' A modal box ends with the pressed button; a long box only hides, its owner closes it.
    ''' </summary>
    Private Sub HandleButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        m_Result = CType(CType(sender, SellatorButton).Tag, DialogResult)
        If Me.Modal Then
            Me.Close()
        Else
            Me.Hide()
        End If
    End Sub
End Class
