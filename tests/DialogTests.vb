Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

' The dialogs share clsMain.Base, so no two tests may run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The dialogs of 005 driven through their own buttons once they are on screen (run under Xvfb).
''' Base is the light SellatorBase with an English language file, so no settings, network or
''' system command is touched.
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' One folder under the temp path is shared by every test in the process. The constructor
    ''' rebuilds its contents for each test.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "SellatorDialogTests")
    Private Shared ReadOnly NonPublic As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' It holds an exception raised inside a shown dialog, kept until Check rethrows it on the
    ''' test's own call path.
    ''' </summary>
    Private m_Failure As Exception

    ''' <summary>
    ''' xUnit builds a new instance for each test. The minimal English language file is therefore
    ''' written again each time, undoing the tests that overwrite it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Dir, "System"))
        File.WriteAllText(Path.Combine(Dir, "System", "LanguageTexts.txt"), "Key" & vbTab & "Key" & vbTab & "English" & vbLf & vbTab & vbTab & "EN" & vbLf)
        Dim Base As New SellatorBase(1, Dir)
        clsMain.ToolsPath = New DirectoryInfo(Path.Combine(Dir, "Tools"))
        clsMain.NANDoubleArray = New Double() {Double.NaN}
        ' The private fields are set by reflection: advanced settings are read from a file in the
        ' temp folder, and the zone count becomes 2. The picture test needs zone buttons 1 and 2.
        GetType(SellatorBase).GetField("m_AdvancedSettings", NonPublic).SetValue(Base, New AdvancedSettings(Path.Combine(Dir, "System", "AdvancedSettings.ini")))
        GetType(SystemSettings).GetField("m_DeviceZoneCount", NonPublic).SetValue(Base.SystemSettings, 2)
    End Sub

    ''' <summary>
    ''' Runs Steps when the form is shown; a failure closes the form and is thrown by Check.
    ''' </summary>
    Private Sub OnShown(Frm As Form, Steps As Action)
        ' The handler runs inside the dialog's modal loop. Catching the failure and closing the
        ' form ends the Show call, so a broken step cannot leave the test waiting on an open
        ' dialog.
        AddHandler Frm.Shown, Sub()
                                  Try
                                      Steps()
                                  Catch ex As Exception
                                      m_Failure = ex
                                      Frm.Close()
                                  End Try
                              End Sub
    End Sub

    Private Sub Check()
        ' The dialog's exception is kept as the inner exception, so its own stack trace survives.
        If m_Failure IsNot Nothing Then Throw New Exception("in the dialog", m_Failure)
    End Sub

    Private Shared Function Find(Frm As Form, Name As String) As Control
        ' Find searches nested containers as well. A missing name makes the index 0 fail, and
        ' inside OnShown that becomes the recorded failure.
        Return Frm.Controls.Find(Name, True)(0)
    End Function

    Private Shared Sub Click(Frm As Form, ParamArray Names() As String)
        For Each Name As String In Names
            ' PerformClick raises Click only when the button can be selected, which means it is
            ' visible and enabled. A name that is not a Button fails the cast.
            CType(Find(Frm, Name), Button).PerformClick()
        Next
    End Sub

    <Fact>
    Public Sub StartTimerStopsAtTheNextQuarterHourAndExitCancels()
        Dim Start As Date = Now
        ' Minimum is the next quarter hour after the start. At 10:07 that is 7 - 7 + 15 minutes
        ' past 10:00, giving 10:15. At 10:52 it is 45 + 15 minutes past 10:00, which rolls over to
        ' 11:00.
        Dim Minimum As Date = New Date(Start.Year, Start.Month, Start.Day, Start.Hour, 0, 0).AddMinutes(Start.Minute - Start.Minute Mod 15 + 15)
        Dim Frm As New frmStartTimer
        Dim Shown As String = ""
        OnShown(Frm, Sub()
                         ' The minus presses cannot go below the next quarter hour, and the one
                         ' add is undone by the last minus. The shown time therefore has to equal
                         ' Minimum.
                         Click(Frm, "btnTimeMinus", "btnTimeMinus", "btnTimeAdd", "btnTimeMinus")
                         Shown = Find(Frm, "labTime").Text
                         Click(Frm, "btnExit")
                     End Sub)
        Assert.Equal(frmStartTimer.eStartTimerResult.Cancel, Frm.ShowStartTimerDialog())
        Check()
        Assert.Equal(Minimum.ToString("HH.mm"), Shown)
    End Sub

    <Fact>
    Public Sub StartTimerShowsTheTextsOfTheLanguage()
        ' The full language file from the test output folder replaces the minimal one. Setting
        ' LanguageNo and calling SpecialSetLanguage with a new Language makes the dialog show the
        ' texts from that file.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System", "LanguageTexts.txt"), Path.Combine(Dir, "System", "LanguageTexts.txt"), True)
        clsMain.Base.SystemSettings.LanguageNo = 2
        clsMain.Base.SpecialSetLanguage(New Language)
        Dim Frm As New frmStartTimer
        Dim Shown As String = ""
        OnShown(Frm, Sub()
                         Shown = Find(Frm, "labStartWithReduction").Text
                         Click(Frm, "btnExit")
                     End Sub)
        Frm.ShowStartTimerDialog()
        Check()
        Assert.Equal("Start with reduction", Shown)
    End Sub

    <Fact>
    Public Sub StartTimerDirectStartStartsNormal()
        Dim Frm As New frmStartTimer
        ' A direct start returns StartNormal without waiting for any time.
        OnShown(Frm, Sub() Click(Frm, "btnDirectStart"))
        Assert.Equal(frmStartTimer.eStartTimerResult.StartNormal, Frm.ShowStartTimerDialog())
        Check()
    End Sub

    <Fact>
    Public Sub StartTimerStartsWithReductionWhenTheTimeIsReached()
        Dim Frm As New frmStartTimer
        OnShown(Frm, Sub()
                         ' The reduction box is checked before Start, so the result reached on the
                         ' tick is StartWithReduction.
                         CType(Find(Frm, "chkStartWithReduction"), CheckBox).Checked = True
                         Click(Frm, "btnStart")
                         ' The waiting time is cut short: the start time is now, and the timer ticks once.
                         GetType(frmStartTimer).GetField("m_StartTime", NonPublic).SetValue(Frm, Now)
                         GetType(frmStartTimer).GetMethod("TimerStartup_Tick", NonPublic).Invoke(Frm, New Object() {Frm, EventArgs.Empty})
                     End Sub)
        Assert.Equal(frmStartTimer.eStartTimerResult.StartWithReduction, Frm.ShowStartTimerDialog())
        Check()
        ' Starting by the timer also leaves a start-timer date recorded in the system settings.
        Assert.True(clsMain.Base.SystemSettings.isStartTimerDateTimeDefined)
    End Sub

    <Fact>
    Public Sub SystemDateTimeShowsTheChangedDateAndExitLeavesTheClock()
        Dim Frm As New frmSystemDateTime
        Dim Before, After As Date
        OnShown(Frm, Sub()
                         ' The date is read from the three labels before and after the clicks, so
                         ' nothing depends on the machine's clock.
                         Before = New Date(CInt(Find(Frm, "labYear").Text), CInt(Find(Frm, "labMonth").Text), CInt(Find(Frm, "labDay").Text))
                         ' The clicks are day +1, month +1, then year +2 and -1. The net change is
                         ' one of each, applied in that order.
                         Click(Frm, "btnDateDayAdd", "btnDateMonthAdd", "btnDateYearAdd", "btnDateYearAdd", "btnDateYearMinus")
                         After = New Date(CInt(Find(Frm, "labYear").Text), CInt(Find(Frm, "labMonth").Text), CInt(Find(Frm, "labDay").Text))
                         Click(Frm, "btnExit")
                     End Sub)
        Assert.Equal(DialogResult.Cancel, Frm.ShowSystemDateTimeDialog())
        Check()
        ' The order matters near month ends. Starting from 31 January, adding a day gives 1
        ' February, adding a month gives 1 March, and then a year is added.
        Assert.Equal(Before.AddDays(1).AddMonths(1).AddYears(1), After)
    End Sub

    <Fact>
    Public Sub PictureDialogPlacesAndRemovesZonesOnThePicture()
        ' The mould gets a blank 40 by 30 PNG as picture 1, which is the number GetPictureLocation
        ' reads back.
        Dim Mould As New Tool("DialogTest")
        Dim Picture As String = Path.Combine(Dir, "Mould.png")
        Using b As New Bitmap(40, 30)
            b.Save(Picture, Imaging.ImageFormat.Png)
        End Using
        Mould.DefinePicture(Picture, 1)
        Dim Frm As New frmPictureDialog
        Dim FirstChecked, Fits As Boolean
        OnShown(Frm, Sub()
                         ' the maximized dialog takes the screen, Exit/Enter and the whole picture (its page fields) in view
                         Fits = Frm.Bounds = Screen.PrimaryScreen.Bounds AndAlso {Find(Frm, "btnEnter"), Find(Frm, "PictureView")}.All(
                             Function(c) Frm.Bounds.Contains(c.RectangleToScreen(c.ClientRectangle)))
                         ' The first click on a zone button places that zone on the picture and
                         ' leaves the button checked.
                         Click(Frm, "BtnZone_1")
                         FirstChecked = CType(Find(Frm, "BtnZone_1"), SellatorButton).Checked
                         ' Clicking zone 1 a second time takes it off again. Enter then commits
                         ' the placements to the mould.
                         Click(Frm, "BtnZone_2", "BtnZone_1", "btnEnter")
                     End Sub)
        Frm.ShowPictureDialog(Mould)
        Check()
        Assert.True(Fits)
        Assert.True(FirstChecked)
        ' The first zone went to 50 % and was taken off again; the second one is set beside it.
        Assert.False(Mould.GetZoneByNo(1).GetPictureLocation(1).islocated)
        Assert.Equal(48, Mould.GetZoneByNo(2).GetPictureLocation(1).WidthPercent)
        Assert.Equal(48, Mould.GetZoneByNo(2).GetPictureLocation(1).HeightPercent)
    End Sub

    ''' <summary>
    ''' The subclass exists only to reach the protected OnMouseUp.
    ''' </summary>
    Private Class TouchKeyboard
        Inherits SellatorTextKeyboard
        ''' <summary>A touch near the top edge of the key in Row/Column of the unscaled 60-pixel grid,
        ''' scaled as the picture is (width and height apart).</summary>
        Public Sub Touch(Row As Integer, Column As Integer, RowOffset As Integer)
            ' x is the middle of the key, 30 pixels in from its left edge after the row offset. y
            ' is 4 pixels below the top of the row, on a grid that starts 3 pixels down. At scale
            ' 1, row 1, column 0 and offset 40 give x = 70 and y = 67.
            Dim x As Integer = CInt((RowOffset + Column * 60 + 30) * clsMain.GlobalScale.Width)
            Dim y As Integer = CInt((3 + Row * 60 + 4) * clsMain.GlobalScale.Height)
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        End Sub
    End Class

    <Fact>
    Public Sub KeyboardFindsTheTouchedKey()
        Dim Keys As New TouchKeyboard
        Dim Pressed As New List(Of SellatorTextKeyboard.eExtendedKey)
        AddHandler Keys.ExtendedKeyPressed, Sub(Key) Pressed.Add(Key)
        Keys.Value = ""
        ' The first letter is typed in upper case because Value is empty. The same key then types
        ' lower case.
        Keys.Touch(1, 0, 40)   ' Q, upper case for the first letter
        Keys.Touch(1, 0, 40)   ' q
        Keys.Touch(3, 8, 10)   ' COMMA
        Keys.Touch(0, 3, 40)   ' 4
        Assert.Equal("Qq,4", Keys.Value)
        Keys.Touch(0, 11, 40)  ' backspace, right of BACK
        Assert.Equal("Qq,", Keys.Value)
        Keys.Touch(4, 11, 10)  ' ENTER
        ' Only Enter raises ExtendedKeyPressed. The character keys and backspace change Value
        ' without raising it.
        Assert.Equal(New SellatorTextKeyboard.eExtendedKey() {SellatorTextKeyboard.eExtendedKey.skEnter}, Pressed.ToArray)
    End Sub

    <Fact>
    Public Sub FrenchKeyboardTypesTheLowerCaseMOfAFileName()
        ' The file now has an English and a French column. Setting the language makes the keyboard
        ' use that language's layout.
        File.WriteAllText(Path.Combine(Dir, "System", "LanguageTexts.txt"), "Key" & vbTab & "Key" & vbTab & "English" & vbTab & "French" & vbLf & vbTab & vbTab & "EN" & vbTab & "FR" & vbLf)
        clsMain.Base.SystemSettings.LanguageNo = 2
        clsMain.Base.SpecialSetLanguage(New Language)
        ' The keyboard is restricted to characters allowed in file names.
        Dim Keys As New TouchKeyboard With {.IsOnlyFileSystemCharacters = True}
        Keys.Value = ""
        Keys.Touch(2, 9, 40)   ' M, upper case for the first letter
        Keys.Touch(2, 9, 40)   ' m
        Assert.Equal("Mm", Keys.Value)
    End Sub

    <Fact>
    Public Sub SmallKeyboardGivesTheKeyTouchedNearItsLeftEdge()
        Dim Keys As New SellatorTextKeyboardSmall
        Keys.Value = ""
        ' R, 6, C and B touched 4 pixels inside their left edge: row, column and row offset in the unscaled
        ' 43-pixel grid, scaled as the picture is
        For Each Key As Integer() In {({1, 3, 13}), ({0, 5, 35}), ({3, 2, 55}), ({3, 4, 55})}
            ' On the small keyboard a key is 43 pixels square. x is 4 pixels inside the key's left
            ' edge and y is 20 pixels below the row top. For R, which is row 1, column 3 with
            ' offset 13, scale 1 gives x = 146 and y = 66.
            Dim x As Integer = CInt((Key(2) + Key(1) * 43 + 4) * clsMain.GlobalScale.Width)
            Dim y As Integer = CInt((3 + Key(0) * 43 + 20) * clsMain.GlobalScale.Height)
            ' There is no subclass here, so the protected OnMouseUp is called by reflection.
            GetType(SellatorTextKeyboardSmall).GetMethod("OnMouseUp", NonPublic).Invoke(Keys, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
        Next
        Assert.Equal("R6CB", Keys.Value)
    End Sub

    <Fact>
    Public Sub ZoneBoxFillsItsWholeSizeAfterAResize()
        Dim Box As New SellatorBox
        ' The box is painted at the first size and then at a larger one. The bottom-right pixel
        ' must be DarkGray at both sizes, which shows the paint follows the new size.
        For Each Wanted As Size In {New Size(40, 20), New Size(80, 40)}
            Box.Size = Wanted
            Using Target As New Bitmap(Wanted.Width, Wanted.Height), G As Graphics = Graphics.FromImage(Target)
                Box.MyPaint(New PaintEventArgs(G, Box.ClientRectangle))
                Assert.Equal(Color.DarkGray.ToArgb, Target.GetPixel(Wanted.Width - 1, Wanted.Height - 1).ToArgb)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ZoneDialogTakesTheSetPointOverOnEnterAndDropsItOnExit()
        Dim Zone As Zone = New Tool("ZoneTest").GetZoneByNo(1)
        ' The zone starts at a set point of 200. Plus 10 and minus 1 give 209, which Enter takes
        ' over.
        Zone.InterfaceTempSetPoint(200)
        Dim Frm As New frmZoneDialog
        OnShown(Frm, Sub() Click(Frm, "btnSetPointAdd10", "btnSetPointMinus1", "btnEnter"))
        Assert.Equal(DialogResult.OK, Frm.ShowZoneDialog(Zone))
        Check()
        Assert.Equal(209.0, Zone.TempSetPoint)

        Frm = New frmZoneDialog
        ' The second dialog adds 10 but exits, so the set point stays 209 rather than 219.
        OnShown(Frm, Sub() Click(Frm, "btnSetPointAdd10", "btnExit"))
        Assert.Equal(DialogResult.Cancel, Frm.ShowZoneDialog(Zone))
        Check()
        Assert.Equal(209.0, Zone.TempSetPoint)
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongPassword()
        Dim Frm As New frmLogin
        Dim Status As String = ""
        Dim StillOpen As Boolean
        OnShown(Frm, Sub()
                         Frm.UserLevel = SellatorBase.eUserLevel.ulAdmin
                         ' The admin password with one extra character appended can never match.
                         Frm.Password = clsMain.Base.SystemSettings.GetPassword(SellatorBase.eUserLevel.ulAdmin) & "x"
                         Click(Frm, "btnLogon")
                         Status = Find(Frm, "labStatus").Text
                         ' After the refused logon the form must still be open, and its status
                         ' label must show the refusal.
                         StillOpen = Frm.Visible
                         Click(Frm, "btnExit")
                     End Sub)
        Assert.False(Frm.ShowLoginDialog())
        Check()
        Assert.True(StillOpen)
        Assert.Equal("Wrong password", Status)
        Assert.False(clsMain.Base.IsUserLoggedOn)
    End Sub

    <Fact>
    Public Sub LoginByUSBKeyHoldsUntilTheAutoLogoffTime()
        Dim Stick As String = Path.Combine(Dir, "stick")
        ' The USB folder name gets a trailing slash. The key file is placed in its Key subfolder.
        clsMain.USBDirName = Stick & "/"
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(Stick, "Key")).FullName, "Master.Key"), "<MASTER_KEY_SECRET>")
        Try
            Dim Frm As New frmLogin
            OnShown(Frm, Sub() Click(Frm, "btnUSBKey"))
            Frm.ShowLoginDialog()
            Check()
            Assert.True(clsMain.Base.IsUserLoggedOn)
            ' Right after a key logon, automatic logoff is not yet due.
            Assert.False(clsMain.Base.isDOAutoLOGOFF())
        Finally
            Directory.Delete(Stick, True)
            clsMain.Base.Logoff()
        End Try
    End Sub

    <Fact>
    Public Sub MessageBoxReturnsThePressedButtonWithoutBase()
        ' The message box is shown with no Base at all. It must still return the pressed button.
        clsMain.Base = Nothing
        Dim Frm As New frmMessageBox
        OnShown(Frm, Sub() Click(Frm, "btnNo"))
        Assert.Equal(DialogResult.No, Frm.ShowMessageBox("Caption", "Message", MessageBoxButtons.YesNoCancel))
        Check()
    End Sub
End Class
