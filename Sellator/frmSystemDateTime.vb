''' <summary>
''' A modal dialog that lets the user step a candidate date and time up or down and then writes it
''' to the platform clock. ShowSystemDateTimeDialog first loads m_NewDateTime from the current clock
''' and shows it. It then blocks in ShowDialog while the button handler edits that value and records
''' OK or Cancel. On OK it applies the value as local time. The shared SetSystemDateTime sets the
''' clock through CoreDll calls on Win32 and CE, or by running date, mount and hwclock on Linux, and
''' then resets the main form's timer.
''' </summary>
Public Class frmSystemDateTime
    ''' <summary>
    ''' The field order and UShort sizes must match the native SYSTEMTIME layout passed ByRef to
    ''' GetLocalTime, SetLocalTime and SetSystemTime, so do not reorder or retype them.
    ''' </summary>
    Private Structure SYSTEMTIME
        Dim Year As UShort
        Dim Month As UShort
        Dim DayOfWeek As UShort
        Dim Day As UShort
        Dim Hour As UShort
        Dim Minute As UShort
        Dim Second As UShort
        Dim Milliseconds As UShort
    End Structure

    ''' <summary>
    ''' GetSystemDateTime must run before ShowDateAndTime because the labels are filled from
    ''' m_NewDateTime. If the form closes without Enter or Exit, the result field keeps its earlier
    ''' value, which on first use is DialogResult.None.
    ''' </summary>
    Public Function ShowSystemDateTimeDialog() As DialogResult
        GetSystemDateTime()
        ShowDateAndTime()
        Me.ShowDialog()
        If m_SystemDateTimeDialogResult = DialogResult.OK Then
            SetSystemDateTime(False)
        End If
        Return m_SystemDateTimeDialogResult
    End Function

#Region " Datum und Uhrzeit setzen "
    ''' <summary>
    ''' The candidate time shared by loading, display, the step buttons and the final set; it
    ''' changes only through those paths.
    ''' </summary>
    Dim m_NewDateTime As DateTime
    Dim m_SystemDateTimeDialogResult As DialogResult

    ' Der Systemuhrzeit setzen API Aufruf 
    Private Declare Function GetLocalTime Lib "CoreDll.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInteger
    Private Declare Function SetLocalTime Lib "CoreDll.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInteger
    Private Declare Function SetSystemTime Lib "CoreDll.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInteger


    Private Sub GetSystemDateTime()
        Select Case clsMain.PlattformType
            ' -------------- Win32 ------------------
            Case SellatorBase.ePlattformType.WindowsDesktop
                Dim st As SYSTEMTIME = New SYSTEMTIME
                GetLocalTime(st)
                ' Seconds are dropped and the minutes are added back below, rounded up to a later
                ' multiple of five.
                m_NewDateTime = New Date(st.Year, st.Month, st.Day, st.Hour, 0, 0)
                ' Auf 5 Minuten gerundete Zeit
                Dim min As Integer = st.Minute Mod 5
                ' For minute 13, min is 3, so 15 minutes are added. For minute 15, min is 0, so 20
                ' are added. For minute 58, 60 are added and the hour rolls over.
                m_NewDateTime = m_NewDateTime.AddMinutes(st.Minute - min + 5)

                ' --------- CE PocketPC ---------------------
            Case SellatorBase.ePlattformType.WindowsCE
                ' Same rounding as the desktop case, but the parts come from the managed Now
                ' instead of GetLocalTime.
                m_NewDateTime = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, 0, 0)
                ' Auf 5 Minuten gerundete Zeit
                Dim min As Integer = Now.Minute Mod 5
                m_NewDateTime = m_NewDateTime.AddMinutes(Now.Minute - min + 5)

                ' Linux
            Case SellatorBase.ePlattformType.LinuxEmbedded
                ' No rounding here, so seconds stay and the five-minute steps start from the exact
                ' current minute.
                m_NewDateTime = Now
        End Select
    End Sub

    Private Sub SetSystemDateTime(isUTCTime As Boolean)
        SetSystemDateTime(m_NewDateTime, isUTCTime)
    End Sub

    ''' <summary>
    ''' Setzt die Systemzeit nach 2 sek.
    ''' </summary>
    ''' <param name="newTime">Neue Systemzeit</param>
    ''' <param name="isUTCTime">Zeitangabe als UTC_Zeit</param>
    Public Shared Sub DelayedSetSystemDateTime(newTime As DateTime, isUTCTime As Boolean)
        ' Blocks the calling thread for two seconds before the clock is changed.
        Threading.Thread.Sleep(2000)
        SetSystemDateTime(newTime, isUTCTime)
    End Sub

    ''' <summary>
    ''' Setzt die Systemzeit
    ''' </summary>
    ''' <param name="newTime">Neue Systemzeit</param>
    ''' <param name="isUTCTime">Zeitangabe als UTC_Zeit</param>
    Public Shared Sub SetSystemDateTime(newTime As DateTime, isUTCTime As Boolean)
        ' Win32 and CE PocketPC set the clock through the native calls, Linux through its programs.
        If clsMain.PlattformType <> SellatorBase.ePlattformType.LinuxEmbedded Then
            ' DayOfWeek and Milliseconds stay zero, and the Integer date parts narrow implicitly
            ' to UShort.
            Dim st As New SYSTEMTIME With {.Year = newTime.Year, .Month = newTime.Month, .Day = newTime.Day, .Hour = newTime.Hour, .Minute = newTime.Minute, .Second = newTime.Second}
            ' SetSystemTime takes the fields as UTC, and SetLocalTime takes them as local time.
            If (isUTCTime) Then
                SetSystemTime(st)
            Else
                SetLocalTime(st)
            End If
            ' The timer is reset after the clock jumps, and Return keeps the Linux commands from
            ' also running.
            clsMain.frmMainRef.ResetTimer()
            Return
        End If
        Dim sTime As String
        ' Builds the yyyy.MM.dd-HH:mm:ss text handed to date; -u below makes date read it as UTC.
        sTime = newTime.ToString("yyyy.MM.dd-HH:mm:ss")
        ' Datum und Uhrzeit setzen
        If (isUTCTime) Then
            Process.Start("/bin/date", "-u --set " & sTime).WaitForExit()
        Else
            Process.Start("/bin/date", "--set " & sTime).WaitForExit()
        End If

        ' Datei System wieder auf Read/Write setzen
        Process.Start("/bin/mount", "-o remount,rw / ").WaitForExit()
        ' Gives the remount 100 ms before hwclock -w copies the new system time to the hardware
        ' clock while root is writable; root is set back to read-only afterwards.
        Threading.Thread.Sleep(100)
        Process.Start("/sbin/hwclock", " -w").WaitForExit()
        ' Datei System wieder auf Read Only setzen
        Process.Start("/bin/mount", " -o remount,ro / ").WaitForExit()

        ' Timer anpassen
        clsMain.frmMainRef.ResetTimer()
    End Sub

    Private Sub ShowDateAndTime()
        labDay.Text = m_NewDateTime.ToString("dd")
        labMonth.Text = m_NewDateTime.ToString("MM")
        labYear.Text = m_NewDateTime.ToString("yyyy")
        ' Shows 24-hour time with a dot, which matches the five-minute time buttons.
        labTime.Text = m_NewDateTime.ToString("HH.mm")
    End Sub

    Private Sub frmSystemDateTime_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' The Double results of the halving are rounded when assigned to Left and Top, centring
        ' the form on the primary screen.
        Me.Left = Screen.PrimaryScreen.Bounds.Width / 2 - Me.Width / 2
        Me.Top = Screen.PrimaryScreen.Bounds.Height / 2 - Me.Height / 2


        With HeaderDateTime
            .Left = 5
            .Top = 5
            .Width = Me.Width - 10
            ' The header text is looked up under the key HeaderDateTime, with the German text
            ' passed as the second argument.
            .Text = clsMain.Base.Language.GetText("HeaderDateTime", "Datum/Zeit setzen")
        End With
    End Sub

    Private Sub HandleMainAction(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnter.Click, _
                                                                                                       btnExit.Click, _
                                                                                                       btnDateDayMinus.Click, _
                                                                                                       btnDateDayAdd.Click, _
                                                                                                       btnDateMonthMinus.Click, _
                                                                                                       btnDateMonthAdd.Click, _
                                                                                                       btnDateYearMinus.Click, _
                                                                                                       btnDateYearAdd.Click, _
                                                                                                       btnTimeMinus.Click, _
                                                                                                       btnTimeAdd.Click
        ' The cast throws if a control other than a SellatorButton is wired here. Cases match the
        ' upper-cased Name, so renaming a button silently drops its action.
        Dim actionButton As SellatorButton = CType(sender, SellatorButton)
        ' Call the routine, who want to handle the main button.
        Select Case actionButton.Name.ToUpper
            Case "BTNDATEYEARADD"
                m_NewDateTime = m_NewDateTime.AddYears(1)
                ShowDateAndTime()
            Case "BTNDATEYEARMINUS"
                m_NewDateTime = m_NewDateTime.AddYears(-1)
                ShowDateAndTime()
            Case "BTNDATEMONTHADD"
                ' AddMonths clamps the day: day 31 plus one month into a 30-day month gives day
                ' 30.
                m_NewDateTime = m_NewDateTime.AddMonths(1)
                ShowDateAndTime()
            Case "BTNDATEMONTHMINUS"
                m_NewDateTime = m_NewDateTime.AddMonths(-1)
                ShowDateAndTime()
            Case "BTNDATEDAYADD"
                m_NewDateTime = m_NewDateTime.AddDays(1)
                ShowDateAndTime()
            Case "BTNDATEDAYMINUS"
                m_NewDateTime = m_NewDateTime.AddDays(-1)
                ShowDateAndTime()
            Case "BTNTIMEADD"
                ' Minute steps carry into the hour and the day, so the date labels can change too.
                m_NewDateTime = m_NewDateTime.AddMinutes(5)
                ShowDateAndTime()
            Case "BTNTIMEMINUS"
                m_NewDateTime = m_NewDateTime.AddMinutes(-5)
                ShowDateAndTime()
            Case "BTNEXIT"
                ' The result is stored before Close because ShowSystemDateTimeDialog reads it once
                ' ShowDialog returns.
                m_SystemDateTimeDialogResult = DialogResult.Cancel
                Me.Close()
            Case "BTNENTER"
                m_SystemDateTimeDialogResult = DialogResult.OK
                Me.Close()
        End Select
    End Sub

#End Region
End Class
