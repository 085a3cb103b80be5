''' <summary>
''' Logon with a user level and its password (SellatorBase.Logon) or with the key on the USB stick
''' (SellatorBase.LogonByUSBKey), and logoff. A new logon ends the current one first. A wrong
''' password keeps the dialog open and says so.
''' </summary>
Public Class frmLogin
    Inherits SellatorForm

    Private Header As SellatorHeader
    Private WithEvents btnUser As SellatorButton
    Private WithEvents btnSetupMan As SellatorButton
    Private WithEvents btnAdmin As SellatorButton
    Private WithEvents btnPassword As SellatorButton
    Private labPassword As SellatorLabel
    Private labStatus As SellatorLabel
    Private WithEvents btnLogon As SellatorButton
    Private WithEvents btnUSBKey As SellatorButton
    Private WithEvents btnLogoff As SellatorButton
    Private WithEvents btnExit As SellatorButton

    ''' <summary>
    ''' The chosen level and the typed password are only held here; nothing reaches SellatorBase
    ''' until Logon is pressed.
    ''' </summary>
    Private m_UserLevel As SellatorBase.eUserLevel = SellatorBase.eUserLevel.ulUser
    Private m_Password As String = ""

    Public Sub New()
        Me.ClientSize = New Size(480, 330)

        Header = NewHeader(5, 35)

        btnUser = NewButton("btnUser", 10, 50, 145, 48)
        btnSetupMan = NewButton("btnSetupMan", 167, 50, 145, 48)
        btnAdmin = NewButton("btnAdmin", 324, 50, 145, 48)
        btnPassword = NewButton("btnPassword", 10, 110, 145, 48)

        labPassword = NewLabel("labPassword", 167, 117, 302, 34, 14.0!, ContentAlignment.MiddleLeft, True)
        labStatus = NewLabel("labStatus", 10, 170, 460, 60, 12.0!, ContentAlignment.MiddleLeft, False)

        btnLogon = NewButton("btnLogon", 10, 260, 110, 48)
        btnUSBKey = NewButton("btnUSBKey", 126, 260, 110, 48)
        btnLogoff = NewButton("btnLogoff", 242, 260, 110, 48)
        btnExit = NewButton("btnExit", 369, 260, 100, 48)
    End Sub

    ''' <summary>
    ''' The level the password is for: user, setup man or admin.
    ''' </summary>
    Public Property UserLevel As SellatorBase.eUserLevel
        Get
            Return m_UserLevel
        End Get
        Set(ByVal value As SellatorBase.eUserLevel)
            m_UserLevel = value
            ' Setting the level checks the matching button and unchecks the other two, so the
            ' three buttons act as one choice. A level other than these three leaves all of them
            ' unchecked.
            btnUser.Checked = value = SellatorBase.eUserLevel.ulUser
            btnSetupMan.Checked = value = SellatorBase.eUserLevel.ulSetupMan
            btnAdmin.Checked = value = SellatorBase.eUserLevel.ulAdmin
        End Set
    End Property

    ''' <summary>
    ''' Normally typed through the Password button.
    ''' </summary>
    Public WriteOnly Property Password As String
        Set(ByVal value As String)
            m_Password = value
            ' Only one asterisk per character is shown, never the password itself; an empty
            ' password leaves the label empty.
            labPassword.Text = New String("*"c, m_Password.Length)
        End Set
    End Property

    ''' <summary>
    ''' Returns True when a user is logged on when the dialog closes.
    ''' </summary>
    Public Function ShowLoginDialog() As Boolean
        Header.Text = GetText("HeaderLogin", "Login")
        btnUser.Text = GetText("AccessLevelUser", "User")
        btnSetupMan.Text = GetText("AccessLevelSetupMan", "Setup man")
        btnAdmin.Text = GetText("AccessLevelAdmin", "Admin")
        btnPassword.Text = GetText("btnPassword", "Password")
        btnLogon.Text = GetText("btnLogon", "Login")
        btnUSBKey.Text = GetText("btnUSBKey", "USB key")
        btnLogoff.Text = GetText("btnLogoff", "Logout")
        btnExit.Text = GetText("btnExit", "Exit")
        ' The password from an earlier showing is cleared, so it is never carried over to the next
        ' logon.
        Password = ""
        ' A setup man or admin who is logged on finds their own level preselected; any other
        ' state, including no logon, starts at user.
        If clsMain.Base.UserLevel = SellatorBase.eUserLevel.ulSetupMan Or clsMain.Base.UserLevel = SellatorBase.eUserLevel.ulAdmin Then
            UserLevel = clsMain.Base.UserLevel
        Else
            UserLevel = SellatorBase.eUserLevel.ulUser
        End If
        ShowState()
        Me.ShowDialog()
        ' The result is read from SellatorBase after the dialog closes, so Exit while someone is
        ' still logged on also returns True, and Logout returns False.
        Return clsMain.Base.IsUserLoggedOn
    End Function

    Private Sub ShowState()
        If clsMain.Base.IsUserLoggedOn Then
            labStatus.Text = GetText("msgLoggedOnAs", "Logged on as") & " " & clsMain.Base.UserLevelText
        Else
            labStatus.Text = GetText("msgNotLoggedOn", "Not logged on")
        End If
    End Sub

    Private Sub HandleLevelButtons(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUser.Click, btnSetupMan.Click, btnAdmin.Click
        If sender Is btnSetupMan Then
            UserLevel = SellatorBase.eUserLevel.ulSetupMan
        ElseIf sender Is btnAdmin Then
            UserLevel = SellatorBase.eUserLevel.ulAdmin
        Else
            UserLevel = SellatorBase.eUserLevel.ulUser
        End If
    End Sub

    Private Sub btnPassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPassword.Click
        Dim Input As New frmTextValueInput
        Dim NewPassword As String = ""
        ' Only an OK from the input dialog replaces the password; a cancel keeps the previous one.
        If Input.ShowTextValueInputDialog(GetText("btnPassword", "Password"), NewPassword, False, True) = DialogResult.OK Then
            Password = NewPassword
        End If
        ' A new input dialog is made for each entry and disposed right after it.
        Input.Dispose()
    End Sub

    Private Sub btnLogon_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogon.Click
        ' Any current logon ends first, so a failed attempt leaves nobody logged on rather than
        ' the previous user.
        If clsMain.Base.IsUserLoggedOn Then clsMain.Base.Logoff()
        If clsMain.Base.Logon(m_UserLevel, m_Password) Then
            Me.Close()
        Else
            ' After a wrong password the field is cleared and the status says why; the dialog
            ' stays open for another try.
            Password = ""
            labStatus.Text = GetText("msgWrongPassword", "Wrong password")
        End If
    End Sub

    Private Sub btnUSBKey_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUSBKey.Click
        ' The USB key logon does not use the level or password chosen in this dialog.
        If clsMain.Base.LogonByUSBKey() Then
            Me.Close()
        Else
            labStatus.Text = GetText("msgNoUSBKey", "No valid key found on the USB stick")
        End If
    End Sub

    Private Sub btnLogoff_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogoff.Click
        ' Logout closes the dialog at once, so ShowLoginDialog then returns False.
        clsMain.Base.Logoff()
        Me.Close()
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub
End Class
