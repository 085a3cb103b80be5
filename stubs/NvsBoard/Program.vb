' Stand-in for the NVS valve-gate board (an Arduino-type board, type 40, which needs no PLC
' update), written from NVSController's own packets. TCP server, default 127.0.0.1:7350.
' Usage: mono NvsBoard.exe [address] [port] [extra input bits 0-15 added to every ping]
' Packets are 80 bytes, the configuration (first byte 2) 4018. The board keeps the configured
' channel records (layout as NVSValves.GetWagoArray writes them), runs a machine cycle while Ready
' (6 s running, 4 s idle), opens the channels whose steps cover the cycle time or way, and reports
' state, inputs, way and components in ping replies (also unsolicited every 1.5 s) and the channel
' maps in status packets.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Const ChannelCount As Integer = 64
    Const RecordSize As Integer = 27

    Private m_Lock As New Object
    Private m_State As Integer = 0            ' 0 Init, 1 WaitForReady, 2 Ready, 3 Error
    Private m_Configured As Boolean = False
    Private m_TimeBased As Boolean = True
    Private m_SensorTenths As Integer = 0
    Private m_Active(ChannelCount) As Boolean
    Private m_Steps(ChannelCount, 4, 2) As Integer  ' per channel no and step: type, open, close
    Private m_Manual(ChannelCount) As Boolean
    Private m_ReadySince As Date = Date.MinValue
    Private m_ExtraInputs As Integer = 0

    Sub Main(args As String())
        Dim Address As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim Port As Integer = If(args.Length > 1, CInt(args(1)), 7350)
        If args.Length > 2 Then m_ExtraInputs = CInt(args(2)) And 15

        Dim Listener As New TcpListener(IPAddress.Parse(Address), Port)
        Listener.Start()
        Console.WriteLine("NVS board stand-in on " & Address & ":" & Port)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim T As New Thread(Sub() Serve(Client))
            T.IsBackground = True
            T.Start()
        Loop
    End Sub

    Private Sub Serve(Client As TcpClient)
        Console.WriteLine("connected")
        Dim Stream As NetworkStream = Client.GetStream()
        Dim Closed As Boolean = False
        Dim Pinger As New Thread(Sub()
                                     Try
                                         Do Until Closed
                                             Thread.Sleep(1500)
                                             Send(Stream, PingReply())
                                             Send(Stream, StatusPacket())
                                         Loop
                                     Catch ex As Exception
                                     End Try
                                 End Sub)
        Pinger.IsBackground = True
        Pinger.Start()
        Try
            Do
                Dim Head(0) As Byte
                If Stream.Read(Head, 0, 1) <> 1 Then Exit Do
                Dim b(If(Head(0) = 2, 4017, 79)) As Byte
                b(0) = Head(0)
                Dim Got As Integer = 1
                Do While Got < b.Length
                    Dim n As Integer = Stream.Read(b, Got, b.Length - Got)
                    If n <= 0 Then Throw New IO.IOException("closed")
                    Got += n
                Loop
                Handle(Stream, b)
            Loop
        Catch ex As Exception
        End Try
        Closed = True
        Client.Close()
        Console.WriteLine("disconnected")
    End Sub

    Private Sub Handle(Stream As NetworkStream, b As Byte())
        Dim Reply(79) As Byte
        Reply(0) = b(0)
        SyncLock m_Lock
            Select Case b(0)
                Case 1  ' Connect
                    Reply(0) = 40
                    Reply(1) = ChannelCount
                    Reply(2) = 0
                    Reply(3) = m_State
                    Reply(4) = 1
                    Reply(5) = 0
                Case 2  ' Configuration
                    Configure(b)
                    Console.WriteLine("configuration: " & If(m_TimeBased, "time", "way") & ", active channels " & Enumerable.Range(1, ChannelCount).Count(Function(n) m_Active(n)))
                Case 3  ' SetReady
                    If b(1) <> 0 And m_Configured And m_State <> 3 Then
                        If m_State <> 2 Then m_ReadySince = Now
                        m_State = 2
                    ElseIf b(1) = 0 And m_State <> 3 Then
                        m_State = If(m_Configured, 1, 0)
                    End If
                    Console.WriteLine("ready " & b(1) & " -> state " & m_State)
                Case 4  ' SetChannel
                    If b(1) >= 1 And b(1) <= ChannelCount Then m_Manual(b(1)) = (b(2) <> 0)
                    Reply(1) = b(1)
                    Reply(2) = b(2)
                Case 6  ' SetAllChannels (one component drives all channels here)
                    For n As Integer = 1 To ChannelCount
                        m_Manual(n) = (b(2) <> 0) And m_Active(n)
                    Next
                    Reply = Nothing
                Case 9  ' Ping
                    Reply = Nothing
                Case 11 ' ResetError
                    m_State = If(m_Configured, 1, 0)
                Case 13 ' Restart
                    m_Configured = False
                    m_State = 0
                Case Else ' 12 ChangeIP and others: acknowledged only
            End Select
        End SyncLock
        If b(0) = 9 Then
            Send(Stream, PingReply())
        ElseIf Reply IsNot Nothing Then
            Send(Stream, Reply)
        End If
        If b(0) = 2 Or b(0) = 4 Or b(0) = 6 Then Send(Stream, StatusPacket())
    End Sub

    Private Sub Configure(b As Byte())
        m_SensorTenths = b(3) * 256 + b(4)
        m_TimeBased = True
        For n As Integer = 1 To ChannelCount
            Dim Pos As Integer = 12 + (n - 1) * RecordSize
            m_Active(n) = (b(Pos) = n And b(Pos + 1) <> 0)
            m_Manual(n) = False
            For s As Integer = 0 To 4
                Dim p As Integer = Pos + 2 + s * 5
                m_Steps(n, s, 0) = b(p)
                m_Steps(n, s, 1) = BitConverter.ToInt16(New Byte() {b(p + 2), b(p + 1)}, 0)
                m_Steps(n, s, 2) = BitConverter.ToInt16(New Byte() {b(p + 4), b(p + 3)}, 0)
                If b(p) = 2 Then m_TimeBased = False
            Next
        Next
        m_Configured = True
        If m_State <> 3 Then m_State = 1
    End Sub

    ' Machine cycle while Ready: 10 s period, running the first 6 s. Time in 0.1 s; the way runs
    ' from 0 to the sensor length in the running phase (0.1 mm).
    Private Function CycleTenths() As Integer
        If m_State <> 2 Then Return -1
        Dim t As Integer = CInt((Now - m_ReadySince).TotalMilliseconds \ 100) Mod 100
        Return If(t < 60, t, -1)
    End Function

    Private Function IsOpen(n As Integer) As Boolean
        If m_Manual(n) Then Return True
        Dim t As Integer = CycleTenths()
        If t < 0 Or Not m_Active(n) Then Return False
        Dim Pos As Integer = If(m_TimeBased, t, m_SensorTenths * t \ 60)
        For s As Integer = 0 To 4
            If m_Steps(n, s, 0) <> 0 AndAlso Pos >= m_Steps(n, s, 1) AndAlso Pos < m_Steps(n, s, 2) Then Return True
        Next
        Return False
    End Function

    Private Function PingReply() As Byte()
        Dim b(79) As Byte
        b(0) = 9
        SyncLock m_Lock
            Dim t As Integer = CycleTenths()
            ' inputs: bit 3 machine clearance while the cycle runs
            Dim Inputs As Integer = If(t >= 0, 8, 0) Or m_ExtraInputs
            b(1) = m_State * 16 + Inputs
            Dim Way As Integer = If(t >= 0, 32768 * t \ 60, 0)
            b(4) = Way \ 256
            b(5) = Way Mod 256
            For c As Integer = 0 To 2
                Dim p As Integer = 34 + c * 15
                b(p) = If(t >= 0, 1, 0)
                b(p + 1) = Math.Max(t, 0) \ 256
                b(p + 2) = Math.Max(t, 0) Mod 256
                Dim WayTenths As Integer = If(t >= 0, m_SensorTenths * t \ 60, 0)
                b(p + 3) = WayTenths \ 256
                b(p + 4) = WayTenths Mod 256
            Next
        End SyncLock
        Return b
    End Function

    Private Function StatusPacket() As Byte()
        Dim b(79) As Byte
        b(0) = 10
        SyncLock m_Lock
            For n As Integer = 1 To ChannelCount
                Dim Bit As Byte = 1 << ((n - 1) Mod 8)
                Dim Idx As Integer = (n - 1) \ 8
                If IsOpen(n) Then
                    b(1 + Idx) = b(1 + Idx) Or Bit
                    b(17 + Idx) = b(17 + Idx) Or Bit
                Else
                    b(9 + Idx) = b(9 + Idx) Or Bit
                End If
            Next
        End SyncLock
        Return b
    End Function

    Private Sub Send(Stream As NetworkStream, b As Byte())
        SyncLock Stream
            Stream.Write(b, 0, b.Length)
        End SyncLock
    End Sub
End Module
