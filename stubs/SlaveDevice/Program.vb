' Stand-in for a second controller paired as slave (the other device's NetworkPairing slave side):
' it announces itself by UDP discovery as a slave searching for a master, accepts the master's connection on port
' 2601, answers the zone-count handshake, sends its phases, and relays CAN frames between the master and its own
' simulated heating module (ModuleSim.vb of stubs/HeatingModule).
' Usage: mono SlaveDevice.exe [zones=16] [own address=127.0.0.2] [master address=127.0.0.1]
' Environment: HEATSIM_SENSORBREAK (file listing the slave's zone numbers with a broken sensor,
' default <STUB_STATE or /tmp/sellator-stubs>/slave-sensorbreak).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Const DiscoveryPort As Integer = 2600
    Const PairingPort As Integer = 2601
    Private m_Stream As NetworkStream
    Private ReadOnly m_WriteLock As New Object

    Sub Main(args() As String)
        Dim zones As Integer = If(args.Length > 0, CInt(args(0)), 16)
        Dim addr As String = If(args.Length > 1, args(1), "127.0.0.2")
        Dim master As String = If(args.Length > 2, args(2), "127.0.0.1")
        Dim state As String = If(Environment.GetEnvironmentVariable("STUB_STATE"), "/tmp/sellator-stubs")
        Dim breakFile As String = If(Environment.GetEnvironmentVariable("HEATSIM_SENSORBREAK"), Path.Combine(state, "slave-sensorbreak"))
        Dim sim As New ModuleSim(zones, breakFile, AddressOf SendFrame)

        ' Discovery: identifier;name;version;zones;features;serial; with 513 = Sellator device + slave searching.
        Dim datagram = Encoding.ASCII.GetBytes(";Vario;1;" & zones & ";513;SN2;")
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Parse(addr), 0))
        Dim announcer As New Thread(
            Sub()
                Do
                    If m_Stream Is Nothing Then udp.Send(datagram, datagram.Length, master, DiscoveryPort)
                    Thread.Sleep(1000)
                Loop
            End Sub) With {.IsBackground = True}
        announcer.Start()

        Dim ticker As New Thread(
            Sub()
                Do
                    sim.Tick()
                    Thread.Sleep(200)
                Loop
            End Sub) With {.IsBackground = True}
        ticker.Start()

        Dim listener As New TcpListener(IPAddress.Parse(addr), PairingPort)
        listener.Start()
        Console.WriteLine("Slave " & zones & " zones on " & addr & ":" & PairingPort)
        Do
            Using client = listener.AcceptTcpClient()
                Try
                    Dim ns = client.GetStream()
                    Dim masterZones = ns.ReadByte()
                    If masterZones < 0 Then Continue Do
                    ns.WriteByte(CByte(zones))
                    ' Phases message [N+1][03][phase 1..3 per zone].
                    Dim msg(zones + 1) As Byte
                    msg(0) = CByte(zones + 1)
                    msg(1) = 3
                    For i As Integer = 0 To zones - 1
                        msg(i + 2) = CByte(i Mod 3 + 1)
                    Next
                    ns.Write(msg, 0, msg.Length)
                    m_Stream = ns
                    Console.WriteLine("Paired with " & client.Client.RemoteEndPoint.ToString() & ", master zones " & masterZones)
                    Do
                        Dim len = ns.ReadByte()
                        If len < 0 Then Exit Do
                        Dim buf(len - 1) As Byte
                        Dim got As Integer = 0
                        Do While got < len
                            Dim r = ns.Read(buf, got, len - got)
                            If r <= 0 Then Exit Do
                            got += r
                        Loop
                        If got < len Then Exit Do
                        ' Func 0: a frame for the slave's own bus, [00][id LE4][8 bytes]; func 2 (outputs) is ignored.
                        If buf(0) = 0 AndAlso len >= 13 Then
                            Dim data(7) As Byte
                            Array.Copy(buf, 5, data, 0, 8)
                            sim.Receive(CInt(BitConverter.ToUInt32(buf, 1)), data)
                        End If
                    Loop
                Catch ex As IOException
                    Console.WriteLine(ex.Message)
                Finally
                    m_Stream = Nothing
                End Try
                Console.WriteLine("Master gone")
            End Using
        Loop
    End Sub

    ' A frame of the simulated module goes to the master as func 1: [0D][01][id LE4][8 bytes].
    Private Sub SendFrame(id As Integer, data() As Byte)
        Dim ns = m_Stream
        If ns Is Nothing Then Return
        Dim msg(13) As Byte
        msg(0) = 13
        msg(1) = 1
        BitConverter.GetBytes(CUInt(id)).CopyTo(msg, 2)
        data.CopyTo(msg, 6)
        SyncLock m_WriteLock
            Try
                ns.Write(msg, 0, msg.Length)
            Catch ex As Exception
                ' The reading loop notices the lost connection.
            End Try
        End SyncLock
    End Sub
End Module
