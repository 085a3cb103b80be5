Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' DRV_TR16 against the simulated heating module (stubs/HeatingModule behind stubs/bin/candump and
''' cansend). Runs only inside a private mount and network namespace with stubs/bin first on PATH and
''' /RW present; anywhere else it fails before the driver starts anything.
''' </summary>
Public Class DriverTests

    Private Shared Sub RequireStandIns()
        Dim candump = Environment.GetEnvironmentVariable("PATH").Split(":"c).Select(Function(d) Path.Combine(d, "candump")).FirstOrDefault(Function(f) File.Exists(f))
        Assert.True(candump IsNot Nothing AndAlso candump.Replace("\", "/").EndsWith("stubs/bin/candump"), "stubs/bin must be first on PATH")
        Assert.True(Directory.Exists("/RW"), "/RW must exist")
        Assert.True(NetworkInterface.GetAllNetworkInterfaces().All(Function(n) n.NetworkInterfaceType = NetworkInterfaceType.Loopback), "run inside unshare -m -n")
    End Sub

    Private Shared Function Beat(drv As DRV_TR16, Condition As Func(Of Boolean), Seconds As Integer) As Boolean
        Return WaitFor(Condition, Seconds, Sub() drv.SystemBeat(True), 100)
    End Function

    <Fact>
    Public Sub ZonesHeatTowardTheirSetpointOnceSwitchedOn()
        RequireStandIns()
        Dim breakFile As String = SensorBreakFile
        If File.Exists(breakFile) Then File.Delete(breakFile)

        Dim drv As New DRV_TR16("")
        Assert.True(drv.Init(8, New Integer() {0, 0, 1, 1, 2, 2, 0, 1}))
        ' A real module is on the bus before the program; the simulator Init started needs a moment,
        ' or the first beat's error resets are lost and the zones wait for them for ever.
        Thread.Sleep(3000)

        Assert.True(Beat(drv, Function() drv.DeviceReady, 30), "versions read")
        For Each ctrl As DeviceController In drv.Controller
            Assert.Contains("TR16", ctrl.SoftwareVersionValue.VersionsString(True))
            Assert.NotEqual("", ctrl.BootloaderVersionValue.VersionsString(True))
            Assert.NotEqual("", ctrl.HardwareVersionValue.VersionsString(True))
        Next

        Dim startTemps = drv.Zones.Select(Function(z) z.TempActual).ToArray()
        For Each z As DeviceZone In drv.Zones
            z.Values.GetPublicValue(CANBusValue.eValueType.HeatingTempSetpoint).SendWriteRequest(200)
            z.OperationMode = DeviceZone.eOperationMode.Normal
        Next

        Assert.True(Beat(drv, Function() drv.Zones.All(Function(z) z.Values.GetPublicValue(CANBusValue.eValueType.HeatingTempSetpoint).ValueRequestState = CANBusValue.eValueRequestState.Read_HasValue), 10), "setpoint writes acknowledged")
        Assert.True(Beat(drv, Function() drv.Zones.All(Function(z) z.TempActual > startTemps(z.No - 1) + 2), 30), "every zone heats")
        Assert.True(drv.Zones.All(Function(z) z.SubOperationMode = DeviceZone.eSubOperationMode.NormalOK AndAlso z.SensorState = DeviceZone.eSensorState.Normal))

        ' A broken sensor of zone 3: reading at the maximum and the sensor error bit.
        File.WriteAllText(breakFile, "3")
        Try
            Dim zone3 As DeviceZone = drv.Zones.GetZoneByNo(3)
            Assert.True(Beat(drv, Function() zone3.SensorState = DeviceZone.eSensorState.ShortCircuit AndAlso zone3.CheckZoneError(DeviceZone.eZoneError.zeSensorError), 10), "sensor break seen")
            Assert.Equal(DeviceZone.eSensorState.Normal, drv.Zones.GetZoneByNo(4).SensorState)
        Finally
            File.Delete(breakFile)
        End Try
    End Sub

    ' The CAN driver's tools: a candump that prints an empty line before a frame, and no cansend on PATH, so each
    ' send fails with an error message of the shell.
    <Fact>
    Public Sub CanDriver_ReadsPastAnEmptyDumpLine_KeepsSendingWhileSendsFail()
        RequireStandIns()
        Dim bin As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "can-" & Guid.NewGuid.ToString("N")))
        Dim candump As String = Path.Combine(bin.FullName, "candump")
        File.WriteAllText(candump, "#!/bin/sh" & vbLf & "echo" & vbLf & "echo '  can0  187   [8]  40 0A 10 00 00 00 00 00'" & vbLf)
        Process.Start("chmod", "+x " & candump).WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin.FullName & ":/usr/sbin:/usr/bin:/sbin:/bin")
        Try
            Dim can As New LinuxCanDriver("can0", 1000000)
            Assert.True(can.Init())
            Dim ev As CanEvent = Nothing
            Assert.True(WaitFor(Function() can.ReadEventData(ev), 5), "frame after the empty line")
            Assert.Equal(&H187, CInt(ev.id))

            Dim sends As Task = Task.Run(Sub()
                                             For i As Integer = 1 To 6000
                                                 can.WriteTransmitData(&H607UI, New Byte(7) {})
                                             Next
                                         End Sub)
            Assert.True(sends.Wait(10000), "sends return")
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
            bin.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub GpioReadOfAMissingChipFails_TheNextReadWorks()
        RequireStandIns()
        Dim io As New LinuxIOWrapper
        Dim high As Boolean = True
        Dim read As Task(Of Boolean) = Task.Run(Function() io.GetIOValue(7, 1, high))
        Assert.True(read.Wait(5000), "read returns")
        Assert.False(read.Result)
        Assert.False(high)

        io.SetIOValue(1, 14, True)
        Assert.True(io.GetIOValue(1, 14, high))
        Assert.True(high)
    End Sub

End Class
