Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' NVSController and DMSCtrl against the stand-ins stubs/NvsBoard and stubs/DmsBox, run with mono on
''' a free port of 127.0.0.1. The controllers' Windows Forms timers tick while WaitFor pumps messages.
''' </summary>
<Collection("SellatorBase")>
Public Class SideControllerTests

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim Port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return Port
    End Function

    Private Shared Function StartStandIn(Name As String, Port As Integer, Optional Extra As String = "") As Process
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name & ".exe") & """ 127.0.0.1 " & Port & " " & Extra)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Dim p As Process = Process.Start(Info)
        p.StandardOutput.ReadLine() ' the stand-in says it listens
        Return p
    End Function

    Private Shared Function WaitFor(Condition As Func(Of Boolean), Seconds As Integer) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do While Now < Until
            Application.DoEvents()
            If Condition() Then Return True
            Thread.Sleep(20)
        Loop
        Return Condition()
    End Function

    ' Runs Body with a new mould with Count NVS channels as the active one; the previous mould comes
    ' back afterwards.
    Private Shared Sub WithNVSMould(Count As Integer, Body As Action(Of Tool))
        Dim b As SellatorBase = InterfaceTestHost.Base()
        Dim previous As Tool = b.Tools.ActiveTool
        Dim t As New Tool("NVSTest")
        Try
            t.SetNewNVSChannelCount(Count)
            b.Tools.ActiveTool = t
            Body(t)
        Finally
            b.Tools.ActiveTool = previous
            For Each ext As String In New String() {".FTF", ".bak", ".tmp"}
                File.Delete(Path.Combine(clsMain.ToolsPath.FullName, "NVSTest" & ext))
            Next
        End Try
    End Sub

    Private Shared Function NewNVSController() As NVSController
        Return New NVSController("127.0.0.1", 0, clsMain.CONSTMaxNVSChannels, Path.GetTempPath(), False)
    End Function

    <Fact>
    Public Sub NVSBoardGetsTheMouldsConfigurationAndReportsReady()
        WithNVSMould(3, Sub(Mould) NVSBoardGetsTheMouldsConfiguration(Mould))
    End Sub

    Private Shared Sub NVSBoardGetsTheMouldsConfiguration(Mould As Tool)
        ' channel 2 opens 0.5 s into the cycle and closes at 3 s
        Mould.NVSChannels(1).SetOpenValue(1, 0.5D)
        Mould.NVSChannels(1).SetCloseValue(1, 3D)
        Dim Port As Integer = FreePort()
        Dim Board As Process = StartStandIn("NvsBoard", Port)
        Dim Nvs As NVSController = NewNVSController()
        Try
            Nvs.StartServer("127.0.0.1", Port)
            Nvs.SendConfig(NVSController.eControlType.Time_WithoutEndContacts)

            Assert.True(WaitFor(Function() Nvs.isConnected AndAlso Nvs.ChannelCount >= Mould.NVSChannels.Count, 10))
            Assert.True(WaitFor(Function() Not Nvs.ConfigPending AndAlso Nvs.NVSCurrentStatus.currentState = NVSController.eNVSState.Ready, 15))
            ' the board runs its cycle with the downloaded steps: channel 2 opens, channel 1 stays shut
            Assert.True(WaitFor(Function() Nvs.NVSCurrentStatus.Channel(1).isOpen, 15))
            Assert.False(Nvs.NVSCurrentStatus.Channel(0).isOpen)
            Assert.True(WaitFor(Function() Not Nvs.NVSCurrentStatus.Channel(1).isOpen, 15))
        Finally
            Nvs.StopServer()
            Nvs.ShutDown()
            Board.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub NVSReadyBoardWithInputsSetStaysReady()
        WithNVSMould(1, Sub(Mould) NVSReadyBoardWithInputs())
    End Sub

    Private Shared Sub NVSReadyBoardWithInputs()
        Dim Port As Integer = FreePort()
        ' input bit 0 (emergency stop) on; the board adds bit 3 (machine clearance) while running
        Dim Board As Process = StartStandIn("NvsBoard", Port, "1")
        Dim Nvs As NVSController = NewNVSController()
        Try
            Nvs.StartServer("127.0.0.1", Port)
            Nvs.SendConfig(NVSController.eControlType.Time_WithoutEndContacts)

            Assert.True(WaitFor(Function() Nvs.isCycleStarted AndAlso Nvs.NVSCurrentStatus.machineClearence, 25))
            Assert.Equal(NVSController.eNVSState.Ready, Nvs.NVSCurrentStatus.currentState)
            Assert.True(Nvs.NVSCurrentStatus.DIs(3))
        Finally
            Nvs.StopServer()
            Nvs.ShutDown()
            Board.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub NVSBoardStoppedIsDisconnected()
        WithNVSMould(1, Sub(Mould) NVSBoardStopped())
    End Sub

    Private Shared Sub NVSBoardStopped()
        Dim Port As Integer = FreePort()
        Dim Board As Process = StartStandIn("NvsBoard", Port)
        Dim Nvs As NVSController = NewNVSController()
        Try
            Nvs.StartServer("127.0.0.1", Port)
            Assert.True(WaitFor(Function() Nvs.isConnected, 10))
            Board.Kill()
            Assert.True(WaitFor(Function() Not Nvs.isConnected, 15))
        Finally
            Nvs.StopServer()
            Nvs.ShutDown()
        End Try
    End Sub

    <Fact>
    Public Sub DMSBadCyclesPastTheLimitRaiseTheAlarm()
        Dim Data As New DMSData
        Data.ChannelCount = 2
        Data.CycleTime = 1
        Data.MaximumBadCountReferenceCount = 20
        Data.MaximumBadCountPercentage = 5 ' more than one bad channel-cycle in 20
        Dim Port As Integer = FreePort()
        Dim Box As Process = StartStandIn("DmsBox", Port)
        Dim Dms As New DMSCtrl
        Try
            Dms.m_DmsData = Data
            Dms.StartServer("127.0.0.1", Port)
            Assert.True(WaitFor(Function() Dms.isConnected, 10))
            Dms.ChangedRunMode(True, False)

            ' a whole good cycle becomes the reference of both channels
            Dim Reference As List(Of Decimal) = Nothing
            Assert.True(WaitFor(Function()
                                    Reference = Data.Channels(0).HistoryValuesCopy(0)
                                    Return Reference.Count >= 45 AndAlso Reference.Max() >= 210
                                End Function, 15))
            Data.Channels(0).SetReferenceValues(Reference)
            Data.Channels(1).SetReferenceValues(Data.Channels(1).HistoryValuesCopy(0))
            Assert.False(Data.AlarmConditionGoodBad)

            Assert.True(WaitFor(Function() Data.BadCurve, 15))
            Assert.False(Data.RecentBadCurve(2))
            Assert.True(WaitFor(Function() Data.AlarmConditionGoodBad, 20))
        Finally
            Dms.StopServer()
            Box.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub DMSBoxStoppedIsDisconnected()
        Dim Data As New DMSData
        Data.ChannelCount = 1
        Dim Port As Integer = FreePort()
        Dim Box As Process = StartStandIn("DmsBox", Port)
        Dim Dms As New DMSCtrl
        Try
            Dms.m_DmsData = Data
            Dms.StartServer("127.0.0.1", Port)
            Assert.True(WaitFor(Function() Dms.isConnected, 10))
            Box.Kill()
            Assert.True(WaitFor(Function() Not Dms.isConnected, 15))
        Finally
            Dms.StopServer()
        End Try
    End Sub

End Class
