' Modal dialog where the user picks a future start moment in 15-minute steps, then counts down to
' it and closes with a result telling the caller how to start, or to cancel. ShowStartTimerDialog
' seeds m_StartTime from the saved setting or the next quarter hour, clamps it through
' ShowAndCheckStartTime and blocks in ShowDialog. Button clicks all go through HandleMainAction;
' once Start arms TimerStartup, its Tick handler updates the countdown header until the time is
' reached, sets m_StartTimerResult and closes. The caller receives that field after the dialog
' returns.
Imports System
Imports System.Windows.Forms

Public Class frmStartTimer

    Public Enum eStartTimerResult
        Cancel
        StartNormal
        StartWithReduction
    End Enum
    ''' <summary>
    ''' Defaults to Cancel, the enum's zero member, so closing the window any other way reports
    ''' Cancel.
    ''' </summary>
    Private m_StartTimerResult As eStartTimerResult
    Private m_StartTime As Date
    Private m_MinStartTime As Date
    Private m_HeaderExtensionLenght As Integer

    Public Function ShowStartTimerDialog() As eStartTimerResult
        With clsMain.Base.SystemSettings
            If .isStartTimerDateTimeDefined Then
                ' Seconds are dropped; a saved time already in the past is raised to the minimum
                ' by ShowAndCheckStartTime.
                m_StartTime = New Date(.StartTimerDateTime.Year, .StartTimerDateTime.Month, .StartTimerDateTime.Day, .StartTimerDateTime.Hour, .StartTimerDateTime.Minute, 0)
                Dim dt As DateTime = Now
                m_MinStartTime = dt
                ' With a saved start time the minimum is also the next quarter hour from the full
                ' hour, e.g. 10:07:30 gives 10:15:00.
                Dim xDiff As Integer = m_MinStartTime.Minute Mod 15
                m_MinStartTime = New Date(dt.Year, dt.Month, dt.Day, dt.Hour, 0, 0).AddMinutes(dt.Minute - xDiff + 15)
            Else
                Dim dt As DateTime = Now
                Dim xDiff As Integer = dt.Minute Mod 15
                m_MinStartTime = New Date(dt.Year, dt.Month, dt.Day, dt.Hour, 0, 0)
                ' The result is always later than now, even on a quarter: at 10:45 it gives 45 - 0
                ' + 15 = 60 minutes, so 11:00.
                m_MinStartTime = m_MinStartTime.AddMinutes(dt.Minute - xDiff + 15)
                m_StartTime = m_MinStartTime
            End If
        End With
        ShowAndCheckStartTime()
        clsMain.Base.Language.TranslateForm(Me)

        HeaderStartTimer.Text = clsMain.Base.Language.GetText("HeaderStartTimer", "Start Timer") & " " & Now.ToString("dd.MM.yyyy HH:mm")

        Me.ShowDialog()
        Return m_StartTimerResult
    End Function

    Private Sub ShowAndCheckStartTime()
        ' Every adjustment passes through here, so the minus buttons cannot go below the minimum:
        ' with minimum 10:15, pressing time minus at 10:15 gives 10:00, which snaps back to 10:15.
        If m_StartTime < m_MinStartTime Then
            m_StartTime = m_MinStartTime
        End If
        labDate.Text = m_StartTime.ToString("dd.MM.yyyy")
        labTime.Text = m_StartTime.ToString("HH.mm")
    End Sub

    Private Sub frmStartTimer_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Centres the form on the primary screen and stretches the header across it with 5-pixel
        ' margins.
        Me.Left = (Screen.PrimaryScreen.Bounds.Width / 2) - (Me.Width / 2)
        Me.Top = (Screen.PrimaryScreen.Bounds.Height / 2) - (Me.Height / 2)

        With HeaderStartTimer
            .Left = 5
            .Top = 5
            .Width = Me.Width - 10
        End With
    End Sub

    Private Sub HandleMainAction(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click, btnStart.Click, btnDirectStart.Click, _
                                                                    btnDateMinus.Click, btnDateAdd.Click, btnTimeMinus.Click, btnTimeAdd.Click
        Dim xSend As SellatorButton = CType(sender, SellatorButton)
        ' Dispatch is by control name, so renaming one of these buttons silently disables its
        ' case.
        Select Case xSend.Name.ToUpper
            Case "BTNDATEADD"
                m_StartTime = m_StartTime.AddDays(1)
                ShowAndCheckStartTime()
            Case "BTNDATEMINUS"
                m_StartTime = m_StartTime.AddDays(-1)
                ShowAndCheckStartTime()
            Case "BTNTIMEADD"
                m_StartTime = m_StartTime.AddMinutes(15)
                ShowAndCheckStartTime()
            Case "BTNTIMEMINUS"
                m_StartTime = m_StartTime.AddMinutes(-15)
                ShowAndCheckStartTime()
            Case "BTNSTART"
                ' Start only arms the timer for a time still in the future; otherwise the click
                ' does nothing. The controls are locked so the target and the reduction choice
                ' cannot change during the countdown, and the chosen time is saved to the
                ' settings.
                If m_StartTime > Now Then
                    btnDateAdd.Enabled = False
                    btnDateMinus.Enabled = False
                    btnTimeAdd.Enabled = False
                    btnTimeMinus.Enabled = False
                    btnStart.Enabled = False
                    chkStartWithReduction.Enabled = False
                    clsMain.Base.SystemSettings.StartTimerDateTime = m_StartTime
                    TimerStartup.Enabled = True
                Else
                    'Zeitspanne nicht richtig
                End If
            Case "BTNEXIT"
                ' Stopping the timer first keeps a pending Tick from overwriting the result after
                ' closing.
                TimerStartup.Enabled = False
                m_StartTimerResult = eStartTimerResult.Cancel
                Me.Close()
            Case "BTNDIRECTSTART"
                TimerStartup.Enabled = False
                m_StartTimerResult = eStartTimerResult.StartNormal
                Me.Close()
        End Select
    End Sub

    Private Sub TimerStartup_Tick(sender As System.Object, e As System.EventArgs) Handles TimerStartup.Tick
        ' Each tick compares against the clock, so the countdown stays correct whatever the timer
        ' interval is.
        If Now >= m_StartTime Then
            TimerStartup.Enabled = False
            HeaderStartTimer.Text = clsMain.Base.Language.GetText("HeaderStartTimer", "Start Timer")
            ' The checkbox was disabled at Start, so this reads the choice made before arming.
            If chkStartWithReduction.Checked Then
                m_StartTimerResult = eStartTimerResult.StartWithReduction
            Else
                m_StartTimerResult = eStartTimerResult.StartNormal
            End If
            Me.Close()
        Else
            ' A remaining span of 1 day 2 h 5 min shows "1.2:05 Day/Hrs/Min", and 4 min 9 s shows
            ' "04:09 Min/Sec".
            Dim xDiff As TimeSpan = m_StartTime.Subtract(Now)
            HeaderStartTimer.Text = clsMain.Base.Language.GetText("HeaderStartTimer", "Start Timer") & " - "
            If xDiff.Days > 0 Then
                HeaderStartTimer.Text &= xDiff.Days.ToString & "." & xDiff.Hours.ToString & ":" & xDiff.Minutes.ToString("00") & " Day/Hrs/Min"
            ElseIf xDiff.Hours > 0 Then
                HeaderStartTimer.Text &= xDiff.Hours.ToString & ":" & xDiff.Minutes.ToString("00") & " Hrs/min"
            Else
                HeaderStartTimer.Text &= xDiff.Minutes.ToString("00") & ":" & xDiff.Seconds.ToString("00") & " Min/Sec"
            End If
        End If
    End Sub

   
End Class
