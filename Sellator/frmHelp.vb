''' <summary>
''' Shows the help picture of one screen (System\Help, see SellatorBase.HelpImage) full screen,
''' or a short text when there is none. A touch anywhere closes it.
''' </summary>
Public Class frmHelp
    Inherits SellatorForm

    Private WithEvents picHelp As PictureBox
    Private WithEvents labNoHelp As SellatorLabel

    Public Sub New()
        Me.ClientSize = clsMain.GlobalSize

        picHelp = New PictureBox
        picHelp.Dock = DockStyle.Fill
        picHelp.SizeMode = PictureBoxSizeMode.Zoom
        picHelp.BackColor = Color.White

        labNoHelp = New SellatorLabel
        labNoHelp.Dock = DockStyle.Fill
        labNoHelp.TextAlign = ContentAlignment.MiddleCenter
        labNoHelp.Font = New Font("Arial", 16.0!, FontStyle.Bold)
        labNoHelp.ForeColor = Color.White

        ' Both controls fill the whole form. ShowHelpDialog makes exactly one of them visible, and
        ' that one is what the operator sees and touches.
        Me.Controls.Add(picHelp)
        Me.Controls.Add(labNoHelp)
    End Sub

    Public Sub ShowHelpDialog(ByVal Typ As SellatorBase.eHelpTyp)
        Dim HelpImage As Image = Nothing
        Try
            ' Any exception while loading the picture is handled like a missing picture, so the
            ' text is shown instead.
            HelpImage = clsMain.Base.HelpImage(Typ)
        Catch ex As Exception
            HelpImage = Nothing
        End Try

        If HelpImage IsNot Nothing Then
            picHelp.Image = HelpImage
            picHelp.Visible = True
            labNoHelp.Visible = False
        Else
            labNoHelp.Text = GetText("msgNoHelpAvailable", "No help available for this page.") & vbCrLf & vbCrLf & GetText("msgTouchToClose", "Touch to close.")
            picHelp.Visible = False
            labNoHelp.Visible = True
        End If
        Me.ShowDialog()
        ' The picture is detached from the box before it is disposed, so the box never holds a
        ' disposed image. This runs only after the modal dialog has closed.
        picHelp.Image = Nothing
        If HelpImage IsNot Nothing Then HelpImage.Dispose()
    End Sub

    ''' <summary>
    ''' Whichever child is visible covers the form, so a touch on it or on the form itself closes
    ''' the dialog.
    ''' </summary>
    Private Sub HandleTouch(ByVal sender As Object, ByVal e As System.EventArgs) Handles picHelp.Click, labNoHelp.Click, Me.Click
        Me.Close()
    End Sub
End Class
