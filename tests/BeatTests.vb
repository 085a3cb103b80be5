Imports System.IO
Imports System.Threading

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
                             Finally
                                 File.Delete(SensorBreakFile)
                             End Try
                         End Sub)
    End Sub

End Class
