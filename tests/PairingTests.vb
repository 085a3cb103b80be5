Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

''' <summary>
''' NetworkPairing's master side, and DRV_TR16.Init with a slave, against the slave side of the pairing spoken here
''' on 127.0.0.2:2601: a master of 24 zones, 16 of them on the slave. Runs inside the sandbox
''' (stubs/test.sh): the pairing's CAN driver starts a shell in /RW, DRV_TR16.Init the candump stand-in.
''' </summary>
Public Class PairingTests
    Implements IDisposable

    Private Shared ReadOnly SlavePhases As Byte() = {1, 2, 3, 0, 1, 2, 3, 1, 2, 3, 1, 2, 3, 1, 2, 3}
    Private Shared ReadOnly Data As Byte() = {&H40, &HA, &H10, 0, 0, 0, 0, 0}
    Private ReadOnly m_Listener As New TcpListener(IPAddress.Parse("127.0.0.2"), 2601)
    Private m_Slave As TcpClient
    Private m_Pairing As NetworkPairing
    Private m_Disconnected As Boolean

    Public Sub New()
        clsMain.SlaveIP = "127.0.0.2"
        clsMain.SlavePhases = Nothing
        m_Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        m_Listener.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Pairing IsNot Nothing Then m_Pairing.StopAll()
        If m_Slave IsNot Nothing Then m_Slave.Close()
        m_Listener.Stop()
        clsMain.SlaveIP = ""
        clsMain.SlaveZoneCount = 0
        clsMain.SlavePhases = Nothing
        clsMain.ParingDisconnect = False
    End Sub

    Private Function StartMaster() As NetworkPairing
        m_Pairing = New NetworkPairing(24)
        AddHandler m_Pairing.StatusChange, Sub(s As NetworkPairing.NetworkPairingStatus, n As Integer) If s = NetworkPairing.NetworkPairingStatus.Disconnected Then m_Disconnected = True
        m_Pairing.StartMaster()
        Return m_Pairing
    End Function

    ' The slave side of the handshake: reads the master's zone count, answers its own (16), sends its phases.
    Private Function AcceptMaster() As NetworkStream
        Assert.True(m_Listener.Server.Poll(5000000, SelectMode.SelectRead), "master connects")
        m_Slave = m_Listener.AcceptTcpClient()
        m_Slave.ReceiveTimeout = 5000
        Dim ns As NetworkStream = m_Slave.GetStream()
        Assert.Equal(24, ns.ReadByte())
        ns.WriteByte(CByte(SlavePhases.Length))
        Send(ns, New Byte() {3}.Concat(SlavePhases).ToArray)
        Return ns
    End Function

    ' A message after the handshake: [length][func][payload].
    Private Shared Sub Send(ns As NetworkStream, Message As Byte())
        ns.WriteByte(CByte(Message.Length))
        ns.Write(Message, 0, Message.Length)
    End Sub

    Private Shared Function Receive(ns As NetworkStream) As Byte()
        Dim Message(ns.ReadByte() - 1) As Byte
        Dim got As Integer = 0
        Do While got < Message.Length
            got += ns.Read(Message, got, Message.Length - got)
        Loop
        Return Message
    End Function

    ' A CAN frame message: func 0 (master to slave) or 1 (slave to master), id little-endian, 8 data bytes.
    Private Shared Function Frame(Func As Byte, Id As UInteger) As Byte()
        Return New Byte() {Func}.Concat(BitConverter.GetBytes(Id)).Concat(Data).ToArray
    End Function

    ' Frames from the slave as the driver reads them: Remote, id as a master node.
    Private Function ReadRemote() As CanEvent
        Dim ev As CanEvent = Nothing
        Assert.True(WaitFor(Function() m_Pairing.ReadEventData(ev), 5), "slave frame arrives")
        Assert.Equal(CanEvent.Source.Remote, ev.dataSource)
        Assert.Equal(Data, ev.data)
        Return ev
    End Function

    <Fact>
    Public Sub Master_PairsTakesThePhasesAndRelaysFramesBothWays()
        Dim p As NetworkPairing = StartMaster()
        Dim ns As NetworkStream = AcceptMaster()
        Assert.True(WaitFor(Function() clsMain.SlavePhases IsNot Nothing, 5), "phases received")
        Assert.Equal(SlavePhases, clsMain.SlavePhases)
        Assert.Equal(16, p.RemoteZoneCount)
        Assert.Equal(8, p.LocalZoneCount)

        ' master node 9 (controller 3, the first beyond its own two) is the slave's node 7, and back
        Assert.Equal(1, p.WriteTransmitData(&H609UI, Data))
        Assert.Equal(Frame(0, &H607UI), Receive(ns))
        Send(ns, Frame(1, &H187UI))
        Assert.Equal(&H189, CInt(ReadRemote().id))
    End Sub

    <Fact>
    Public Sub Master_NodeNumbersSkip11And12OnBothSides()
        Dim p As NetworkPairing = StartMaster()
        Dim ns As NetworkStream = AcceptMaster()
        Assert.True(WaitFor(Function() p.isConnected, 5), "paired")

        ' master node 13 (controller 7) is the slave's third controller, node 9; its node 10 is master node 14
        p.WriteTransmitData(&H60DUI, Data)
        Assert.Equal(Frame(0, &H609UI), Receive(ns))
        Send(ns, Frame(1, &H28AUI))
        Assert.Equal(&H28E, CInt(ReadRemote().id))
    End Sub

    <Fact>
    Public Sub Master_SilentSlaveIsDisconnectedAfterTenSeconds()
        Dim p As NetworkPairing = StartMaster()
        AcceptMaster()
        Assert.True(WaitFor(Function() clsMain.SlavePhases IsNot Nothing, 5), "phases received")
        Dim LastMessage As Date = Now

        Assert.True(WaitFor(Function() m_Disconnected, 13), "Disconnected raised")
        Assert.True(Now > LastMessage.AddSeconds(9))
    End Sub

    <Fact>
    Public Sub Master_SlaveLostInTheMiddleOfAMessageDisconnects()
        StartMaster()
        Dim ns As NetworkStream = AcceptMaster()
        Assert.True(WaitFor(Function() clsMain.SlavePhases IsNot Nothing, 5), "phases received")

        ' the first 3 of a frame message's 13 bytes, then the connection ends
        ns.Write(New Byte() {13, 1, &H87, 1}, 0, 4)
        m_Slave.Close()
        Assert.True(WaitFor(Function() m_Disconnected, 3), "Disconnected raised")
    End Sub

    <Fact>
    Public Sub DriverInit_TakesTheSlavesPhases_LostSlaveSetsPairingDisconnect()
        Dim drv As New DRV_TR16("127.0.0.2", 16)
        Dim slave As Task(Of NetworkStream) = Task.Run(Function() AcceptMaster())
        Dim own As Integer() = New Integer() {0, 1, 2, 0, 1, 2, 0, 1}.Concat(New Integer(15) {}).ToArray
        Assert.True(drv.Init(24, own))
        m_Pairing = drv.LinuxIo
        slave.Wait()
        ' the slave's zones follow the master's own, phase 1..3 → 0..2, 0 (none) → −1
        Assert.Equal(own.Take(8).Concat(SlavePhases.Select(Function(b) b - 1)).ToArray, drv.CombinedPhases)

        ' frames for the slave's zones after it went away report the lost pairing (no exception in the beat)
        m_Slave.Close()
        Assert.True(WaitFor(Function() drv.LinuxIo.WriteTransmitData(&H609UI, Data) = 0, 5), "sending stops")
        Assert.True(drv.PairingDisconnect)
    End Sub

End Class
