Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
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

    ''' <summary>
    ''' Runs Name.exe from the test output folder under mono with host, port and Extra as its
    ''' arguments.
    ''' </summary>
    Private Shared Function StartStandIn(Name As String, Port As Integer, Optional Extra As String = "") As Process
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name & ".exe") & """ 127.0.0.1 " & Port & " " & Extra)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Dim p As Process = Process.Start(Info)
        p.StandardOutput.ReadLine() ' the stand-in says it listens
        Return p
    End Function

    ''' <summary>
    ''' Application.DoEvents is run while waiting, so the controllers' Windows Forms timers can tick
    ''' on the test thread.
    ''' </summary>
    Private Shared Function WaitFor(Condition As Func(Of Boolean), Seconds As Integer) As Boolean
        Return TestApp.WaitFor(Condition, Seconds, AddressOf Application.DoEvents)
    End Function

    ' Runs Body with a new mould with Count NVS channels as the active one and an NVSController
    ' connecting to the board stand-in (Extra: input bits it adds to every ping). Afterwards the
    ' controller and the board stop and the previous mould comes back.
    Private Shared Sub WithNVSBoard(Count As Integer, Extra As String, Body As Action(Of Tool, NVSController, Process))
        ' Makes sure the shared SellatorBase exists, because the test mould is made the active
        ' tool of its Tools.
        Dim b As SellatorBase = InterfaceTestHost.Base()
        Dim previous As Tool = b.Tools.ActiveTool
        Dim t As New Tool("NVSTest")
        Dim Port As Integer = FreePort()
        Dim Board As Process = StartStandIn("NvsBoard", Port, Extra)
        ' Port 0 and the temporary path here; the board's real port is given to StartServer below.
        Dim Nvs As New NVSController("127.0.0.1", 0, clsMain.CONSTMaxNVSChannels, Path.GetTempPath(), False)
        Try
            t.SetNewNVSChannelCount(Count)
            b.Tools.ActiveTool = t
            Nvs.StartServer("127.0.0.1", Port)
            Body(t, Nvs, Board)
        Finally
            Nvs.StopServer()
            Nvs.ShutDown()
            If Not Board.HasExited Then Board.Kill()
            b.Tools.ActiveTool = previous
            DeleteMouldFiles("NVSTest")
        End Try
    End Sub

    <Fact>
    Public Sub NVSBoardGetsTheMouldsConfigurationAndReportsReady()
        WithNVSBoard(3, "", Sub(Mould, Nvs, Board)
                                ' channel 2 opens 0.5 s into the cycle and closes at 3 s
                                Mould.NVSChannels(1).SetOpenValue(1, 0.5D)
                                Mould.NVSChannels(1).SetCloseValue(1, 3D)
                                Nvs.SendConfig(NVSController.eControlType.Time_WithoutEndContacts)

                                ' The board has to report at least as many channels as the mould
                                ' has before the configuration can be taken as delivered.
                                Assert.True(WaitFor(Function() Nvs.isConnected AndAlso Nvs.ChannelCount >= Mould.NVSChannels.Count, 10))
                                Assert.True(WaitFor(Function() Not Nvs.ConfigPending AndAlso Nvs.NVSCurrentStatus.currentState = NVSController.eNVSState.Ready, 15))
                                ' the board runs its cycle with the downloaded steps: channel 2 opens, channel 1 stays shut
                                Assert.True(WaitFor(Function() Nvs.NVSCurrentStatus.Channel(1).isOpen, 15))
                                Assert.False(Nvs.NVSCurrentStatus.Channel(0).isOpen)
                                Assert.True(WaitFor(Function() Not Nvs.NVSCurrentStatus.Channel(1).isOpen, 15))
                            End Sub)
    End Sub

    <Fact>
    Public Sub NVSReadyBoardWithInputsSetStaysReady()
        ' input bit 0 (emergency stop) on; the board adds bit 3 (machine clearance) while running
        WithNVSBoard(1, "1", Sub(Mould, Nvs, Board)
                                 Nvs.SendConfig(NVSController.eControlType.Time_WithoutEndContacts)

                                 ' Waits for a started cycle with machine clearance set; up to 25
                                 ' s because the board adds that bit only while it runs.
                                 Assert.True(WaitFor(Function() Nvs.isCycleStarted AndAlso Nvs.NVSCurrentStatus.machineClearence, 25))
                                 ' The emergency-stop input does not move the state away from
                                 ' Ready.
                                 Assert.Equal(NVSController.eNVSState.Ready, Nvs.NVSCurrentStatus.currentState)
                                 Assert.True(Nvs.NVSCurrentStatus.DIs(3))
                             End Sub)
    End Sub

    <Fact>
    Public Sub NVSShutDownStopsReadingTheBoard()
        WithNVSBoard(1, "", Sub(Mould, Nvs, Board)
                                Assert.True(WaitFor(Function() Nvs.isConnected, 10))
                                Nvs.ShutDown()
                                ' A short pause lets the reader stop before the last communication
                                ' time is taken.
                                System.Threading.Thread.Sleep(100)
                                ' the board's replies to the watchdog's pings are read no more
                                Dim Last As Date = Nvs.NVSCurrentStatus.lastCommunication
                                ' WaitFor has to run out: no reply may update lastCommunication
                                ' during the next 2 s.
                                Assert.False(WaitFor(Function() Nvs.NVSCurrentStatus.lastCommunication <> Last, 2))
                            End Sub)
    End Sub

    <Fact>
    Public Sub NVSBoardStoppedIsDisconnected()
        WithNVSBoard(1, "", Sub(Mould, Nvs, Board)
                                Assert.True(WaitFor(Function() Nvs.isConnected, 10))
                                Board.Kill()
                                ' Up to 15 s, since the loss can only be detected once the board
                                ' stops answering.
                                Assert.True(WaitFor(Function() Not Nvs.isConnected, 15))
                            End Sub)
    End Sub

    ' A Wago board (Connect answered as type 750-880, program version 100) that answers pings and
    ' records the commands it gets, with its FTP server on 127.0.0.1:21 (the sandbox's own network)
    ' holding the PLC files in Files; the first upload is refused.
    Private Class WagoBoard
        ''' <summary>
        ''' Holds the old versions of the two PLC files; the update has to replace both.
        ''' </summary>
        Public Files As New Dictionary(Of String, String) From {{"DEFAULT.CHK", "old"}, {"DEFAULT.PRG", "old"}}
        ''' <summary>
        ''' Holds the first byte of every 80-byte packet; it is locked because each connection is
        ''' handled on a pool thread.
        ''' </summary>
        Public Commands As New List(Of Byte)
        Public Port As Integer = FreePort()
        ''' <summary>
        ''' A count of 1 means the first STOR is refused and every later one is stored.
        ''' </summary>
        Private m_FailUploads As Integer = 1

        Public Sub New()
            Serve(Port, AddressOf Board)
            Serve(21, AddressOf Ftp)
        End Sub

        ''' <summary>
        ''' The listener is started before this returns, so connections are not refused; the accept
        ''' thread is a background thread so it cannot keep the test process alive.
        ''' </summary>
        Private Shared Sub Serve(Port As Integer, Client As Action(Of TcpClient))
            Dim l As New TcpListener(IPAddress.Loopback, Port)
            l.Start()
            Dim t As New Threading.Thread(Sub()
                                              Do
                                                  Dim c As TcpClient = l.AcceptTcpClient()
                                                  Threading.ThreadPool.QueueUserWorkItem(Sub(state)
                                                                                             Try
                                                                                                 Client(c)
                                                                                             Catch ex As IOException ' the other side went away
                                                                                             End Try
                                                                                         End Sub)
                                              Loop
                                          End Sub)
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>
        ''' Reads fixed 80-byte packets; a shorter read means the peer closed, which ends the loop.
        ''' </summary>
        Private Sub Board(c As TcpClient)
            Dim r As New BinaryReader(c.GetStream())
            Do
                Dim b As Byte() = r.ReadBytes(80)
                If b.Length < 80 Then Exit Do
                ' the configuration packet is 4018 bytes
                If b(0) = 2 Then r.ReadBytes(4018 - 80)
                SyncLock Commands
                    Commands.Add(b(0))
                End SyncLock
                Dim Reply(79) As Byte
                Reply(0) = b(0)
                ' Only command 1 gets extra reply bytes; every other reply is the echoed command
                ' byte followed by zeros.
                If b(0) = 1 Then Reply(1) = 64 : Reply(4) = 1
                c.GetStream().Write(Reply, 0, 80)
            Loop
        End Sub

        Private Sub Ftp(c As TcpClient)
            ' A minimal FTP server: CRLF line ends, and AutoFlush so each reply goes out as soon
            ' as it is written.
            Using s As NetworkStream = c.GetStream(), r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim Data As TcpListener = Nothing
                w.WriteLine("220 board")
                Do
                    Dim Line As String = r.ReadLine()
                    If Line Is Nothing Then Exit Do
                    ' Skips the command and its space, then keeps the last path segment: "STOR
                    ' /PLC/DEFAULT.PRG" gives "DEFAULT.PRG"; Math.Min keeps short lines such as
                    ' "PWD" from throwing.
                    Dim Name As String = Line.Substring(Math.Min(5, Line.Length)).Split("/"c).Last()
                    Select Case Line.Split(" "c)(0).ToUpper()
                        Case "USER" : w.WriteLine("331 password")
                        Case "PASS" : w.WriteLine("230 logged in")
                        Case "CWD" : w.WriteLine("250 changed")
                        Case "PWD" : w.WriteLine("257 ""/""")
                        Case "PASV"
                            Data = New TcpListener(IPAddress.Loopback, 0)
                            Data.Start()
                            Dim p As Integer = CType(Data.LocalEndpoint, IPEndPoint).Port
                            ' The port is sent as high and low byte: 50000 gives 195,80 (195 × 256
                            ' + 80).
                            w.WriteLine("227 Passive (127,0,0,1," & (p \ 256) & "," & (p Mod 256) & ")")
                        Case "DELE"
                            Files.Remove(Name)
                            w.WriteLine("250 deleted")
                        Case "STOR"
                            ' A refused upload still stops the passive listener, so the client has
                            ' to send PASV again before its next transfer.
                            If m_FailUploads > 0 Then
                                m_FailUploads -= 1
                                w.WriteLine("553 refused")
                            Else
                                w.WriteLine("150 sending")
                                Using d As TcpClient = Data.AcceptTcpClient(), dr As New StreamReader(d.GetStream())
                                    Files(Name) = dr.ReadToEnd()
                                End Using
                                w.WriteLine("226 stored")
                            End If
                            Data.Stop()
                        ' The listing is the file names joined with CRLF, which the client uses to
                        ' check what the board holds.
                        Case "NLST", "LIST"
                            w.WriteLine("150 listing")
                            Using d As TcpClient = Data.AcceptTcpClient(), dw As New StreamWriter(d.GetStream())
                                dw.Write(String.Join(vbCrLf, Files.Keys))
                            End Using
                            Data.Stop()
                            w.WriteLine("226 listed")
                        Case "QUIT"
                            w.WriteLine("221 bye")
                            Exit Do
                        ' Any other command, such as TYPE, is accepted without effect.
                        Case Else : w.WriteLine("200 ok")
                    End Select
                Loop
            End Using
        End Sub
    End Class

    <Fact>
    Public Sub NVSProgramUpdateFailedIsTriedAgainUntilTheBoardHasItsProgram()
        ' The folder ends in System/NVS; its Parent.Parent, the unique nvs-... folder, is given to
        ' the controller as its program folder.
        Dim UpdatePath As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "nvs-" & Guid.NewGuid.ToString("N"), "System", "NVS"))
        ' Version 200 is above the program version 100 that WagoBoard reports.
        File.WriteAllText(Path.Combine(UpdatePath.FullName, "Version.txt"), "200")
        ' Four files are offered, but the wait below requires exactly two files on the board, so
        ' the 750_890 files must not be uploaded to this board.
        For Each f In {"DEFAULT.CHK", "DEFAULT.PRG", "750_890_DEFAULT.CHK", "750_890_DEFAULT.PRG"}
            File.WriteAllText(Path.Combine(UpdatePath.FullName, f), "new " & f)
        Next
        InterfaceTestHost.Base() ' the configuration sent on connecting is the active mould's
        Dim Board As New WagoBoard()
        Dim Nvs As New NVSController("127.0.0.1", Board.Port, 8, UpdatePath.Parent.Parent.FullName, False)
        Try
            ' Without arguments, StartServer connects to the address and port given to the
            ' constructor.
            Nvs.StartServer()
            ' the first upload fails after the old files are gone; the board is asked again and updated
            Assert.True(WaitFor(Function() Board.Files.Count = 2 AndAlso Board.Commands.Contains(13), 30))
            Assert.Equal("new DEFAULT.PRG", Board.Files("DEFAULT.PRG"))
            Assert.Equal("new DEFAULT.CHK", Board.Files("DEFAULT.CHK"))
        Finally
            Nvs.StopServer()
            Nvs.ShutDown()
        End Try
    End Sub

    ' Runs Body with a DMSCtrl for Data connected to the box stand-in (Decimals: sent after every
    ' pressure); afterwards the controller and the box stop.
    Private Shared Sub WithDMSBox(Data As DMSData, Body As Action(Of DMSCtrl, Process), Optional Decimals As String = "")
        Dim Port As Integer = FreePort()
        Dim Box As Process = StartStandIn("DmsBox", Port, Decimals)
        Dim Dms As New DMSCtrl
        Try
            ' The data has to be in place before StartServer, because the readings arriving from
            ' the box are stored in it.
            Dms.m_DmsData = Data
            Dms.StartServer("127.0.0.1", Port)
            Assert.True(WaitFor(Function() Dms.isConnected, 10))
            Body(Dms, Box)
        Finally
            Dms.StopServer()
            If Not Box.HasExited Then Box.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub DMSBadCyclesPastTheLimitRaiseTheAlarm()
        Dim Data As New DMSData
        Data.ChannelCount = 2
        Data.CycleTime = 1
        Data.MaximumBadCountReferenceCount = 20
        ' 5 % of 20 reference cycles is 1, so a second bad channel-cycle within 20 raises the
        ' alarm.
        Data.MaximumBadCountPercentage = 5 ' more than one bad channel-cycle in 20
        WithDMSBox(Data, Sub(Dms, Box)
                             Dms.ChangedRunMode(True, False)

                             ' a whole good cycle becomes the reference of both channels
                             Dim Reference As List(Of Decimal) = Nothing
                             Assert.True(WaitFor(Function()
                                                     Reference = Data.Channels(0).HistoryValuesCopy(0)
                                                     ' At least 45 values with a peak of 210 or more mark
                                                     ' a complete cycle, not one caught halfway.
                                                     Return Reference.Count >= 45 AndAlso Reference.Max() >= 210
                                                 End Function, 15))
                             ' Each channel takes its own latest cycle as its reference.
                             Data.Channels(0).SetReferenceValues(Reference)
                             Data.Channels(1).SetReferenceValues(Data.Channels(1).HistoryValuesCopy(0))
                             ' Setting a reference does not raise the alarm by itself.
                             Assert.False(Data.AlarmConditionGoodBad)

                             Assert.True(WaitFor(Function() Data.BadCurve, 15))
                             Assert.False(Data.RecentBadCurve(2))
                             ' Further bad cycles push the count past the limit, and the alarm
                             ' comes up within 20 s.
                             Assert.True(WaitFor(Function() Data.AlarmConditionGoodBad, 20))
                         End Sub)
    End Sub

    <Fact>
    Public Sub DMSFractionalPressuresReadUnderACommaCulture()
        Dim Data As New DMSData
        Data.ChannelCount = 1
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as its decimal separator, while the box sends "210.5" with a point;
        ' finding 210.5 shows the parsing does not depend on the thread's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' channel 1 peaks at "210.5"
            WithDMSBox(Data, Sub(Dms, Box)
                                 ' The value may still be in the cycle being recorded or already
                                 ' in the last finished cycle, so both are searched.
                                 Assert.True(WaitFor(Function() Data.Channels(0).CurrentValuesCopy.Concat(Data.Channels(0).HistoryValuesCopy(0)).Contains(210.5D), 10))
                             End Sub, "5")
        Finally
            ' The thread's culture is restored even when the test fails, so later tests run under
            ' the usual culture.
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub DMSBoxStoppedIsDisconnected()
        Dim Data As New DMSData
        Data.ChannelCount = 1
        WithDMSBox(Data, Sub(Dms, Box)
                             Box.Kill()
                             ' Up to 15 s for the lost box to be noticed and the connection
                             ' reported as down.
                             Assert.True(WaitFor(Function() Not Dms.isConnected, 15))
                         End Sub)
    End Sub

End Class
