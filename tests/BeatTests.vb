Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

' The beat's join between the mould's zones and the heating module's zones, through frmMain's own
' Shared beat code and the stand-in heating module: stubs/bin first on PATH (its candump runs the
' simulated module), /RW present, inside the private namespace like the other SellatorBase tests.
<Collection("SellatorBase")>
Public Class BeatTests

    Private Shared s_HardwareStarted As Boolean

    ' The hardware is created once, as the program does at start.
    Private Shared Function Hardware() As Device
        Dim b As SellatorBase = InterfaceTestHost.Base()
        If Not s_HardwareStarted Then
            s_HardwareStarted = True
            Assert.True(clsPlattformDependent.InitHardware(b.SystemSettings.DeviceZoneCount), "heating module stand-in did not start (stubs/bin on PATH, /RW)")
        End If
        ' other tests may put an uninitialised driver into the shared holder
        clsPlattformDependent.Hardware = CType(b.Hardware, DRV_TR16)
        Return b.Hardware
    End Function

    ' Runs Body with a new mould in which only zone No is active, at SetPoint, zones on and
    ' regulating; zones off and the previous mould come back afterwards.
    Private Shared Sub WithMould(No As Integer, SetPoint As Double, Body As Action(Of Tool, Zone, DeviceZone, Device))
        Dim hw As Device = Hardware()
        Dim b As SellatorBase = clsMain.Base
        Dim previous As Tool = b.Tools.ActiveTool
        Dim t As New Tool("BeatTest")
        Try
            For Each zn As Zone In t.Zones
                zn.isActiv = zn.No = No
            Next
            t.GetZoneByNo(No).TempSetPoint = SetPoint
            b.Tools.ActiveTool = t
            b.SystemState.OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
            b.SystemState.SystemRegulationMode = SellatorBase.eSystemRegulationMode.Regulating
            Body(t, t.GetZoneByNo(No), hw.Zones.GetZoneByNo(No), hw)
        Finally
            b.SystemState.OperationMode = SellatorBase.eOperationMode.RegulationZonesOff
            frmMain.Beat(hw)
            b.Tools.ActiveTool = previous
            DeleteMouldFiles("BeatTest")
        End Try
    End Sub

    ' Beats (twice a second) until Condition holds; False when it did not within Seconds.
    Private Shared Function BeatUntil(hw As Device, Condition As Func(Of Boolean), Seconds As Integer) As Boolean
        Return WaitFor(Condition, Seconds, Sub() frmMain.Beat(hw), 500)
    End Function

    <Fact>
    Public Sub SetpointReachesDeviceZone()
        WithMould(1, 180, Sub(t, zn, dz, hw)
                              frmMain.Beat(hw)
                              Assert.Equal(DeviceZone.eOperationMode.Normal, dz.OperationMode)
                              Assert.Equal(180.0, dz.Values.GetPublicValue(CANBusValue.eValueType.HeatingTempSetpoint).Value(False))
                              ' the module's zone heats toward it
                              Assert.True(BeatUntil(hw, Function() dz.TempActual > 30, 30))
                          End Sub)
    End Sub

    <Fact>
    Public Sub DeviceZoneTemperatureReachesZone()
        WithMould(2, 100, Sub(t, zn, dz, hw)
                              Assert.True(BeatUntil(hw, Function() dz.TempActual > 0, 20))
                              Dim reading As Double = dz.TempActual
                              frmMain.JoinZones(t, hw)
                              Assert.Equal(reading, zn.TempActualValue)
                              Assert.Equal(SellatorBase.eSensorState.seNoError, zn.SensorState)
                          End Sub)
    End Sub

    <Fact>
    Public Sub SensorBreakRaisesAlarmOutput()
        WithMould(3, 25, Sub(t, zn, dz, hw)
                             t.TempUpperLevel = 20
                             t.TempLowerLevel = 20
                             t.HeatCurrentAlarmBand = 100
                             Assert.True(BeatUntil(hw, Function() dz.TempActual > 0 AndAlso Not frmMain.SetAlarmOutputs(hw), 20))
                             File.WriteAllText(SensorBreakFile, "3")
                             Try
                                 Assert.True(BeatUntil(hw, Function() zn.SensorState = SellatorBase.eSensorState.seSensorBreak, 20))
                                 Assert.True(frmMain.SetAlarmOutputs(hw))
                                 Assert.True(BoxShowsText(t, "m_ConstFB"), "FB")
                             Finally
                                 File.Delete(SensorBreakFile)
                             End Try
                             zn.CANUpdateTempActualValue(-5, clsMain.MaxSensortTemp)
                             Assert.Equal(SellatorBase.eSensorState.seReverseConnect, zn.SensorState)
                             Assert.True(BoxShowsText(t, "m_ConstPOL"), "POL")
                         End Sub)
    End Sub

    ' An external reduction on a mould without a reduction timer starts its switch-off clock at once: a reduction
    ' time given later counts the switch-off delay from there.
    <Fact>
    Public Sub ExternalReductionWithoutTimerStartsTheSwitchOffClock()
        WithMould(1, 25, Sub(t, zn, dz, hw)
                             Dim st As SystemState = clsMain.Base.SystemState
                             t.ReductionTime = 0
                             t.SwitchOffDelay = 5
                             st.EnableReduction(True)
                             st.GUISystemBeat()
                             Assert.Equal(SellatorBase.eReductionState.asEnabledExternal, st.ReductionState)
                             t.ReductionTime = 30
                             st.GUISystemBeat()
                             Assert.Contains(st.RemainingSwichoffTimeText, {"05:00", "04:59"})
                             Assert.False(st.isAutoSwitchOffActivated)
                         End Sub)
    End Sub

    ' True when the zone box of the mould draws the language text kept in Field: changing the text
    ' changes the picture.
    Private Shared Function BoxShowsText(t As Tool, Field As String) As Boolean
        Dim box As New SellatorBox With {.Size = New Size(400, 200)}
        box.SetTool(t, SellatorBox.eBoxType.bt8)
        Dim Text As FieldInfo = GetType(Language).GetField(Field, BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim Before As Byte() = Picture(box)
        Text.SetValue(clsMain.Base.Language, "XXXX")
        Try
            Return Not Picture(box).SequenceEqual(Before)
        Finally
            Text.SetValue(clsMain.Base.Language, "")
        End Try
    End Function

    Private Shared Function Picture(box As SellatorBox) As Byte()
        Using bmp As New Bitmap(box.Width, box.Height), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream
            box.MyPaint(New PaintEventArgs(g, box.ClientRectangle))
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray
        End Using
    End Function

    ' The main window's beat (frmMain, not shown) on a mould without heating zones: the diagnosis finishes at once and
    ' its report goes to the stick as mould.FDF.
    <Fact>
    Public Sub FinishedDiagnosisLeavesItsReportOnTheStick()
        WithMould(1, 25, Sub(t, zn, dz, hw)
                             zn.isActiv = False
                             t.Save()
                             ' the mould as the program holds one: loaded from its file
                             clsMain.Base.Tools.ActiveTool = clsMain.Base.Tools.GetLocalToolByFilename("BeatTest")
                             clsMain.USBDirName = Directory.CreateDirectory(Path.Combine(InterfaceTestHost.AppDir, "stick-" & Guid.NewGuid.ToString("N"))).FullName & "/"
                             clsMain.Base.SystemState.OperationMode = SellatorBase.eOperationMode.DiagnoseStarted
                             Using frm As New frmMain
                                 GetType(frmMain).GetMethod("m_BeatTimer_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {frm, EventArgs.Empty})
                             End Using
                             Assert.Equal(SellatorBase.eSystemDiagMode.DiagnoseFinished, clsMain.Base.SystemState.SystemDiagMode)
                             Assert.Contains("<Tool Name=""BeatTest""", File.ReadAllText(Path.Combine(clsMain.USBDirName, "BeatTest.FDF")))
                         End Sub)
    End Sub

    ' The service screen's output button on an output that is high switches it low, shown as a low output.
    <Fact>
    Public Sub ServiceScreenSwitchesAHighOutputLow()
        Dim hw As DRV_TR16 = CType(Hardware(), DRV_TR16)
        Dim Frm As New frmVarioDebug
        Frm.Show()
        Try
            Dim Grid As DataGridView = CType(Frm.Controls.Find("DataGridViewOutput", True)(0), DataGridView)
            hw.DebugPinInfo(0).ActualOutput = Device.IODebugInfo.OutputState.HIGH_Setted
            GetType(frmVarioDebug).GetMethod("DataGridViewOutput_CellContentClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Frm, {Grid, New DataGridViewCellEventArgs(1, 0)})
            Assert.Equal(Device.IODebugInfo.OutputState.LOW_Setted, hw.DebugPinInfo(0).ActualOutput)
            Assert.Equal(Color.Gainsboro, Grid.Rows(0).Cells(2).Style.BackColor)
        Finally
            CType(Frm.Controls.Find("SellatorButton1", True)(0), Button).PerformClick()
        End Try
    End Sub

    <Fact>
    Public Sub ZoneDialogSwitchesAZoneToManualAtItsRateLevel()
        WithMould(4, 25, Sub(t, zn, dz, hw)
                             Dim Frm As New frmZoneDialog
                             AddHandler Frm.Shown, Sub()
                                                       CType(Frm.Controls.Find("chkManual", True)(0), CheckBox).Checked = True
                                                       For Each Name As String In {"btnSetPointAdd10", "btnSetPointAdd10", "btnSetPointAdd10", "btnEnter"}
                                                           CType(Frm.Controls.Find(Name, True)(0), Button).PerformClick()
                                                       Next
                                                   End Sub
                             Assert.Equal(DialogResult.OK, Frm.ShowZoneDialog(zn))
                             Assert.Equal(30, zn.RateLevelManual)
                             Assert.Equal(25.0, zn.TempSetPoint)
                             Assert.True(BoxShowsText(t, "m_ConstSTL"), "STL")
                             frmMain.Beat(hw)
                             Assert.Equal(DeviceZone.eOperationMode.AdaptionAfterCommissioning, dz.OperationMode)
                             Assert.Equal(30.0, dz.Values.GetPublicValue(CANBusValue.eValueType.HeatingOutput).Value(False))
                             Assert.True(BeatUntil(hw, Function() dz.TempActual > 40, 30))
                         End Sub)
    End Sub

End Class
