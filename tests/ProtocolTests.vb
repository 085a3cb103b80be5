Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading

' A full SellatorBase in a temporary program folder, shared by the machine-interface and tool-server
' tests. Its constructor starts UDP discovery, which runs /sbin/ip: these tests refuse to run
' outside a private network namespace (`unshare -m -n` with lo up).
Friend Module InterfaceTestHost
    ''' <summary>
    ''' The UDP port of the Ethernet protocol, written into FitronTP.ini as
    ''' ProtocolSettingsEthernet; the test peer binds the same port on 127.0.0.2.
    ''' </summary>
    Public Const FanucPort As Integer = 4001
    ''' <summary>
    ''' Handed to the program through SELLATOR_OPCUA_PORT before SellatorBase is built; the OPC UA
    ''' tests connect over TCP to this port on 127.0.0.1.
    ''' </summary>
    Public Const OPCUAPort As Integer = 48401
    Private m_Base As SellatorBase
    ''' <summary>
    ''' The process id in the folder name keeps separate test runs out of each other's files.
    ''' </summary>
    Public ReadOnly AppDir As String = Path.Combine(Path.GetTempPath(), "sellator-if-" & Process.GetCurrentProcess.Id)

    ''' <summary>
    ''' Builds the base once; later calls only put the cached instance back into clsMain.Base and
    ''' return it.
    ''' </summary>
    Public Function Base() As SellatorBase
        ' other tests may build their own SellatorBase, which replaces the shared clsMain.Base
        If m_Base IsNot Nothing Then clsMain.Base = m_Base : Return m_Base
        ' Any interface other than loopback means the tests are not inside a private network
        ' namespace, so they stop here before /sbin/ip could run.
        If NetworkInterface.GetAllNetworkInterfaces.Any(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback) Then
            Throw New InvalidOperationException("Run inside `unshare -m -n`: SellatorBase runs /sbin/ip")
        End If
        Directory.CreateDirectory(Path.Combine(AppDir, "System"))
        Directory.CreateDirectory(Path.Combine(AppDir, "Tools"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System", "LanguageTexts.txt"), Path.Combine(AppDir, "System", "LanguageTexts.txt"), True)
        ' Four device zones, Ethernet protocol index 1 and the Fanuc port; LastToolFileName makes
        ' TestMould.FTF the mould that is loaded as active.
        File.WriteAllText(Path.Combine(AppDir, "System", "FitronTP.ini"),
            "<?xml version=""1.0""?><fitronTP><SystemSettings DeviceZoneCount=""4"" Language=""2"" LastToolFileName=""TestMould.FTF"" " &
            "ProtocolSerial=""0"" ProtocolEthernet=""1"" ProtocolSettingsEthernet=""" & FanucPort & """ TempUnit=""0"" /></fitronTP>")
        ' Zone 1 at 200 and zone 2 at -5 are the values the protocol tests read back: 200 becomes
        ' 2000 tenths, and -5 cannot be answered.
        File.WriteAllText(Path.Combine(AppDir, "Tools", "TestMould.FTF"), MouldXml("TestMould", "", 200, -5))
        Environment.SetEnvironmentVariable("SELLATOR_OPCUA_PORT", OPCUAPort.ToString)
        m_Base = New SellatorBase(New DirectoryInfo(AppDir), SellatorBase.ePlattformType.LinuxEmbedded)
        ' Discovery is stopped as soon as the constructor has started it.
        m_Base.UdpDiscovery.stopRunning()
        ' the heating device as the program holds it (never Init: no CAN bus); saving a mould reads it
        Assert.NotNull(m_Base.Tools.ActiveTool)
        ' A DRV_TR16 with an empty address, assigned but never initialised.
        m_Base.Hardware = New DRV_TR16("")
        Return m_Base
    End Function

    ' A mould with 4 zones: zone 1 at SetPoint1, zone 2 at SetPoint2, zones 3 and 4 at 100.
    Public Function MouldXml(Name As String, RFID As String, SetPoint1 As Double, SetPoint2 As Double) As String
        Dim zones As String = ""
        For No As Integer = 1 To 4
            Dim sp As Double = If(No = 1, SetPoint1, If(No = 2, SetPoint2, 100))
            ' InvariantCulture keeps the decimal point in the XML whatever the thread's culture
            ' is, for example under the de-DE culture used further down.
            zones &= "<Zone No=""" & No & """ Name=""Z" & No & """ Activ=""True"" TempSetPoint=""" & sp.ToString(Globalization.CultureInfo.InvariantCulture) & """ />"
        Next
        Return "<?xml version=""1.0""?><fitronTP Version=""1""><Tool Name=""" & Name & """ RFID=""" & RFID & """>" & zones & "</Tool></fitronTP>"
    End Function
End Module

''' <summary>
''' xUnit runs test classes of one collection one after another, so the classes sharing this
''' SellatorBase and the static MachineInterface state never run at the same time.
''' </summary>
<Collection("SellatorBase")>
Public Class ProtocolTests
    Implements IDisposable

    ''' <summary>
    ''' Shared because xUnit builds a new instance for each test; the protocol is started only once
    ''' for the whole class.
    ''' </summary>
    Private Shared m_Fanuc As IProtocol
    Private m_Peer As UdpClient

    Public Sub New()
        Dim b As SellatorBase = InterfaceTestHost.Base()
        If m_Fanuc Is Nothing Then
            ' started like MachineInterface.Start does, behind the licence check (no licence file here)
            MachineInterface.Start(b)
            m_Fanuc = MachineInterface.Protocols.GetEthernetProtocolByIndex(b.SystemSettings.ProtocolEthernet)
            ' Without this handler the protocol's requests would reach nothing, so reads and
            ' writes could not be answered from the zones.
            AddHandler m_Fanuc.RequestFromDevice, AddressOf MachineInterface.HandleRequest
            With b.SystemSettings
                Assert.True(m_Fanuc.Init(.DeviceID, .DeviceZoneCount, "", .ProtocolSettingsEthernet, .FirstDisplayZoneNo))
            End With
        End If
        ' The protocol answers the sender's address at its own port: the peer sits on 127.0.0.2 at
        ' that port (Mono binds with SO_REUSEADDR; the more specific address gets the reply).
        m_Peer = New UdpClient(AddressFamily.InterNetwork)
        ' ReuseAddress lets the peer bind the port the protocol already uses, on the more specific
        ' address 127.0.0.2.
        m_Peer.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        m_Peer.Client.Bind(New IPEndPoint(IPAddress.Parse("127.0.0.2"), FanucPort))
        ' After 1.5 s without a reply, Receive throws, and Exchange turns that into Nothing.
        m_Peer.Client.ReceiveTimeout = 1500
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Peer.Close()
    End Sub

    ''' <summary>
    ''' The CRC-16 of Modbus RTU: start at FFFF, shift right eight times per byte, XOR A001 whenever
    ''' a 1 falls out; returned low byte first.
    ''' </summary>
    Private Shared Function Crc(data As Byte(), count As Integer) As Byte()
        Dim c As Integer = &HFFFF
        For i As Integer = 0 To count - 1
            c = c Xor data(i)
            For b As Integer = 0 To 7
                c = If((c And 1) <> 0, (c >> 1) Xor &HA001, c >> 1)
            Next
        Next
        Return New Byte() {CByte(c And &HFF), CByte(c >> 8)}
    End Function

    ''' <summary>
    ''' The array bound b.Length + 1 makes room for the two CRC bytes after the payload; for example
    ''' a 6-byte request becomes an 8-byte frame.
    ''' </summary>
    Private Shared Function Frame(ParamArray b As Byte()) As Byte()
        Dim f(b.Length + 1) As Byte
        b.CopyTo(f, 0)
        Crc(b, b.Length).CopyTo(f, b.Length)
        Return f
    End Function

    Private Function Exchange(request As Byte()) As Byte()
        m_Peer.Send(request, request.Length, "127.0.0.1", FanucPort)
        Try
            Dim ep As New IPEndPoint(IPAddress.Any, 0)
            Return m_Peer.Receive(ep)
        Catch ex As SocketException
            Return Nothing
        End Try
    End Function

    Private Shared Function Zone(No As Integer) As Zone
        Return InterfaceTestHost.Base().Tools.ActiveTool.GetZoneByNo(No)
    End Function

    <Fact>
    Public Sub ReadOfSetPointAnswersTheZoneValueWithCrc()
        ' 200 °C in tenths gives 2000 = 07D0 hex, so the reply carries 7 and D0 (the bytes checked
        ' again below).
        Dim v As Integer = CInt(Zone(1).TempSetPointDisplay * 10)
        Assert.Equal(2000, v)
        Assert.Equal(Frame(1, 3, 2, CByte(v >> 8), CByte(v And &HFF)), Exchange(Frame(1, 3, 0, 2, 0, 1)))
    End Sub

    <Fact>
    Public Sub WriteOfUpperLimitIsEchoedAndAppliedToTheZone()
        ' Address 1, function 6, register 3, value 200 tenths; a successful write comes back byte
        ' for byte, and the zone then holds 20.0.
        Dim request As Byte() = Frame(1, 6, 0, 3, 0, 200)
        Assert.Equal(request, Exchange(request))
        Assert.Equal(20.0, Zone(1).InterfaceTempUpperLevel)
    End Sub

    <Fact>
    Public Sub UpperLimitOfMinusTwoIsReadBackAsWritten()
        ' -2 goes over the line as -20 tenths, 255 236, both ways
        Dim request As Byte() = Frame(1, 6, 0, 3, 255, 236)
        ' The Finally writes 200 back so the other tests still find 20.0 in register 3.
        Try
            Assert.Equal(request, Exchange(request))
            ' Reading register 3 returns the same two bytes 255 236, so a negative limit keeps its
            ' sign on the way back out.
            Assert.Equal(Frame(1, 3, 2, 255, 236), Exchange(Frame(1, 3, 0, 3, 0, 1)))
        Finally
            Exchange(Frame(1, 6, 0, 3, 0, 200))
        End Try
    End Sub

    <Fact>
    Public Sub IllegalRegisterGetsTheExceptionFrame()
        ' The reply sets the top bit of function 3 (83 hex) and carries code 2 for a register the
        ' protocol does not know.
        Assert.Equal(Frame(1, &H83, 2), Exchange(Frame(1, 3, 0, 7, 0, 1)))
    End Sub

    <Fact>
    Public Sub UnservableParameterGetsTheExceptionFrame()
        ' register 27 (terminal temperature) is accepted by the protocol but has no source here
        Assert.Equal(Frame(1, &H83, 3), Exchange(Frame(1, 3, 0, 27, 0, 1)))
    End Sub

    <Fact>
    Public Sub FrameWithBadCrcIsIgnored()
        Dim bad As Byte() = Frame(1, 3, 0, 2, 0, 1)
        ' Byte 7 is the CRC's high byte in the 8-byte frame; flipping it makes the check fail.
        bad(7) = CByte(bad(7) Xor &HFF)
        Assert.Null(Exchange(bad))
        ' A good frame right after the bad one is still answered (7 D0 = 2000), so the rejected
        ' bytes do not stay in the way.
        Assert.Equal(Frame(1, 3, 2, 7, &HD0), Exchange(Frame(1, 3, 0, 2, 0, 1)))
    End Sub

    <Fact>
    Public Sub FrameThatCannotBeAnsweredDoesNotBlockTheNext()
        ' zone 2's set point -5 does not fit the reply bytes: no answer, but the frame is gone
        Assert.Null(Exchange(Frame(2, 3, 0, 2, 0, 1)))
        ' Address 2 selects zone 2; once its unanswerable request is dropped, address 1 is
        ' answered as usual.
        Assert.Equal(Frame(1, 3, 2, 7, &HD0), Exchange(Frame(1, 3, 0, 2, 0, 1)))
    End Sub

    <Fact>
    Public Sub CatalogIndexesAreOneBasedPerInterfaceKind()
        ' A catalog of its own, separate from MachineInterface.Protocols, used only to look up
        ' indexes.
        Dim p As New Protocols(InterfaceTestHost.Base())
        ' Index 0 finds nothing, so the serial indexes start at 1; 4 is the last serial one and 5
        ' is past the end.
        Assert.Null(p.GetSerialProtocolByIndex(0))
        Assert.Equal(Protocols.eProtocolTyp.ptARBURG, p.GetSerialProtocolByIndex(3).ProtocolTyp)
        Assert.IsType(Of ProtocolFanucOldNurRS485)(p.GetSerialProtocolByIndex(4))
        Assert.Null(p.GetSerialProtocolByIndex(5))
        Assert.Equal(Protocols.eInterfaceTyp.itTCP, p.GetEthernetProtocolByIndex(1).InterfaceTyp)
        Assert.IsType(Of ProtocolFanucOldNurRS485)(p.GetEthernetProtocolByIndex(1))
        Assert.IsType(Of ProtocolOPCUALocal)(p.GetEthernetProtocolByIndex(5))
        Assert.Null(p.GetEthernetProtocolByIndex(6))
    End Sub

    <Fact>
    Public Sub WithoutLicenceFileNothingIsStarted()
        Dim b As SellatorBase = InterfaceTestHost.Base()
        ' With no licence file in AppDir, FANUC counts as unlicensed, and Start leaves
        ' StartedProtocols empty; the class constructor therefore takes its protocol from the
        ' catalog.
        Assert.False(MachineInterface.Protocols.isProtocolLicenced(Protocols.eProtocolTyp.ptFANUC))
        MachineInterface.Start(b)
        Assert.Empty(MachineInterface.StartedProtocols)
    End Sub

    <Fact>
    Public Sub OPCUAStandInZonesOnAndBoostOnChangeSystemState()
        Dim b As SellatorBase = InterfaceTestHost.Base()
        ' the main window's own handler, without the window
        Dim handler As SellatorBase.OPCActionEventHandler = AddressOf frmMain.ApplyOPCUAAction
        AddHandler b.OPCUAAction, handler
        ' Starting with the zones off shows that BoostOn has no effect until ZonesOn has run.
        b.SystemState.OperationMode = SellatorBase.eOperationMode.RegulationZonesOff
        Dim opc As IProtocol = MachineInterface.Protocols.GetEthernetProtocolByIndex(5)
        Assert.True(opc.Init(0, 4, "", opc.DefaultSettingString, 1))
        Try
            Dim client As TcpClient = Nothing
            ' The server may not be listening yet just after Init, so the connect is retried every
            ' 200 ms, and the last failure is rethrown once 10 s have passed.
            Dim until As DateTime = DateTime.Now.AddSeconds(10)
            While client Is Nothing
                Try
                    client = New TcpClient("127.0.0.1", OPCUAPort)
                Catch ex As SocketException
                    If DateTime.Now > until Then Throw
                    Thread.Sleep(200)
                End Try
            End While
            Using reader As New StreamReader(client.GetStream), writer As New StreamWriter(client.GetStream)
                writer.AutoFlush = True
                ' the stand-in answers after the handler has run
                writer.WriteLine("BoostOn")
                Assert.Equal("OK", reader.ReadLine())
                Assert.Equal(SellatorBase.eBoostState.asDisabled, b.SystemState.BoostState)
                writer.WriteLine("ZonesOn")
                Assert.Equal("OK", reader.ReadLine())
                Assert.Equal(SellatorBase.eOperationMode.RegulationZonesOn, b.SystemState.OperationMode)
                writer.WriteLine("BoostOn")
                Assert.Equal("OK", reader.ReadLine())
                ' Once the zones are on, the same BoostOn command moves the boost state away from
                ' asDisabled.
                Assert.NotEqual(SellatorBase.eBoostState.asDisabled, b.SystemState.BoostState)
            End Using
            client.Close()
        Finally
            ' Undone in Finally so that a failed assertion does not leave the handler attached or
            ' the zones on for the other tests.
            RemoveHandler b.OPCUAAction, handler
            b.SystemState.OperationMode = SellatorBase.eOperationMode.RegulationZonesOff
            opc.Close()
        End Try
    End Sub

    <Fact>
    Public Sub OPCUAInitRightAfterCloseKeepsItsNewServer()
        Dim opc As IProtocol = MachineInterface.Protocols.GetEthernetProtocolByIndex(5)
        Assert.True(opc.Init(0, 4, "", opc.DefaultSettingString, 1))
        Assert.True(WaitFor(Function() OPCUAAnswers(), 10))
        Try
            ' the close thread is held at its first console line, so the Init runs before it
            SyncLock Console.Out
                opc.Close()
                Assert.True(opc.Init(0, 4, "", opc.DefaultSettingString, 1))
                ' While the lock is held, the new Init has time to bring up its server before the
                ' close thread can go on.
                Thread.Sleep(500)
            End SyncLock
            ' After the lock is released, the close thread finishes; the server must still answer
            ' afterwards, so the late close does not stop the new server.
            Thread.Sleep(300)
            Assert.True(WaitFor(Function() OPCUAAnswers(), 5))
        Finally
            opc.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Every failure becomes False, so WaitFor can poll this until the server is up.
    ''' </summary>
    Private Shared Function OPCUAAnswers() As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", OPCUAPort), reader As New StreamReader(client.GetStream), writer As New StreamWriter(client.GetStream)
                writer.AutoFlush = True
                writer.WriteLine("Identify")
                Return reader.ReadLine() = "OK"
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

Public Class LinuxTTYWrapperTests
    ''' <summary>
    ''' The libc calls needed to create a pseudo-terminal pair and write to its master side.
    ''' </summary>
    Private Declare Function posix_openpt Lib "libc" (flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (fd As Integer) As IntPtr
    Private Declare Function write Lib "libc" (fd As Integer, data As Byte(), count As IntPtr) As IntPtr
    Private Declare Function close Lib "libc" (fd As Integer) As Integer

    <Fact>
    Public Sub OpenSetsTheSpeedBytesAreQueuedAsSentAndCloseEndsTheReader()
        ' a pseudo-terminal stands in for the serial line: the SerialPort sets the line, then fails
        ' on the modem lines a pseudo-terminal lacks
        Dim master As Integer = posix_openpt(&H102)
        ' AndAlso makes grantpt and unlockpt run only on a valid descriptor.
        Assert.True(master >= 0 AndAlso grantpt(master) = 0 AndAlso unlockpt(master) = 0)
        Try
            ' ptsname gives the path of the slave side, which the wrapper opens as if it were a
            ' serial device.
            Dim name As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(master))
            Dim tty As New LinuxTTYWrapper(name)
            tty.BaudRate = 19200
            tty.Open()
            ' stty -F reads the slave line's speed from the outside, so the check does not depend
            ' on the wrapper reporting its own setting.
            Dim stty As Process = Process.Start(New ProcessStartInfo("stty", "-F " & name & " speed") With {.RedirectStandardOutput = True, .UseShellExecute = False})
            Assert.Equal("19200", stty.StandardOutput.ReadToEnd.Trim)
            ' a reply carrying CR, LF and bytes above 127
            Dim telegram As Byte() = {1, 3, 2, 13, 10, 255, 236}
            ' Bytes written to the master side arrive as input on the slave side that the wrapper
            ' reads.
            write(master, telegram, New IntPtr(telegram.Length))
            Assert.True(WaitFor(Function() tty.m_ReadQueue.Count >= telegram.Length, 3))
            ' All seven bytes are queued unchanged and in order, including 13, 10 and 255.
            Assert.Equal(telegram, tty.m_ReadQueue.ToArray)
            Assert.True(tty.DataAvailable)
            tty.Close()
            ' nothing reads the line any more
            write(master, telegram, New IntPtr(telegram.Length))
            ' 300 ms gives a reader that is still running time to pick up the second write; the
            ' count stays at 7.
            Thread.Sleep(300)
            Assert.Equal(telegram.Length, tty.m_ReadQueue.Count)
        Finally
            ' Closing the master descriptor in Finally releases the pseudo-terminal even when an
            ' assertion fails.
            close(master)
        End Try
    End Sub
End Class
