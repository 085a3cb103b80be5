''' <summary>
''' Shows and changes one zone: set point (in manual mode the manual rate level in %), the two
''' monitoring limits, active, manual mode and the zone type. All changes go to the zone's
''' ZoneDialogTemp; Enter takes them over into the zone, Exit drops them. Temperatures are shown
''' and stepped in the display unit.
''' </summary>
Public Class frmZoneDialog
    Inherits SellatorForm

    Private Header As SellatorHeader
    Private labSetPointText As SellatorLabel
    Private labSetPoint As SellatorLabel
    Private labUpperText As SellatorLabel
    Private labUpper As SellatorLabel
    Private labLowerText As SellatorLabel
    Private labLower As SellatorLabel
    Private btnSetPointMinus10 As SellatorButton
    Private btnSetPointMinus1 As SellatorButton
    Private btnSetPointAdd1 As SellatorButton
    Private btnSetPointAdd10 As SellatorButton
    Private btnUpperMinus As SellatorButton
    Private btnUpperAdd As SellatorButton
    Private btnLowerMinus As SellatorButton
    Private btnLowerAdd As SellatorButton
    Private WithEvents chkActive As SellatorCheckBox
    Private WithEvents chkManual As SellatorCheckBox
    Private WithEvents chkMonitoring As SellatorCheckBox
    Private btnEnter As SellatorButton
    Private btnExit As SellatorButton

    ''' <summary>
    ''' The zone being edited, set by ShowZoneDialog. It stays Nothing until the first call, so
    ''' HandleCheckBoxes checks it because CheckedChanged can fire before any zone is assigned.
    ''' </summary>
    Private m_Zone As Zone
    ''' <summary>
    ''' Only the Enter button sets OK. Closing the window in any other way leaves Cancel, so nothing
    ''' is taken over.
    ''' </summary>
    Private m_Result As DialogResult = DialogResult.Cancel
    ''' <summary>
    ''' True while the check boxes are filled from the zone. HandleCheckBoxes then ignores their
    ''' CheckedChanged events, so half-loaded boxes are not written back into the buffer.
    ''' </summary>
    Private m_isLoading As Boolean = False

    Public Sub New()
        Me.ClientSize = New Size(480, 360)

        Header = NewHeader(5, 35)

        labSetPointText = NewLabel("labSetPointText", 10, 55, 130, 30, 12.0!, ContentAlignment.MiddleLeft, False)
        labSetPoint = NewLabel("labSetPoint", 145, 55, 80, 30, 12.0!, ContentAlignment.MiddleCenter, True)
        btnSetPointMinus10 = NewAdjustButton("btnSetPointMinus10", "-10", 235, 50)
        btnSetPointMinus1 = NewAdjustButton("btnSetPointMinus1", "-1", 295, 50)
        btnSetPointAdd1 = NewAdjustButton("btnSetPointAdd1", "+1", 355, 50)
        btnSetPointAdd10 = NewAdjustButton("btnSetPointAdd10", "+10", 415, 50)

        labUpperText = NewLabel("labUpperText", 10, 110, 130, 30, 12.0!, ContentAlignment.MiddleLeft, False)
        labUpper = NewLabel("labUpper", 145, 110, 80, 30, 12.0!, ContentAlignment.MiddleCenter, True)
        btnUpperMinus = NewAdjustButton("btnUpperMinus", "-1", 295, 105)
        btnUpperAdd = NewAdjustButton("btnUpperAdd", "+1", 355, 105)

        labLowerText = NewLabel("labLowerText", 10, 165, 130, 30, 12.0!, ContentAlignment.MiddleLeft, False)
        labLower = NewLabel("labLower", 145, 165, 80, 30, 12.0!, ContentAlignment.MiddleCenter, True)
        btnLowerMinus = NewAdjustButton("btnLowerMinus", "-1", 295, 160)
        btnLowerAdd = NewAdjustButton("btnLowerAdd", "+1", 355, 160)

        chkActive = NewCheckBox("chkActive", 10, 215)
        chkManual = NewCheckBox("chkManual", 165, 215)
        chkMonitoring = NewCheckBox("chkMonitoring", 320, 215)

        btnEnter = NewAdjustButton("btnEnter", "Enter", 320, 290)
        btnEnter.Width = 75
        btnExit = NewAdjustButton("btnExit", "Exit", 400, 290)
        btnExit.Width = 75
    End Sub

    Private Function NewAdjustButton(ByVal Name As String, ByVal Text As String, ByVal Left As Integer, ByVal Top As Integer) As SellatorButton
        ' All value, Enter and Exit buttons route their clicks to HandleButtons, which tells them
        ' apart by Name. A new button needs a Name whose upper-cased form matches a Case there.
        Dim Button As SellatorButton = NewButton(Name, Left, Top, 55, 42, SellatorButton.eButtonType.btTimeAdjust)
        Button.Text = Text
        AddHandler Button.Click, AddressOf HandleButtons
        Return Button
    End Function

    ''' <summary>
    ''' The boxes get no handler here; their CheckedChanged events reach HandleCheckBoxes through
    ''' its Handles clause.
    ''' </summary>
    Private Function NewCheckBox(ByVal Name As String, ByVal Left As Integer, ByVal Top As Integer) As SellatorCheckBox
        Dim Check As New SellatorCheckBox
        Check.Name = Name
        Check.Location = New Point(Left, Top)
        Check.Size = New Size(150, 40)
        Me.Controls.Add(Check)
        Return Check
    End Function

    Public Function ShowZoneDialog(ByVal ZoneItem As Zone) As DialogResult
        m_Zone = ZoneItem
        m_Result = DialogResult.Cancel
        ' A fresh buffer, so the first values given to it are the unchanged baseline.
        m_Zone.ResetDialogTempValues()
        m_isLoading = True
        With m_Zone.DialogTempValues
            ' Value holds the manual rate level or the display set point, whichever the zone's
            ' current mode uses (see ZoneValue).
            .Value = ZoneValue(m_Zone.isAdjusterModeManual)
            .TempMonitoringUpper = m_Zone.TempMonitoringUpperDisplay
            .TempMonitoringLower = m_Zone.TempMonitoringLowerDisplay
            .Activ = m_Zone.isActiv
            .AdjusterMode = m_Zone.isAdjusterModeManual
            .ZoneType = m_Zone.ZoneTyp
            chkActive.Checked = .Activ
            chkManual.Checked = .AdjusterMode
            ' Only ztMonitoring ticks the box. HandleCheckBoxes rewrites ZoneType from this box on
            ' any toggle, so any other type becomes ztRegulation as soon as a box changes.
            chkMonitoring.Checked = .ZoneType = eZoneTyp.ztMonitoring
        End With
        m_isLoading = False

        Header.Text = m_Zone.Caption
        Header.GroupText = GetText("Dict_Zone", "Zone") & " " & m_Zone.DisplayNo.ToString
        labUpperText.Text = GetText("labMonitoringUpper", "Upper limit")
        labLowerText.Text = GetText("labMonitoringLower", "Lower limit")
        chkActive.Text = GetText("chkZoneActive", "Active")
        chkManual.Text = GetText("chkManualMode", "Manual")
        chkMonitoring.Text = GetText("chkMonitoringZone", "Monitoring")
        btnEnter.Text = GetText("btnEnter", "Enter")
        btnExit.Text = GetText("btnExit", "Exit")
        ShowValues()

        ' Blocks until Enter, Exit or the window is closed; the buttons and check boxes change
        ' only DialogTempValues meanwhile.
        Me.ShowDialog()
        If m_Result = DialogResult.OK Then TakeOverChanges()
        ' The buffer is cleared whatever the result, so dropped edits never outlive the dialog.
        m_Zone.ResetDialogTempValues()
        Return m_Result
    End Function

    Private Sub ShowValues()
        With m_Zone.DialogTempValues
            labSetPointText.Text = If(.AdjusterMode, GetText("labRateLevelManual", "Rate level %"), GetText("labSetPoint", "Set point"))
            ' "0.#" shows at most one decimal, e.g. 72.0 as "72" and 72.5 as "72.5".
            labSetPoint.Text = .Value.ToString("0.#")
            labUpper.Text = .TempMonitoringUpper.ToString("0.#")
            labLower.Text = .TempMonitoringLower.ToString("0.#")
        End With
    End Sub

    ''' <summary>
    ''' Only what differs from the zone is written, so an unchanged zone does not count as changed.
    ''' </summary>
    Private Sub TakeOverChanges()
        With m_Zone.DialogTempValues
            If .AdjusterMode Then
                ' CInt rounds to the nearest whole number, halves to even. The stepped value is
                ' limited to 0 to 100 by LimitSetPoint.
                If .Value <> m_Zone.RateLevelManual Then m_Zone.RateLevelManual = CInt(.Value)
            ' Compared in display units, then converted back with GetSystemTemp. The limits below
            ' use GetSystemTempDiffOnly instead, and each value keeps its own conversion.
            ElseIf .Value <> m_Zone.TempSetPointDisplay Then
                m_Zone.TempSetPoint = clsMain.Base.GetSystemTemp(.Value)
            End If
            If .TempMonitoringUpper <> m_Zone.TempMonitoringUpperDisplay Then m_Zone.TempMonitoringUpper = clsMain.Base.GetSystemTempDiffOnly(.TempMonitoringUpper)
            If .TempMonitoringLower <> m_Zone.TempMonitoringLowerDisplay Then m_Zone.TempMonitoringLower = clsMain.Base.GetSystemTempDiffOnly(.TempMonitoringLower)
            If .Activ <> m_Zone.isActiv Then m_Zone.isActiv = .Activ
            If .AdjusterMode <> m_Zone.isAdjusterModeManual Then m_Zone.isAdjusterModeManual = .AdjusterMode
            If .ZoneType <> m_Zone.ZoneTyp Then m_Zone.ZoneTyp = .ZoneType
        End With
    End Sub

    ''' <summary>
    ''' In manual mode the value row is the manual rate level in %, otherwise the set point.
    ''' </summary>
    Private Function ZoneValue(ByVal Manual As Boolean) As Double
        ' Used at load and whenever Manual is toggled, so switching mode reloads the zone's stored
        ' value for the new mode and discards whatever was stepped before.
        Return If(Manual, m_Zone.RateLevelManual, m_Zone.TempSetPointDisplay)
    End Function

    ''' <summary>
    ''' The set point stays between 0 and the sensor's maximum (when the hardware tells it), the
    ''' rate level between 0 and 100 %; the limits do not go below 0.
    ''' </summary>
    Private Function LimitSetPoint(ByVal Value As Double) As Double
        ' E.g. a set point of 5 stepped by -10 gives -5, which becomes 0. A manual rate of 95
        ' stepped by +10 gives 105, which becomes 100.
        If Value < 0 Then Value = 0
        ' Manual mode returns here, so the sensor maximum applies only to the set point.
        If m_Zone.DialogTempValues.AdjusterMode Then Return Math.Min(Value, 100)
        ' Any exception from reading the maximum is swallowed and leaves Value as it is.
        Try
            If Value > clsMain.MaxSensortTempDisplay Then Value = clsMain.MaxSensortTempDisplay
        Catch ex As Exception
            ' No hardware yet: no upper bound.
        End Try
        Return Value
    End Function

    Private Sub HandleButtons(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ActionButton As SellatorButton = CType(sender, SellatorButton)
        With m_Zone.DialogTempValues
            ' Button names are matched upper-cased, so their case in NewAdjustButton does not
            ' matter.
            Select Case ActionButton.Name.ToUpper
                Case "BTNSETPOINTMINUS10" : .Value = LimitSetPoint(.Value - 10)
                Case "BTNSETPOINTMINUS1" : .Value = LimitSetPoint(.Value - 1)
                Case "BTNSETPOINTADD1" : .Value = LimitSetPoint(.Value + 1)
                Case "BTNSETPOINTADD10" : .Value = LimitSetPoint(.Value + 10)
                ' The limits stop only at 0 going down; going up they are not bounded, and neither
                ' is checked against the other.
                Case "BTNUPPERMINUS" : .TempMonitoringUpper = Math.Max(.TempMonitoringUpper - 1, 0)
                Case "BTNUPPERADD" : .TempMonitoringUpper += 1
                Case "BTNLOWERMINUS" : .TempMonitoringLower = Math.Max(.TempMonitoringLower - 1, 0)
                Case "BTNLOWERADD" : .TempMonitoringLower += 1
                Case "BTNENTER"
                    m_Result = DialogResult.OK
                    Me.Close()
                Case "BTNEXIT"
                    m_Result = DialogResult.Cancel
                    Me.Close()
            End Select
        End With
        ' Redraws after every click, including the value rows whose meaning depends on
        ' AdjusterMode.
        ShowValues()
    End Sub

    Private Sub HandleCheckBoxes(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActive.CheckedChanged, chkManual.CheckedChanged, chkMonitoring.CheckedChanged
        ' Covers both the load in ShowZoneDialog and events before any zone was given.
        If m_isLoading Or m_Zone Is Nothing Then Exit Sub
        With m_Zone.DialogTempValues
            ' All three boxes are read on every event, whichever one raised it, so the buffer
            ' always mirrors the whole row.
            .Activ = chkActive.Checked
            ' Must run before AdjusterMode is overwritten, or the mode change would go unnoticed.
            ' E.g. with set point 180 in automatic mode, ticking Manual replaces Value with the
            ' zone's RateLevelManual, and the label switches to the rate level text.
            If .AdjusterMode <> chkManual.Checked Then .Value = ZoneValue(chkManual.Checked)
            .AdjusterMode = chkManual.Checked
            .ZoneType = If(chkMonitoring.Checked, eZoneTyp.ztMonitoring, eZoneTyp.ztRegulation)
        End With
        ShowValues()
    End Sub
End Class
